' Business object for one user's Google calendar connector account. It sets defaults for new
' records and lets the user delete export sync state rows from a grid. It blocks saving an active
' account beyond the licensed seat count, and it runs an asynchronous authorization that stores
' the token and activates the account. The grid field is bound only in OnLayout, so the grid
' handlers rely on layout having run. m_tokenSource is shared by Authorize and OnClose, which
' cancel any authorization still in flight.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.Connectivity
Imports Nortavex.Connectivity.Google
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database

Namespace Administration
	Public Class GoogleConnectorAccount
		Inherits ConnectorAccountBase
		''' <summary>
		''' This one key ties the menu item created in OnCreate to the toolbar insertion, the enable
		''' toggle and the click handling.
		''' </summary>
		Private Const DeleteActionKey As String = "SyncStateDelete"

		''' <summary>
		''' This field holds the source for the most recent Authorize call. Each call cancels the
		''' previous one before replacing it.
		''' </summary>
		Private m_tokenSource As Threading.CancellationTokenSource = Nothing
		Private ts As New TraceSource("Connectivity.Google")

		Private WithEvents tgSyncStates As TreeGrid

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			Menus.Add(DeleteActionKey, "GridDeleteItem", "delete", "TTTGridDeleteItem").Enabled = False

			' These runtime properties are filled in Authorize from the connector row, so
			' DecryptPasswordProperty can decrypt the connector-level secret the same way as the
			' user's own.
			Properties.Add("Runtime_ExternalConnector_PasswordEncrypted", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_ExternalConnector_PasswordSalt", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

			' A new record is assigned to the current user and starts inactive. Its config exports
			' appointments from today at 00:00:00.
			If ID = 0 Then
				Properties("ExternalConnectorUser_User_ID").ManagedValue = Me.Portal.User.ID
				Properties("ExternalConnectorUser_Active").Value = False

				Dim ConfigXML As String = "<Params>" + Environment.NewLine _
										  + "<Param name=""ExportAppointmentsFrom"">" + Date.Today.Date.ToString("yyyy-MM-dd HH:mm:ss") + "</Param>" + Environment.NewLine _
										  + "</Params>"
				Properties("ExternalConnectorUser_ConfigXML").Value = ConfigXML

			End If
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			Me.tgSyncStates = CType(Me.Host.Control("TGGoogleExportSyncStates"), TreeGrid)
		End Sub

		''' <summary>
		''' Runs after each grid refresh. GetSelectedIDs may return Nothing, so delete stays
		''' disabled unless at least one row is selected.
		''' </summary>
		Private Sub UpdateGridToolbar(sender As Forms.Control) Handles tgSyncStates.DataRefreshed
			Dim selIDs() As Int64 = Me.tgSyncStates.GetSelectedIDs()
			Me.Menus(DeleteActionKey).Enabled = selIDs IsNot Nothing AndAlso selIDs.Length > 0
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			' Any change to the active flag clears the authorization error date and count, so a
			' reactivated account starts with no recorded failures.
			If sender.Name = "ExternalConnectorUser_Active" Then
				Properties("ExternalConnectorUser_AuthErrorDate").Value = Nothing
				Properties("ExternalConnectorUser_AuthErrorCount").Value = 0
			End If
		End Sub

		Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClickInternal(sender, Button)

			' Each selected row queues a delete of every sync state for that row's connector user,
			' not just the row itself. All deletes run in one transaction that is committed on
			' Execute. The refresh afterwards raises DataRefreshed, which resets the toolbar
			' state.
			If sender.Key = DeleteActionKey Then
				Dim data As OblaTec.BW2Browser.Tools.Table = Me.tgSyncStates.InnerTable
				If data IsNot Nothing AndAlso data.RowCount > 0 Then
					Using script = Me.Portal.CreateDBScript
						script.AddBeginTransaction()
						script.AddCommitAllTransactionsOnExecute()
						For idx As Int32 = 0 To data.RowCount - 1
							If data.Rows(idx).Selected Then
								Dim connectorUserID As Int64 = CType(data.GetValue(idx, "GoogleExportSyncState_ExternalConnectorUser_ID"), Int64)
								Dim sql As String = "DELETE FROM terpGoogleExportSyncStates WHERE GoogleExportSyncState_ExternalConnectorUser_ID = @1"
								script.AddSQL(sql, {connectorUserID})
							End If
						Next
						script.Execute()
					End Using

					Me.tgSyncStates.RefreshData()
				End If
			End If
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			' The delete item is inserted lazily when the grid queries menu states. The position
			' check keeps repeated queries from adding it twice.
			If sender.Name = "TGGoogleExportSyncStates" AndAlso e.Name = "QueryMenuItemEnabled" Then
				If Me.tgSyncStates IsNot Nothing Then
					If Me.tgSyncStates.ToolBar.GetPosition(Me.Menus(DeleteActionKey), 0) < 0 Then
						Me.tgSyncStates.ToolBar.AddAtPosition(Me.Menus(DeleteActionKey), 0, False, 0)
						Me.tgSyncStates.ToolBar.AddSeparatorAfter(Me.Menus(DeleteActionKey), 0)
					End If
				End If
			End If
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)

			' The seat check applies only to saving an active account by a non-API user. Other
			' active accounts exclude this ID, and the +1 adds this one. For example, licensed 5
			' with 5 others active gives 6 > 5, so the save is cancelled.
			If Not Cancel AndAlso Not Me.Portal.User.IsAPIUser AndAlso CBool(Properties("ExternalConnectorUser_Active").Value) Then

				Dim calsLicensed As Integer = BW2Browser.ClientLicenseChecker.Instance.GetMaxModuleCalsByBusinessObject(Nortavex.Business.Constants.Connectivity.Objects.GoogleCalendarConnector.Id)
				Dim calsLeased As Integer = CInt(Me.Portal.GetSQLValue("SELECT COUNT(*) FROM terpExternalConnectorsUsers WHERE ExternalConnectorUser_Active = 1 AND ExternalConnectorUser_BOID = " & BusinessObject.ID & " AND ExternalConnectorUser_ID <> " & ID)) + 1

				If calsLeased > calsLicensed Then
					Dim moduleId As Integer = BW2Browser.ClientLicenseChecker.Instance.GetModuleByBusinessObject(Nortavex.Business.Constants.Connectivity.Objects.GoogleCalendarConnector.Id)

					Throw New BW2CancelledException(String.Format(GetCaptionByKey("ModuleLicenseLeaseFailed"), BW2Browser.ClientLicenseChecker.Instance.GetModuleName(moduleId)), Nothing)
				End If
			End If
		End Sub

		Protected Overrides Sub OnClose(ByRef cancel As Boolean)
			MyBase.OnClose(cancel)

			' Closing cancels a pending authorization only if the close itself was not cancelled.
			If Not cancel Then
				If m_tokenSource IsNot Nothing Then
					m_tokenSource.Cancel()
				End If
			End If
		End Sub

		''' <summary>
		''' This is an Async Sub, so callers cannot await it and every failure is handled inside.
		''' </summary>
		<CallableAction>
		Public Async Sub Authorize()

			Try
				' The first save persists the record so its ID and connector ID exist before they
				' are read and passed on.
				Save()

				Dim connectorId As Int64 = Properties("ExternalConnectorUser_ExternalConnector_ID").Value

				Dim connectorData As Tools.Table = GetTable("SELECT [ExternalConnector_PasswordEncrypted], [ExternalConnector_PasswordSalt] FROM terpExternalConnectors WHERE ExternalConnector_ID=" & connectorId)
				Properties("Runtime_ExternalConnector_PasswordEncrypted").Value = connectorData.GetValue("ExternalConnector_PasswordEncrypted")
				Properties("Runtime_ExternalConnector_PasswordSalt").Value = connectorData.GetValue("ExternalConnector_PasswordSalt")

				Dim connectorAccountPassword As String = DecryptPasswordProperty("Runtime_ExternalConnector_PasswordEncrypted", "Runtime_ExternalConnector_PasswordSalt", True)
				Dim password As String = DecryptPasswordProperty("ExternalConnectorUser_PasswordEncrypted", "ExternalConnectorUser_PasswordSalt", True)
				If m_tokenSource IsNot Nothing Then
					m_tokenSource.Cancel()
				End If
				m_tokenSource = New Threading.CancellationTokenSource

				Dim userID As Int64 = Properties("ExternalConnectorUser_User_ID").ValueAsInt64

				Dim authorization As GoogleAuthorization = New GoogleCalendarAuthorization
				' The token passed in is cancelled when Authorize runs again or the form closes.
				Dim token As String = Await authorization.Authorize(connectorAccountPassword, password, userID.ToString, ID, m_tokenSource.Token)

				Properties("Runtime_ExternalConnectorUser_Password").Value = token
				Properties("ExternalConnectorUser_Active").Value = True

				' This save runs with the active flag now True, so it goes through the seat check
				' in OnBeforeSave.
				Save()

				MsgBox("SuccessfullyAuthorized")

			Catch ex As Nortavex.LocalizableException
				' Localizable errors are shown translated, and other errors with their raw
				' message.
				ts.Error(ex, "Failed to authorize in Google account")
				MsgBox(LocalizableMessageTranslator.Translate(ex.LocalizableMessage))

				' Ignore canceled Exception
			Catch ex As OperationCanceledException
			Catch ex As Exception
				ts.Error(ex, "Failed to authorize in Google account")
				MsgBox(ex.Message)
			End Try

		End Sub

	End Class
End Namespace
