' Base class for one user's account on a mail connector, with a subclass supplying the Microsoft
' OAuth2 helper. The parent connector's authorization mode is copied into AuthorizationMode, from
' the parent at creation or from an extra query when the account is opened. That mode decides
' which auth page is shown and when the Active flag may be edited. The AuthorizeMicrosoft and
' AuthorizeGoogle actions save the account, decrypt the connector's client secret and run the
' OAuth flow. They store the returned token, activate the account and save again. One cancellation
' source is shared by both actions and by OnClose, so starting a new flow or closing the form
' cancels a pending one.
Imports System.Diagnostics
Imports System.Threading
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business
Imports Nortavex.Connectivity.Exchange
Imports Nortavex.Connectivity.Google
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions

Namespace Administration.Mail
Public MustInherit Class MailConnectorAccount
    Inherits ConnectorAccountBase

    Protected MustOverride Function GetMicrosoftAuthorizationHelper(ByVal clientId As String, ByVal authorityUrl As String) As MicrosoftIdentityAuthorization
    Public Shared ts As New TraceSource("Connectivity.Mail")
    ''' <summary>
    ''' Holds a copy of the connector's mode, not a live link; it is refreshed only in OnCreate and
    ''' OnAfterOpen.
    ''' </summary>
    Protected AuthorizationMode As MailAccountAuthorizationMode

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Runtime holders for the connector's encrypted secret and salt, filled just before
        ' DecryptPasswordProperty reads them by name.
        Me.Properties.Add("Runtime_ExternalConnector_PasswordEncrypted", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Me.Properties.Add("Runtime_ExternalConnector_PasswordSalt", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

        ' New accounts start inactive; the SetReadOnly rule then locks Active unless the mode is
        ' Basic.
        If Me.ID = 0 Then
            Me.Properties.Item("ExternalConnectorUser_Active").Value = False
        End If

        If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("ExternalConnectorMail_AuthorizationMode") Then
            Me.AuthorizationMode = Me.Parent.Properties.Item("ExternalConnectorMail_AuthorizationMode").Value
        End If

    End Sub

    Public Shared Sub OnOpenItemInternal(ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal dbs As OblaTec.BW2Browser.Database.DBScript)

        ' The result set name is the item ID followed by _ConnectorAuthorizationMode, and
        ' OnAfterOpen reads it back with the same name built from ID. Both must stay in step.
        dbs.AddSelect(ItemID & "_ConnectorAuthorizationMode", "SELECT ExternalConnectorMail_AuthorizationMode 
FROM terpExternalConnectorsUsers 
INNER JOIN terpExternalConnectorsMail ON ExternalConnectorUser_ExternalConnector_ID=ExternalConnectorMail_ID 
WHERE ExternalConnectorUser_ID=" & ItemID)
        Tools.ReflectionInfo.InvokeBaseClass()
    End Sub

    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        If Properties.Item("ExternalConnectorUser_EmailAccount_ID").HasChanged Then

            Dim mailAccountID As String
            ' An unsaved account has no ID yet, so a resolver string stands in for the ID that is
            ' assigned during the same script.
            If Me.ID = 0 Then
                mailAccountID = ResolveID.GetResolverString(dbs, GUID)
            Else
                mailAccountID = ID.ToString
            End If


            ' Fails the save if any other user in the MailConnectorUsers group is bound to the
            ' same email account, excluding this row by ID. For example, choosing account 12 when
            ' another mail connector user already uses 12 makes the Empty check fail. The check is
            ' enclosed between the named mark and an empty mark.
            dbs.AddMark("MailConnectorUniqueEmailAccount")
            Dim strCheck = "SELECT ExternalConnectorUser_ID FROM terpExternalConnectorsUsers 
WHERE ExternalConnectorUser_EmailAccount_ID = " & Properties.Item("ExternalConnectorUser_EmailAccount_ID").ValueAsInt64 &
" AND ExternalConnectorUser_BOID IN (" & String.Join(",", Constants.Connectivity.Groups.MailConnectorUsers.MemberIds) & ") " +
"AND ExternalConnectorUser_ID <>" + mailAccountID
            dbs.AddCheck(CheckType.Empty, strCheck)
            dbs.AddMark("")
        End If

    End Sub


    Protected Overrides Sub OnAfterOpen(ByVal rs As ResultSet)

        MyBase.OnAfterOpen(rs)
        ' Refreshes the mode from the extra query before SetReadOnly, because the Active lock
        ' depends on it.
        AuthorizationMode = CType(rs.GetValue(ID & "_ConnectorAuthorizationMode", "ExternalConnectorMail_AuthorizationMode"), MailAccountAuthorizationMode)

        SetReadOnly()
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        UpdateAuthPages()

    End Sub
    Protected Overridable Function AuthorizationEnabled() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Overridable so a subclass can turn all auth pages off through AuthorizationEnabled.
    ''' </summary>
    Protected Overridable Sub UpdateAuthPages()

        If Me.Host IsNot Nothing Then
            Me.Host.Container("AuthContainer").Visible = AuthorizationEnabled()
            Me.Host.Page("AuthContainer", "OAuth2MicrosoftPage").Visible = AuthorizationEnabled() AndAlso AuthorizationMode = MailAccountAuthorizationMode.OAuth2Microsoft

            Me.Host.Page("AuthContainer", "OAuth2GooglePage").Visible = AuthorizationEnabled() AndAlso AuthorizationMode = MailAccountAuthorizationMode.OAuth2Google

            Me.Host.Page("AuthContainer", "UsernamePage").Visible = AuthorizationEnabled() AndAlso AuthorizationMode = MailAccountAuthorizationMode.Basic
        End If

        ' The username is required only for Basic; the OAuth flows fill it in themselves.
        Me.Properties.Item("ExternalConnectorUser_Username").RequiresValue = AuthorizationEnabled() AndAlso AuthorizationMode = MailAccountAuthorizationMode.Basic

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            ' Toggling Active resets the auth error state and recomputes the lock, since the lock
            ' depends on Active.
            Case "ExternalConnectorUser_Active"
                Me.Properties.Item("ExternalConnectorUser_AuthErrorDate").ManagedValue = Nothing
                Me.Properties.Item("ExternalConnectorUser_AuthErrorCount").ManagedValue = 0
                SetReadOnly()
            ' Rebinding to another email account or user forces the account inactive.
            Case "ExternalConnectorUser_EmailAccount_ID"
                Me.Properties.Item("ExternalConnectorUser_Active").ManagedValue = False
            Case "ExternalConnectorUser_User_ID"
                Me.Properties.Item("ExternalConnectorUser_Active").ManagedValue = False
        End Select
    End Sub

    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()

        ' AndAlso binds tighter than OrElse. For example, an inactive account under OAuth2Google
        ' is locked, so only an authorize action can activate it; once active it stays editable so
        ' it can be switched off. Under Basic only the record-wide ReadOnly locks it.
        Me.Properties.Item("ExternalConnectorUser_Active").ReadOnly = Me.ReadOnly OrElse Me.Properties.Item("ExternalConnectorUser_Active").ValueAsBoolean = False AndAlso CType(AuthorizationMode, Integer) <> MailAccountAuthorizationMode.Basic

    End Sub

    ''' <summary>
    ''' One pending OAuth flow at a time; each authorize call replaces this, and OnClose cancels it.
    ''' </summary>
    Private m_tokenSource As CancellationTokenSource = Nothing

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)

        MyBase.OnClose(cancel)
        ' Cancels only when the close actually goes ahead, so a vetoed close leaves a pending
        ' authorization running.
        If Not cancel AndAlso m_tokenSource IsNot Nothing Then
            m_tokenSource.Cancel()
        End If

    End Sub


    <CallableAction()>
    Public Async Sub AuthorizeMicrosoft()
        Try

            ' Saving first persists edits and gives a new account the ID that Authorize receives.
            Me.Save()

            Dim connectorID As Long = Me.Properties.Item("ExternalConnectorUser_ExternalConnector_ID").Value
            Dim strSql = "SELECT ExternalConnector_PasswordEncrypted, ExternalConnector_PasswordSalt, ExternalConnectorMail_AuthorityUrl " &
 " FROM terpExternalConnectorsMail " &
 " INNER JOIN terpExternalConnectors ON ExternalConnectorMail_ID = ExternalConnector_ID" &
 " WHERE ExternalConnectorMail_ID=" & connectorID
            Dim ExternalConnectorsTable = Me.GetTable(strSql)
            ' Copies the secret and salt into the runtime properties, because
            ' DecryptPasswordProperty works on property names.
            Me.Properties.Item("Runtime_ExternalConnector_PasswordEncrypted").Value = ExternalConnectorsTable.GetValue("ExternalConnector_PasswordEncrypted")
            Me.Properties.Item("Runtime_ExternalConnector_PasswordSalt").Value = ExternalConnectorsTable.GetValue("ExternalConnector_PasswordSalt")


            Dim authorityUrl As String = ExternalConnectorsTable.GetValue("ExternalConnectorMail_AuthorityUrl")

            Dim clientSecret As String = Me.DecryptPasswordProperty("Runtime_ExternalConnector_PasswordEncrypted", "Runtime_ExternalConnector_PasswordSalt", True)
            ' Cancelling the previous source makes an older pending flow end with
            ' OperationCanceledException, which the catch below ignores.
            If m_tokenSource IsNot Nothing Then
                m_tokenSource.Cancel()
            End If

            m_tokenSource = New CancellationTokenSource

            Dim userId As Long = Me.Properties.Item("ExternalConnectorUser_User_ID").ValueAsInt64
            ' The decrypted connector secret is passed as the helper's first argument along with
            ' the connector's authority URL.
            Dim authResult = Await Me.GetMicrosoftAuthorizationHelper(clientSecret, authorityUrl).Authorize(Me.ID, m_tokenSource.Token)
            ' The token arrives as bytes and is stored as a UTF-8 string.
            Dim accessToken = System.Text.Encoding.UTF8.GetString(authResult.Token)

            Me.Properties.Item("ExternalConnectorUser_Username").Value = authResult.UserName
            Me.Properties.Item("Runtime_ExternalConnectorUser_Password").Value = accessToken
            Me.Properties.Item("ExternalConnectorUser_Active").Value = True
            ' The second save persists the token, username and Active flag together.
            Me.Save()
            Me.GetInteractive(Of IInteractive).ShowInformation(New ShowInformationInfo With {.Message = "SuccessfullyAuthorized"})
        Catch ex As Nortavex.LocalizableException
            ' Localizable failures are logged and shown translated; cancellations fall into the
            ' next catch and show nothing, so a superseded or closed flow stays silent.
            ts.[Error](ex, "Failed to authorize in Imap account")
            Me.GetInteractive(Of IInteractive).ShowInformation(New ShowInformationInfo With {.Message = LocalizableMessageTranslator.Translate(ex.LocalizableMessage)})
        Catch cancelEx As OperationCanceledException
            ' do nothing

        Catch ex As Exception
            ' Any other failure is logged and shows its raw message.
            ts.[Error](ex, "Failed to authorize in Imap account")
            Me.GetInteractive(Of IInteractive).ShowInformation(New ShowInformationInfo With {.Message = ex.Message})
        End Try
    End Sub
    <CallableAction()>
    Public Async Sub AuthorizeGoogle()
        Try
            Save()

            Dim connectorID As Long = Properties.Item("ExternalConnectorUser_ExternalConnector_ID").Value
            Dim strSql = "SELECT [ExternalConnector_PasswordEncrypted], [ExternalConnector_PasswordSalt] FROM terpExternalConnectors " &
 "WHERE ExternalConnector_ID=" & connectorID
            Dim ExternalConnectorsTable = GetTable(strSql)
            Properties.Item("Runtime_ExternalConnector_PasswordEncrypted").Value = ExternalConnectorsTable.GetValue("ExternalConnector_PasswordEncrypted")
            Properties.Item("Runtime_ExternalConnector_PasswordSalt").Value = ExternalConnectorsTable.GetValue("ExternalConnector_PasswordSalt")

            Dim clientSecret As String = DecryptPasswordProperty("Runtime_ExternalConnector_PasswordEncrypted", "Runtime_ExternalConnector_PasswordSalt", True)
            ' Unlike the Microsoft flow, Google also decrypts this user's own stored password and
            ' passes it with the user ID.
            Dim password As String = DecryptPasswordProperty("ExternalConnectorUser_PasswordEncrypted", "ExternalConnectorUser_PasswordSalt", True)
            If m_tokenSource IsNot Nothing Then
                m_tokenSource.Cancel()
            End If

            m_tokenSource = New CancellationTokenSource
            Dim userId As Long = Properties.Item("ExternalConnectorUser_User_ID").ValueAsInt64
            Dim accessToken = Await New GoogleMailAuthorization().Authorize(clientSecret, password, userId.ToString, Me.ID, m_tokenSource.Token)
            Properties.Item("Runtime_ExternalConnectorUser_Password").Value = accessToken
            Properties.Item("ExternalConnectorUser_Active").ManagedValue = True

            ' The username becomes the address of the linked email account, not a value returned
            ' by the flow.
            Properties.Item("ExternalConnectorUser_Username").Value = GetSQLValue("SELECT EmailAccount_Email FROM terpEmailAccounts WHERE EmailAccount_ID = " & Properties.Item("ExternalConnectorUser_EmailAccount_ID").ValueAsInt64)

            Save()
            GetInteractive(Of IInteractive).ShowInformation(New ShowInformationInfo With {.Message = "SuccessfullyAuthorized"})

        Catch ex As Nortavex.LocalizableException
            ts.[Error](ex, "Failed to authorize in Imap account")
            GetInteractive(Of IInteractive).ShowInformation(New ShowInformationInfo With {.Message = LocalizableMessageTranslator.Translate(ex.LocalizableMessage)})

        Catch cancelEx As OperationCanceledException
            ' do nothing

        Catch ex As Exception
            ts.[Error](ex, "Failed to authorize in Imap account")
            GetInteractive(Of IInteractive).ShowInformation(New ShowInformationInfo With {.Message = ex.Message})
        End Try
    End Sub

End Class
End Namespace
