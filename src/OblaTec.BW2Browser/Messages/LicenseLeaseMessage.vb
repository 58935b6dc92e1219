Namespace Messages

    ''' <summary>
    ''' Asks the server to lease one licence module to this session. The reply is the lease status.
    ''' </summary>
    Public Class LicenseLeaseMessage
        Inherits LicenseMessage

        Private ReadOnly m_ModuleId As Integer
        Public leaseStatus As Integer

        Public Sub New(ByVal portal As Portal, ByVal moduleId As Integer)
            MyBase.New(portal, LicenseRequest.Lease)
            m_ModuleId = moduleId
        End Sub

        Protected Overrides Sub OnWriteArguments(ByVal writer As System.IO.BinaryWriter)
            writer.Write(m_ModuleId)
        End Sub

        Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
            leaseStatus = reader.ReadInt32()
        End Sub
    End Class

End Namespace
