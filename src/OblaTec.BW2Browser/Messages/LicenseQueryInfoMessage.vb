Imports OblaTec.BW2Global

Namespace Messages

    ''' <summary>
    ''' Reads the server's licence (info, object and role mapping, purchased CALs) into licInfo.
    ''' A licInfo set before the request is filled in place; otherwise a new one is made.
    ''' </summary>
    Public Class LicenseQueryInfoMessage
        Inherits LicenseMessage

        Public licInfo As LicenseInfo

        Public Sub New(ByVal portal As Portal)
            MyBase.New(portal, LicenseRequest.QueryInfo)
        End Sub

        Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
            If licInfo Is Nothing Then licInfo = New LicenseInfo
            licInfo.Deserialize(reader)
        End Sub
    End Class

End Namespace
