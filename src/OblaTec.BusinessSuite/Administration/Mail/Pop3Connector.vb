' Extends the mail connector so that changing the authorization mode also sets the POP3 mail
' authentication dimension.
Imports Nortavex.Business

Namespace Administration.Mail

Public Class Pop3Connector
    Inherits MailConnector

    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)

        ' Runs after the base handling, which has already updated the pages and the SMTP
        ' dimension.
        MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name

            Case "ExternalConnectorMail_AuthorizationMode"
                ' Mode value 0 clears the dimension; every other mode gets the POP3 OAuth2 method.
                If sender.ValueAsInt32 = 0 Then
                    Me.Properties.Item("ExternalConnectorMail_MailAuthentication_Dimension_ID").Value = 0
                Else
                    Me.Properties.Item("ExternalConnectorMail_MailAuthentication_Dimension_ID").Value = Constants.Activities.Dimensions.Pop3AuthenticationMethodOAuth2.Id
                End If


        End Select
    End Sub

End Class

End Namespace
