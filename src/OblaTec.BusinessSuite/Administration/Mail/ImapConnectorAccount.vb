' Supplies the IMAP-specific OAuth2 helper that the base account class uses for Microsoft
' authorization.
Imports Nortavex.Connectivity.Exchange

Namespace Administration.Mail
Public Class ImapConnectorAccount
    Inherits MailConnectorAccount

    Protected Overrides Function GetMicrosoftAuthorizationHelper(ByVal clientId As String, ByVal authorityUrl As String) As MicrosoftIdentityAuthorization
        Return New ImapOAuth2Authorization(clientId, authorityUrl)
    End Function

End Class
End Namespace
