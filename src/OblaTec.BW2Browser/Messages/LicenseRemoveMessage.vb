Namespace Messages

    ''' <summary>
    ''' Removes the server's licence. The reply has no body.
    ''' </summary>
    Public Class LicenseRemoveMessage
        Inherits LicenseMessage

        Public Sub New(ByVal portal As Portal)
            MyBase.New(portal, LicenseRequest.Remove)
        End Sub
    End Class

End Namespace
