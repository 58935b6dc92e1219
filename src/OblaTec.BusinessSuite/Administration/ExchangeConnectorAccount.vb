' Edits one user's account on an Exchange connector and lets the user authorize it. The
' authorization mode comes from the parent connector for new records, or from a select added when
' an existing record is opened. That mode decides which credential page is shown. Three sync-state
' grids each get a delete item, which is inserted into the grid's toolbar and enabled when rows
' are selected. Deleting runs one DELETE per selected row inside a single transaction. Activating
' the account requires a free license seat. Authorize saves the record, runs a cancellable OAuth2
' sign-in, and stores the resulting user name and token before saving again.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Connectivity.Exchange
Imports Nortavex.Diagnostics.Extensions

Namespace Administration

    Public Class ExchangeConnectorAccount
        Inherits ConnectorAccountBase

        ''' <summary>
        ''' Set in OnCreate only for new records and in OnAfterOpen for opened ones. UpdateAuthPages
        ''' reads it.
        ''' </summary>
        Private AuthorizationMode As ExchangeAuthorizationMode

        ''' <summary>
        ''' Each key is tied to one grid and one table in OnMenuItemClickInternal and
        ''' OnControlEvent.
        ''' </summary>
        Private Const DeleteActionKey As String = "SyncStateDelete"
        Private Const ImportDeleteActionKey As String = "SyncImportStateDelete"
        Private Const ExportDeleteActionKey As String = "SyncExportStateDelete"

        ''' <summary>
        ''' Belongs to the Authorize call in progress. A new call cancels the previous one, and
        ''' closing the form cancels it too.
        ''' </summary>
        Private m_tokenSource As CancellationTokenSource = Nothing

        Private WithEvents tgSyncStates As TreeGrid
        Private WithEvents tgSyncImportStates As TreeGrid
        Private WithEvents tgSyncExportStates As TreeGrid

        ''' <summary>
        ''' Holds three columns per state table. DeleteSyncState builds its WHERE clause from
        ''' whichever of them the grid carries.
        ''' </summary>
        Private Shared ReadOnly CompositeKeyColumns As String() = {"ExchangeImportState_Folder",
                                                       "ExchangeImportState_Date",
                                                       "ExchangeImportState_ExternalConnectorUser_ID",
                                                       "ExchangeExportState_Folder",
                                                       "ExchangeExportState_Date",
                                                       "ExchangeExportState_ExternalConnectorUser_ID",
                                                       "ExchangeSyncState_Folder",
                                                       "ExchangeSyncState_Date",
                                                       "ExchangeSyncState_ExternalConnectorUser_ID"}

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            For Each key As String In {DeleteActionKey, ImportDeleteActionKey, ExportDeleteActionKey}

                ' Starts disabled; UpdateGridDeleteAction enables it once the grid has a
                ' selection.
                With Menus.Add(key, "GridDeleteItem", "delete", "TTTGridDeleteItem")
                    .Enabled = False
                End With

            Next

            ' Runtime slots for the connector's encrypted secret and salt, filled in Authorize
            ' because DecryptPasswordProperty takes property names.
            Properties.Add("Runtime_ExternalConnector_PasswordEncrypted", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_ExternalConnector_PasswordSalt", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)

            ' Only new records default to inactive and inherit the mode from the parent, falling
            ' back to Basic. Opened records get the mode in OnAfterOpen.
            If ID = 0 Then

                Properties("ExternalConnectorUser_Active").Value = False

                If Parent IsNot Nothing AndAlso Parent.Properties.Exists("ExternalConnectorExchange_AuthorizationMode") Then
                    AuthorizationMode = CType(Parent.Properties("ExternalConnectorExchange_AuthorizationMode").Value, ExchangeAuthorizationMode)
                Else
                    AuthorizationMode = ExchangeAuthorizationMode.Basic
                End If
            End If

        End Sub

        Public Shared Sub OnOpenItemInternal(ItemID As Long, boi As BusinessObjectInfo, dbs As OblaTec.BW2Browser.Database.DBScript)

            ' Names the result after the item ID, for example "42_ConnectorAuthorizationMode", and
            ' joins the user row to its connector to fetch that connector's mode.
            dbs.AddSelect(CStr(ItemID) & "_ConnectorAuthorizationMode",
                       "SELECT ExternalConnectorExchange_AuthorizationMode FROM terpExternalConnectorsUsers " & vbNewLine &
                       "INNER JOIN terpExternalConnectorsExchange ON ExternalConnectorExchange_ID=ExternalConnectorUser_ExternalConnector_ID " & vbNewLine &
                       "WHERE ExternalConnectorUser_ID=" & CStr(ItemID))

            ReflectionInfo.InvokeBaseClass()

        End Sub

        Protected Overrides Sub OnAfterOpen(rs As ResultSet)
            MyBase.OnAfterOpen(rs)

            ' This name must be built exactly as in OnOpenItemInternal, or the lookup misses the
            ' result.
            AuthorizationMode = CType(rs.GetValue(CStr(ID) & "_ConnectorAuthorizationMode", "ExternalConnectorExchange_AuthorizationMode"), ExchangeAuthorizationMode)

        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Assigning the WithEvents fields here wires up the DataRefreshed handlers. Before
            ' layout the fields are Nothing, which the check in UpdateTreeGridToolbar allows for.
            tgSyncStates = CType(Host.Control("TGExchangeSyncStates"), TreeGrid)

            tgSyncImportStates = CType(Host.Control("TGExchangeSyncImportStates"), TreeGrid)

            tgSyncExportStates = CType(Host.Control("TGExchangeSyncExportStates"), TreeGrid)

        End Sub

        Protected Overrides Sub OnLayoutComplete()

            MyBase.OnLayoutComplete()

            UpdateAuthPages()

        End Sub

        Private Sub UpdateAuthPages()

            ' A mode other than OAuth2 or Basic hides both pages and leaves the user name
            ' optional.
            Host.Page("AuthContainer", "OAuth2Page").Visible = AuthorizationMode = ExchangeAuthorizationMode.OAuth2

            Host.Page("AuthContainer", "UsernamePage").Visible = AuthorizationMode = ExchangeAuthorizationMode.Basic

            Properties("ExternalConnectorUser_Username").RequiresValue = AuthorizationMode = ExchangeAuthorizationMode.Basic

        End Sub

        Private Sub UpdateGridToolbar(sender As Forms.Control) Handles tgSyncStates.DataRefreshed

            UpdateGridDeleteAction(tgSyncStates, DeleteActionKey)

        End Sub

        Private Sub UpdateExportGridToolbar(sender As Forms.Control) Handles tgSyncExportStates.DataRefreshed

            UpdateGridDeleteAction(tgSyncExportStates, ExportDeleteActionKey)

        End Sub

        Private Sub UpdateImportGridToolbar(sender As Forms.Control) Handles tgSyncImportStates.DataRefreshed

            UpdateGridDeleteAction(tgSyncImportStates, ImportDeleteActionKey)

        End Sub

        Private Sub UpdateGridDeleteAction(tg As TreeGrid, actioneKey As String)

            ' A Nothing result is treated like an empty selection, so the item stays disabled.
            Dim ids() As Long = tg.GetSelectedIDs
            Menus(actioneKey).Enabled = ids IsNot Nothing AndAlso ids.Length > 0

        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)

            MyBase.OnPropertyChanged(sender, OldValue)

            If sender.Name = "ExternalConnectorUser_User_ID" Then
                ' Changing the user clears the chosen email account.
                Properties("ExternalConnectorUser_EmailAccount_ID").Value = Nothing
            ElseIf sender.Name = "ExternalConnectorUser_Active" Then
                ' Toggling the active flag either way resets the authorization error date and
                ' count.
                Properties("ExternalConnectorUser_AuthErrorDate").Value = Nothing
                Properties("ExternalConnectorUser_AuthErrorCount").Value = 0
            End If

        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            Select Case sender.Key
                Case DeleteActionKey
                    DeleteSyncState(tgSyncStates, "terpExchangeSyncStates")
                Case ImportDeleteActionKey
                    DeleteSyncState(tgSyncImportStates, "terpExchangeImportStates")
                Case ExportDeleteActionKey
                    DeleteSyncState(tgSyncExportStates, "terpExchangeExportStates")
            End Select

        End Sub

        Private Sub DeleteSyncState(tg As TreeGrid, tableName As String)

            ' Only selected rows are deleted, and each is identified by its key column values, not
            ' by ID.
            Dim tb As Table = tg.InnerTable

            If tb IsNot Nothing AndAlso tb.RowCount > 0 Then

                Using dbs As DBScript = Portal.CreateDBScript

                    dbs.AddBeginTransaction()
                    ' All DELETEs run together on Execute and are committed as one transaction.
                    dbs.AddCommitAllTransactionsOnExecute()
                    For i As Integer = 0 To tb.RowCount - 1

                        If tb.Rows(i).Selected Then

                            Dim sb As New StringBuilder("DELETE FROM ")
                            sb.Append(tableName).Append(" WHERE ")

                            Dim paramValues As New List(Of Object)
                            For j As Integer = 0 To tb.Columns.Count - 1
                                Dim colName As String = tb.Columns.Column(j).Name

                                If CompositeKeyColumns.Contains(colName) Then
                                    If paramValues.Count > 0 Then
                                        sb.Append(" AND ")
                                    End If
                                    ' The count after the add gives 1-based parameter numbers,
                                    ' producing for example "ExchangeSyncState_Folder = @1 AND
                                    ' ExchangeSyncState_Date = @2 AND
                                    ' ExchangeSyncState_ExternalConnectorUser_ID = @3".
                                    paramValues.Add(tb.GetValue(i, j))
                                    sb.Append(colName).Append(" = @").Append(paramValues.Count)
                                End If
                            Next

                            dbs.AddSQL(sb.ToString(), paramValues.ToArray())
                        End If
                    Next

                    dbs.Execute()
                End Using

                ' Reloading removes the deleted rows and, through DataRefreshed, updates the
                ' delete item's enabled state.
                tg.RefreshData()

            End If

        End Sub

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Every grid on the form raises this event, and UpdateTreeGridToolbar acts only for
            ' the grid that matches sender.
            If e.Name = "QueryMenuItemEnabled" Then
                UpdateTreeGridToolbar(sender, tgSyncStates, DeleteActionKey)
                UpdateTreeGridToolbar(sender, tgSyncExportStates, ExportDeleteActionKey)
                UpdateTreeGridToolbar(sender, tgSyncImportStates, ImportDeleteActionKey)
            End If
        End Sub

        Private Sub UpdateTreeGridToolbar(sender As Forms.Control, tg As TreeGrid, actionKey As String)
            If tg IsNot Nothing AndAlso sender.Name = tg.Name Then
                ' Checking GetPosition first means the item and its separator are inserted at the
                ' front only once.
                If tg.ToolBar.GetPosition(Menus(actionKey), 0) < 0 Then
                    tg.ToolBar.AddAtPosition(Menus(actionKey), 0, False, 0)
                    tg.ToolBar.AddSeparatorAfter(Menus(actionKey), 0)
                End If
            End If
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' API users and already cancelled saves skip the license check.
            If Not Cancel AndAlso Not (Portal.User.IsAPIUser) Then

                Dim userActive As BusinessProperty = Properties("ExternalConnectorUser_Active")

                ' Only a change to active costs a seat; saving an account that was already active
                ' does not recheck.
                If userActive.HasChanged AndAlso userActive.ValueAsBoolean Then
                    Dim lv As New ExchangeConnectorLicenseValidator(Portal)
                    Dim result As ExchangeConnectorLicenseValidator.LicenseValidationResult = lv.ValidateLicense()
                    ' Using >= blocks at the limit: with 5 of 5 seats used, this activation would
                    ' be a sixth, so the save is aborted.
                    If result.UsedCalCount >= result.LicensedCalCount Then
                        Throw New BW2CancelledException(String.Format(GetCaptionByKey("ModuleLicenseLeaseFailed"), result.ModuleName), Nothing)
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)

            ' Cancels a pending Authorize only when the close really proceeds. The
            ' OperationCanceledException catch there ignores the resulting cancellation.
            If Not (cancel) AndAlso m_tokenSource IsNot Nothing Then
                m_tokenSource.Cancel()
            End If
        End Sub

        <CallableAction(CallableActionMode.Interactive)>
        Public Async Sub Authorize()

            Save()

            Debug.Assert(ID > 0)

            Const GetConnectorDetailsSQL As String =
                "SELECT [ExternalConnector_PasswordEncrypted], [ExternalConnector_PasswordSalt], [ExternalConnectorExchange_AuthorityUrl] " &
                " FROM terpExternalConnectorsExchange " &
                " INNER JOIN terpExternalConnectors ON ExternalConnector_ID = ExternalConnectorExchange_ID " &
                " WHERE ExternalConnectorExchange_ID="

            Debug.Assert(ID > 0)
            Dim connectorId As Int64 = Properties("ExternalConnectorUser_ExternalConnector_ID").Value
            Dim SQL As String = GetConnectorDetailsSQL & connectorId
            Dim tb As Table = GetTable(SQL)

            ' Copied into the runtime properties so DecryptPasswordProperty can find the secret
            ' and its salt by name.
            Properties("Runtime_ExternalConnector_PasswordEncrypted").Value = tb.GetValue("ExternalConnector_PasswordEncrypted")

            Properties("Runtime_ExternalConnector_PasswordSalt").Value = tb.GetValue("ExternalConnector_PasswordSalt")

            Dim authorityUrl As String = tb.GetValue("ExternalConnectorExchange_AuthorityUrl")

            Dim appSecret As String = DecryptPasswordProperty("Runtime_ExternalConnector_PasswordEncrypted", "Runtime_ExternalConnector_PasswordSalt", True)

            ' A repeated call cancels the earlier sign-in before starting a new one.
            If m_tokenSource IsNot Nothing Then
                m_tokenSource.Cancel()
            End If

            m_tokenSource = New CancellationTokenSource

            Dim userId As Int64 = Properties("ExternalConnectorUser_User_ID").ValueAsInt64

            Dim authProvider As MicrosoftIdentityAuthorization = New ExchangeOAuth2Authorization(appSecret, authorityUrl)

            Try

                Dim result As MicrosoftIdentityAuthorizationResult = Await authProvider.Authorize(ID, m_tokenSource.Token)

                ' The token bytes are decoded as UTF-8 and kept as this account's password value.
                Dim token As String = Encoding.UTF8.GetString(result.Token)

                Properties("ExternalConnectorUser_Username").Value = result.UserName

                Properties("Runtime_ExternalConnectorUser_Password").Value = token

                ' If the account was inactive, activating it makes the Save below pass through the
                ' license check in OnBeforeSave.
                Properties("ExternalConnectorUser_Active").Value = True

                Save()

                MsgBox("SuccessfullyAuthorized", "Prime", MessageBoxStyle.Information)

            Catch ex As LocalizableException

                ' Localizable errors are logged and then shown translated; the general catch below
                ' shows the raw message.
                ExchangeConnector.ts.Error(ex, "Failed to authorize in Exchange account")
                MsgBox(LocalizableMessageTranslator.Translate(ex.LocalizableMessage), "Prime", MessageBoxStyle.Information)

            Catch ex As OperationCanceledException
                'Ignore
            Catch ex As Exception

                ExchangeConnector.ts.Error(ex, "Failed to authorize in Exchange account")
                MsgBox(ex.Message, "Prime", MessageBoxStyle.Information)

            End Try

        End Sub

    End Class

End Namespace
