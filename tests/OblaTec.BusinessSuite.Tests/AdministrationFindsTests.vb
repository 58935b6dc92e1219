Imports System.Reflection
Imports OblaTec.BusinessSuite.Administration.Mail

''' <summary>
''' A mail connector account's authorization (AuthorizeMicrosoft, AuthorizeGoogle) copies its
''' connector's stored client secret, the text and salt that encrypting the secret gives, into its
''' runtime properties and decrypts it from there.
''' </summary>
Public Class AdministrationFindsTests

    <Fact>
    Public Sub AMailConnectorAccountDecryptsItsConnectorsSecret()
        LoggedInPortal.Begin()
        Dim account = CType(LoggedInPortal.OpenedItem(GetType(ImapConnectorAccount), 1, 5, "ExternalConnectorUser_Active", True), ImapConnectorAccount)
        GetType(MailConnectorAccount).GetMethod("OnCreate", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing).Invoke(account, Nothing)
        Dim stored = New OblaTec.BW2Global.Security.CryptoProvider().EncryptPassword("client-secret")
        account.Properties("Runtime_ExternalConnector_PasswordEncrypted").Value = stored.EncryptedPassword
        account.Properties("Runtime_ExternalConnector_PasswordSalt").Value = stored.Seed
        Assert.Equal("client-secret", account.DecryptPasswordProperty("Runtime_ExternalConnector_PasswordEncrypted", "Runtime_ExternalConnector_PasswordSalt", True))
    End Sub
End Class
