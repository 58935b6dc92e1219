Namespace Messages

    ''' <summary>
    ''' Gives leased licence modules back. The reply holds one status per module, in order.
    ''' </summary>
    Public Class LicenseReleaseMessage
        Inherits LicenseMessage

        Private ReadOnly m_ModuleIds As Integer()
        Public leaseStatuses As Integer() = New Integer() {}

        Public Sub New(ByVal portal As Portal, ByVal moduleIds As Integer())
            MyBase.New(portal, LicenseRequest.Release)
            ' A null moduleIds becomes an empty array, so the request then sends a count of 0.
            m_ModuleIds = If(moduleIds, New Integer() {})
        End Sub

        Protected Overrides Sub OnWriteArguments(ByVal writer As System.IO.BinaryWriter)
            ' The count goes before the IDs, so {7, 9} writes 2, 7, 9 after the request number.
            writer.Write(m_ModuleIds.Length)
            For Each id As Integer In m_ModuleIds
                writer.Write(id)
            Next
        End Sub

        Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
            Dim count As Integer = reader.ReadInt32()
            ' The upper bound is count - 1, so a count of 0 yields an empty array.
            Dim result(count - 1) As Integer
            For i As Integer = 0 To count - 1
                result(i) = reader.ReadInt32()
            Next
            ' The field is replaced only after every status has been read, so a failed read keeps
            ' the previous array.
            leaseStatuses = result
        End Sub
    End Class

End Namespace
