' Configures a mail connector record shared by several mail account users. OnCreate fills the
' authorization-mode and secure-protocol lists. UpdateAuthPages shows the page that matches the
' selected mode and sets which fields are required. Changing the mode also overwrites the
' authority URL, runtime password and SMTP authentication dimension with values for that mode.
' When a saved connector's mode changes, OnSaveInternal clears the stored credentials of every
' user bound to the connector, deactivates them and posts a notification naming those users.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Connectivity.Exchange

Namespace Administration.Mail

Public Class MailConnector
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Properties.Item("ExternalConnectorMail_AuthorizationMode").SetListItemsFromEnum(GetType(MailAccountAuthorizationMode), "MailAccountAuthorizationMode_")
        ' Only new records get the mode value 0; opened records keep their stored mode.
        If ID = 0 Then
            Me.Properties.Item("ExternalConnectorMail_AuthorizationMode").Value = 0L
        End If

        ' Builds one choice for each protocol value from 0 through 6, each captioned from the
        ' translation key EmailAccount_SecureProtocol_ with the value appended.
        Dim secureProtocols As New OblaTec.BW2Browser.Tools.ListItems(True)
        For protocol As Long = 0 To 6
            secureProtocols.Add(protocol, Portal.Translation.GetFieldCurrentCaption(String.Format("EmailAccount_SecureProtocol_{0}", protocol), "").ToString())
        Next

        Me.Properties.Item("ExternalConnectorMail_MailSecureProtocol").ListItems = secureProtocols
        Me.Properties.Item("ExternalConnectorMail_MailSecureProtocol").ListStrict = True
        ' SMTP receives a clone, so the mail and SMTP properties never hold the same list object.
        Me.Properties.Item("ExternalConnectorMail_SmtpSecureProtocol").ListItems = CType(secureProtocols.Clone(), OblaTec.BW2Browser.Tools.ListItems)
        Me.Properties.Item("ExternalConnectorMail_SmtpSecureProtocol").ListStrict = True
    End Sub

    Protected Overrides Sub OnLayoutComplete()

        MyBase.OnLayoutComplete()
        UpdateAuthPages()

    End Sub

    Private Sub UpdateAuthPages()

        Dim mam = CType(Me.Properties.Item("ExternalConnectorMail_AuthorizationMode").ValueAsInt32, MailAccountAuthorizationMode)
        If Me.Host IsNot Nothing Then
            ' Exactly one of the three pages is visible for each of the three handled modes; any
            ' other mode value hides all three.
            Me.Host.Page("AuthContainer", "OAuth2MicrosoftPage").Visible = mam = MailAccountAuthorizationMode.OAuth2Microsoft
            Me.Host.Page("AuthContainer", "OAuth2GooglePage").Visible = mam = MailAccountAuthorizationMode.OAuth2Google
            Me.Host.Page("AuthContainer", "BasicPage").Visible = mam = MailAccountAuthorizationMode.Basic
        End If

        ' The authority URL is required only for Microsoft, and the runtime password only for
        ' Google.
        Me.Properties.Item("ExternalConnectorMail_AuthorityUrl").RequiresValue = mam = MailAccountAuthorizationMode.OAuth2Microsoft

        Me.Properties.Item("Runtime_ExternalConnector_Password").RequiresValue = mam = MailAccountAuthorizationMode.OAuth2Google

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name

            Case "ExternalConnectorMail_AuthorizationMode"

                UpdateAuthPages()

                ' The three If blocks run after UpdateAuthPages, so the requirements already match
                ' the new mode. Each block overwrites values without checking for existing ones,
                ' so anything typed for the old mode is replaced.
                If sender.ValueAsInt32 = MailAccountAuthorizationMode.OAuth2Microsoft Then

                    Me.Properties.Item("ExternalConnectorMail_AuthorityUrl").Value = "https://login.microsoftonline.com/common"
                    Me.Properties.Item("Runtime_ExternalConnector_Password").Value = "00000000-0000-0000-0000-000000000000"

                    Me.Properties.Item("ExternalConnectorMail_SmtpAuthentication_Dimension_ID").Value = Constants.Activities.Dimensions.SmtpAuthenticationMethodOAuth2.Id
                End If

                If sender.ValueAsInt32 = MailAccountAuthorizationMode.OAuth2Google Then
                    Me.Properties.Item("ExternalConnectorMail_AuthorityUrl").Value = Nothing
                    Me.Properties.Item("ExternalConnectorMail_SmtpAuthentication_Dimension_ID").Value = Constants.Activities.Dimensions.SmtpAuthenticationMethodOAuth2.Id
                End If

                If sender.ValueAsInt32 = MailAccountAuthorizationMode.Basic Then
                    Me.Properties.Item("ExternalConnectorMail_AuthorityUrl").Value = Nothing
                    Me.Properties.Item("Runtime_ExternalConnector_Password").Value = Nothing
                    ' Basic clears both OAuth fields and sets the SMTP authentication dimension
                    ' back to 0.
                    Me.Properties.Item("ExternalConnectorMail_SmtpAuthentication_Dimension_ID").Value = 0
                End If
        End Select

    End Sub

    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)

        ' New connectors have no bound users yet, so only an existing record whose mode changed
        ' needs its users reset.
        If Not ID = 0 AndAlso Properties.Item("ExternalConnectorMail_AuthorizationMode").HasChanged Then


            ' The selected user IDs and business-object IDs fill the ResultSet placeholders in the
            ' event posted below.
            dbs.AddSelect("ExternalConnectorsUsers", "SELECT ExternalConnectorUser_ID, ExternalConnectorUser_BOID 
FROM terpExternalConnectorsUsers WHERE ExternalConnectorUser_ExternalConnector_ID=" & Me.ID)


            ' Blanks the encrypted password, zeroes the salt and deactivates each user, so every
            ' user must authorize again under the new mode.
            dbs.AddSQL("UPDATE terpExternalConnectorsUsers 
SET ExternalConnectorUser_PasswordEncrypted = '', 
ExternalConnectorUser_PasswordSalt = 0,
ExternalConnectorUser_Active = 0
WHERE ExternalConnectorUser_ExternalConnector_ID=" & Me.ID)


            ' The notification lists the affected users, taken from the ExternalConnectorsUsers
            ' result set.
            Portal.PostServerEvent(dbs, ServerEventEnum.AsyncNotificationEvent, "[{ResultSet.ExternalConnectorsUsers.ExternalConnectorUser_ID}]", "[{ResultSet.ExternalConnectorsUsers.ExternalConnectorUser_BOID
                                          }]", Portal.User.ID, Long.MaxValue, "", "")

        End If
    End Sub


End Class

End Namespace
