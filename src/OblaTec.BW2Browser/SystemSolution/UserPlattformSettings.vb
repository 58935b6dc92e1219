' Provides a per-user settings form. It adds the user ID and three integration-registration flags
' as properties, and shows a tree of custom-settings folders filtered by the user's read
' permissions. On save it stores the platform settings and registers or unregisters each
' integration whose flag changed. Selecting a folder first copies default registry entries into
' rows owned by the user, then opens the folder's editor item in the settings host. Application
' item events set NeedsRefresh for security-relevant changes, and the portal's update-complete
' event then reloads the tree while the form is visible.
Imports Nortavex.ObjectModel
Imports NortaVex.Basic.NortaVex
Imports System.Web
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.SystemSolution.Classes
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.BusinessObjects

Namespace SystemSolution

Public Class UserPlattformSettings
	Inherits BusinessItem

	''' <summary>
	''' WithEvents is what lets the Handles clauses at the bottom of the class receive events; both
	''' fields are cleared in OnDispose.
	''' </summary>
	Private WithEvents m_app As Application
	Private WithEvents m_port As OblaTec.BW2Browser.Portal
	''' <summary>
	''' Set by the item created, updated and delete handlers, and read only when the portal reports
	''' that a server event update is complete.
	''' </summary>
	Private NeedsRefresh As Boolean = False
	Private Shared ts As New System.Diagnostics.TraceSource("LegacyTraceSource")
	''' <summary>
	''' Raised first in SaveSettings, before Portal.User.SavePlattformSettings, so handlers can
	''' still change what gets stored.
	''' </summary>
	Public Event BeforeSaveSettings()

#Region "Create"

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()
		m_app = Me.Application
		m_port = Me.Portal

		Properties.Add("Settings_User_ID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
		Properties("Settings_User_ID").Value = Me.Portal.User.ID

		'Setting EmailIntegrationRegistration as read-only
		Dim isReadonly As Boolean = IIf(EMailIntegration.IsIntegrationPresent(), False, True)
		Dim settingProp As BusinessProperty = Properties.Add("EmailIntegrationRegistration", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
		settingProp.ReadOnly = isReadonly
		If Not isReadonly Then
			' SuppressPropertyChanged is saved, set and restored in Finally, so assigning the
			' current registration state raises no property-changed handling, and the prior value
			' returns even if the query throws.
			Dim oldSuppressPropertyChanged As Boolean
			Try
				oldSuppressPropertyChanged = SuppressPropertyChanged
				SuppressPropertyChanged = True
				settingProp.Value = EMailIntegration.IsRegisteredMailClient()
			Catch ex As Exception
				' A failed query makes only this flag read-only; the other two are still tried.
				Portal.Trace.Log("Email integration cannot be retrieved. Control is disabled. Check NortavexProtocolsHandler log.", Me)
				settingProp.ReadOnly = True
			Finally
				SuppressPropertyChanged = oldSuppressPropertyChanged
			End Try
		End If

		settingProp = Properties.Add("PrimeRefIntegrationRegistration", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
		settingProp.ReadOnly = isReadonly
		If Not isReadonly Then
			' Same failure handling as the e-mail flag, but SuppressPropertyChanged is left
			' unchanged while the value is assigned.
			Try
				settingProp.Value = EMailIntegration.IsRegisteredPrimeRef()
			Catch ex As Exception
				Portal.Trace.Log("Prime refernce integration cannot be retrieved. Control is disabled. Check NortavexProtocolsHandler log.", Me)
				settingProp.ReadOnly = True
			End Try
		End If

		settingProp = Properties.Add("AppointmentIntegrationRegistration", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
		settingProp.ReadOnly = isReadonly
		If Not isReadonly Then
			Dim oldSuppressPropertyChanged As Boolean
			Try
				oldSuppressPropertyChanged = SuppressPropertyChanged
				SuppressPropertyChanged = True
				settingProp.Value = EMailIntegration.IsRegisteredAppointmentClient()
			Catch ex As Exception
				Portal.Trace.Log("Appointment integration cannot be retrieved. Control is disabled. Check NortavexProtocolsHandler log.", Me)
				settingProp.ReadOnly = True
			Finally
				SuppressPropertyChanged = oldSuppressPropertyChanged
			End Try
		End If
	End Sub

	Protected Overrides Sub OnDispose()
		m_app = Nothing
		m_port = Nothing
		MyBase.OnDispose()
	End Sub

#End Region

#Region "Layout"

	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()
		' The caption is the localized "UserSetting" text, then ": ", then the cached medium text
		' of the current user.
		Host.CaptionKey = GetCaptionByKey("UserSetting") & ": " & Portal.Cache.GetItemTextMedium(Portal.User.ID)
	End Sub

	Protected Overrides Sub OnFillToolBar()
		MyBase.OnFillToolBar()
		' The key "SaveAndClose1" is the one OnMenuItemClickInternal matches to save and then
		' close.
		Host.ToolBar.Add("SaveAndClose1", "SaveAndClose", "GenSaveClose", "", True)
	End Sub

	Private Function IsWin8OrNewer() As Boolean
		Dim os = Environment.OSVersion
		If os.Platform = PlatformID.Win32NT Then
			' Windows 8 is NT 6.2, so 6.1 gives False, while 6.2 and 10.0 give True.
			Return os.Version.Major > 6 Or (os.Version.Major = 6 AndAlso Not os.Version.Minor < 2)
		End If
		Return False
	End Function

#End Region

#Region "Menu"

	Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
		' Only left clicks act; saving runs before Close so the form still exists while
		' integrations are registered.
		If Button = MouseButtons.Left Then
			Select Case sender.Key
				Case "SaveAndClose1"
					SaveSettings()
					Close()
				Case "Cancel"
					Close()
			End Select
		End If
	End Sub

#End Region

#Region "SaveSettings"

	''' <summary>
	''' Order: notify listeners, persist platform settings, re-initialize the telephone handler,
	''' then apply integration changes inside an interactive context.
	''' </summary>
	Private Sub SaveSettings()
		RaiseEvent BeforeSaveSettings()
		Portal.User.SavePlattformSettings()
		Try
			' Errors here are discarded so they cannot stop the integration registration below.
			Application.InitializeTelephoneHandler()
		Catch
		End Try

		ExecuteAsInteractive(Sub(i As IInteractive)
			Dim settingProp As BusinessProperty = Properties("EmailIntegrationRegistration")
			' HasChanged gates each block, so a flag the user did not touch triggers neither a
			' registration nor an unregistration.
			If settingProp.HasChanged Then
				If settingProp.Value Then
					TryExecute(Sub()
						EMailIntegration.RegisterMailClient(Portal.GUID)
					End Sub, "EmailIntegrationRegistrationFailed", i, True, "EmailIntegrationInformationWin8")
				Else
					TryExecute(Sub()
						EMailIntegration.UnregisterMailClient()
					End Sub, "EmailIntegrationRegistrationFailed", i, True, "EmailIntegrationDisableInformationWin8")
				End If
			End If

			settingProp = Properties("PrimeRefIntegrationRegistration")
			If settingProp.HasChanged Then
				If settingProp.Value Then
					TryExecute(Sub()
						EMailIntegration.RegisterPrimeRef()
					End Sub, "PrimeRefIntegrationRegistrationFailed", i)
				Else
					TryExecute(Sub()
						EMailIntegration.UnregisterPrimeRef()
					End Sub, "PrimeRefIntegrationRegistrationFailed", i)
				End If
			End If

			settingProp = Properties("AppointmentIntegrationRegistration")
			If settingProp.HasChanged Then
				If settingProp.Value Then
					TryExecute(Sub()
						EMailIntegration.RegisterAppointmentClient(Portal.GUID)
					End Sub, "PrimeAppointmentIntegrationRegistrationFailed", i, True, "AppointmentIntegrationInformationWin8")
				Else
					TryExecute(Sub()
						EMailIntegration.UnregisterAppointmentClient()
					End Sub, "PrimeAppointmentIntegrationRegistrationFailed", i, True, "EmailIntegrationDisableInformationWin8")
				End If
			End If
		End Sub)
	End Sub

	Private Sub OpenDefaultApplicationSettings()
		' The ms-settings:defaultapps URI opens the Windows default-apps page, where the user
		' confirms handler choices.
		Process.Start("ms-settings:defaultapps")
	End Sub

	''' <summary>
	''' Runs the action. On success, and only when handleWin8Settings is set on Windows 8 or newer,
	''' it shows win8Message if one is given and opens the default-apps page. Any exception,
	''' including one from opening that page, is reported through i as a LocalizableException with
	''' errorMessageKey.
	''' </summary>
	Private Sub TryExecute(action As Action, errorMessageKey As String, i As IInteractive, Optional handleWin8Settings As Boolean = False, Optional win8Message As String = Nothing)
		Try
			action.Invoke()
			If handleWin8Settings AndAlso IsWin8OrNewer() Then
				If Not String.IsNullOrEmpty(win8Message) Then
					i.ShowInformation(New ShowInformationInfo() With {.Message = win8Message})
				End If
				OpenDefaultApplicationSettings()
			End If
		Catch ex As Exception
			i.OnException(New Nortavex.LocalizableException(errorMessageKey))
		End Try
	End Sub

#End Region

#Region "Customer-Settings"

	Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
		' Only events from the TGCustomSettings tree grid are handled; all others fall through
		' untouched.
		Select Case sender.Name
			Case "TGCustomSettings"
				Select Case e.Name
					Case "RefreshingData"
						Dim rde = DirectCast(e, RefreshingData)
						rde.Handled = True
						' Filters the loaded folder table in place before the grid shows it.
						CheckSecurity(rde.Table)
					Case "SelectRow"
						e.Handled = True
						Dim Folder_ID = DirectCast(sender, TreeGrid).SelectedItemID

						' Runs before the editor opens so the user's own registry rows for this
						' folder already exist.
						Synchronize(Folder_ID)
						Dim Translation_BusinessObject_Guid As String = ""
						' A missing column leaves the string empty, so the fixed GUID below is
						' used instead.
						Try
							Translation_BusinessObject_Guid = DirectCast(sender, TreeGrid).InnerTable.GetValue("Translation_BusinessObject_Guid")
						Catch : End Try
						If Translation_BusinessObject_Guid = "" Then
							Translation_BusinessObject_Guid = "bce11b5e-e21e-4a00-8014-3ccec91335e2"
						End If
						' The cache is brought up to Cache.MaxVersion before CreateItem builds the
						' item.
						Portal.UpdateCache(CType(Nothing, IProgressBarProvider), Portal.Cache.MaxVersion)
						Dim bi As BusinessItem = CreateItem(Translation_BusinessObject_Guid)
						' Runtime_Folder_ID is added only if absent, then always set, so the
						' opened item receives the selected folder either way.
						If Not bi.Properties.Exists("Runtime_Folder_ID") Then
							bi.Properties.Add("Runtime_Folder_ID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
						End If
						bi.Properties("Runtime_Folder_ID").Value = Folder_ID
						bi.Show(DirectCast(Me.Host("FormHostSettings"), FormHost))
				End Select
		End Select
	End Sub

	''' <summary>
	''' Marks the row and, recursively, every row whose Folder_Parent_Folder_ID equals its
	''' Folder_ID. For example, hiding folder 5 also hides its children and their children. Each
	''' call scans the whole table.
	''' </summary>
	Private Sub SetHidden(ByVal innertable As Table, ByVal ix As Integer)
		innertable.SetValue(ix, "RunTimeHide", 1)
		Dim FolderID As Long = innertable.GetValue(ix, "Folder_ID")
		For x = 0 To innertable.RowCount - 1
			If CLng(innertable.GetValue(x, "Folder_Parent_Folder_ID")) = FolderID Then
				SetHidden(innertable, x)
			End If
		Next
	End Sub

	''' <summary>
	''' Passes: hide "_global" subtrees, check permissions per row, collect candidate folders, hide
	''' candidates left with no visible child, delete hidden rows, and fix the current row.
	''' </summary>
	Private Sub CheckSecurity(ByVal innertable As Table)
		' Columns(...) is used here as an existence test for the column.
		If Not innertable.Columns("RunTimeHide") Then
			innertable.Columns.Add("RunTimeHide", BW2Global.DataTypeEnum.tBoolean)
		End If
		Dim UnvisibleFolders As New Hashtable
		Dim row As Integer
		Try
			For row = 0 To innertable.RowCount - 1
				' Matches "_global" case-insensitively; errors in this pass are discarded.
				If String.Equals(innertable.GetValueAsString(row, "Folder_Name"), "_global", StringComparison.InvariantCultureIgnoreCase) Then
					SetHidden(innertable, row)
				End If
			Next
		Catch ex As Exception

		End Try
		For row = 0 To innertable.RowCount - 1
			Try
				' Rows already hidden are skipped; a parent hidden earlier has already hidden its
				' children.
				If CInt(innertable.GetValue(row, "RunTimeHide")) = 0 Then
					Dim hat_zugriff As Boolean = False
					Dim userFolderSecurityGroupGUID As String = innertable.GetValue(row, "Folder_SecurityGroup_Guid")
					If userFolderSecurityGroupGUID <> "" Then
						' Without read permission on the folder's security group, the subtree is
						' hidden and recorded, and hat_zugriff is set so the business-object check
						' is skipped.
						If Not Portal.User.HasPermission(userFolderSecurityGroupGUID, ItemPermission.Read) Then
							SetHidden(innertable, row)
							UnvisibleFolders(CLng(innertable.GetValue(row, "Folder_ID"))) = 1
							hat_zugriff = True
						End If
					End If
					If Not hat_zugriff Then
						Dim LastZeileUseless As Boolean = False
						Dim translationBOGuid As String = innertable.GetValue(row, "Translation_BusinessObject_Guid")
						Dim IsRootFolder As Boolean = CLng(innertable.GetValue(row, "Folder_Parent_Folder_ID")) = 0
						If translationBOGuid <> "" Then
							' A known translation GUID is checked for read permission against its
							' definition's security group; an unknown GUID hides the row without
							' recording it.
							If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(translationBOGuid) Then
								Dim definition As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(translationBOGuid)
								If Not Portal.User.HasPermission(definition.SecurityGroupGUID, ItemPermission.Read, definition) Then
									SetHidden(innertable, row)
									UnvisibleFolders(CLng(innertable.GetValue(row, "Folder_ID"))) = 1
								End If
							Else
								SetHidden(innertable, row)
							End If
						ElseIf IsRootFolder Then
							If IsRootFolder AndAlso Not LastZeileUseless Then
								UnvisibleFolders(CLng(innertable.GetValue(row, "Folder_ID"))) = 1
							End If
						End If
					End If
				End If
			Catch ex As Exception
				'avoids crash if table has invalid column.
				SetHidden(innertable, row)
			End Try
		Next
		Dim de As DictionaryEntry
		' For each recorded folder still visible, only direct children are checked. For example,
		' root 1 with children 2 (hidden) and 3 (visible) stays; if 3 is hidden too, root 1 is
		' hidden.
		For Each de In UnvisibleFolders
			row = innertable.GetRowIndex(CLng(de.Key), "Folder_ID")
			If row >= 0 Then
				If CInt(innertable.GetValue(row, "RunTimeHide")) = 0 Then
					Dim hat_Child As Boolean = False
					For i = 0 To innertable.RowCount - 1
						If CLng(innertable.GetValue(i, "Folder_Parent_Folder_ID")) = CLng(de.Key) AndAlso CInt(innertable.GetValue(i, "RunTimeHide")) = 0 Then
							hat_Child = True
							Exit For
						End If
					Next
					If Not hat_Child Then
						SetHidden(innertable, row)
					End If
				End If
			End If
		Next
		' Deletes from the end so the indexes of rows not yet visited stay valid.
		For row = innertable.RowCount - 1 To 0 Step -1
			If CInt(innertable.GetValue(row, "RunTimeHide")) = 1 Then
				innertable.DeleteRow(row)
			End If
		Next
		Dim first_not_hidden = -1
		' Picks the first non-root row, or keeps -1 if every remaining row is a root.
		For row = 0 To innertable.RowCount - 1
			If CLng(innertable.GetValue(row, "Folder_Parent_Folder_ID")) <> 0 Then
				If first_not_hidden < 0 Then
					first_not_hidden = row
					Exit For
				End If
			End If
		Next
		' Moves the selection when there is none or the current row is marked hidden.
		If innertable.CurrentRowIndex < 0 OrElse CInt(innertable.GetValue("RunTimeHide")) = 1 Then
			innertable.CurrentRowIndex = first_not_hidden
		End If
	End Sub

	''' <summary>
	''' For folder Folder_ID, copies each user-editable default entry (User_ID NULL) that the
	''' current user lacks into a new row owned by that user. All saves are batched in one
	''' transaction script.
	''' </summary>
	Private Sub Synchronize(ByVal Folder_ID As Long)
		Dim sqls() As String = { _
		"SELECT * FROM tbw2UserRegistryEntries WHERE UserRegistryEntry_RegistryEntry_ID IN " & _
		"(SELECT RegistryEntry_ID FROM tbw2RegistryEntries WHERE RegistryEntry_Folder_ID=" & CStr(Folder_ID) & " AND RegistryEntry_EditableByUser=1) " & _
		"AND UserRegistryEntry_User_ID IS NULL", _
		"SELECT * FROM tbw2UserRegistryEntries WHERE UserRegistryEntry_RegistryEntry_ID IN " & _
		"(SELECT RegistryEntry_ID FROM tbw2RegistryEntries WHERE RegistryEntry_Folder_ID=" & CStr(Folder_ID) & ") AND UserRegistryEntry_User_ID=" & CStr(Portal.User.ID)}

		Dim tabs() = GetTables(sqls)
		Dim table1 = tabs(0) 'all userRegistryEntries
		Dim table2 = tabs(1) 'userRegistryEntries existing towards a Folder_ID

		Dim existingUserRegistryEntryIDs = New Hashtable
		For i = 0 To table2.RowCount - 1
			' Keyed by RegistryEntry_ID; only key membership is used below.
			existingUserRegistryEntryIDs(CLng(table2.GetValue(i, "UserRegistryEntry_RegistryEntry_ID"))) = i
		Next

		Dim j = 0
		Dim x As Integer
		Dim script = Portal.CreateDBScript()
		script.AddBeginTransaction()
		script.AddCommitAllTransactionsOnExecute()
		For i = 0 To table1.RowCount - 1
			Dim UserRegistryEntry_RegistryEntry_ID As Long = table1.GetValue(i, "UserRegistryEntry_RegistryEntry_ID")
			If Not existingUserRegistryEntryIDs.ContainsKey(UserRegistryEntry_RegistryEntry_ID) Then
				Dim UserRegistryEntry = CreateItem("e4d0ec4a-a166-4b54-94c8-e66de76da9cf", True)
				' Copies every column that matches a writable property of the new item.
				For x = 0 To table1.Columns.Count - 1
					Dim columnName = table1.Columns.Column(x).Name
					If UserRegistryEntry.Properties.Exists(columnName) Then
						If Not UserRegistryEntry.Properties(columnName).ReadOnly Then
							UserRegistryEntry.Properties(columnName).Value = table1.GetValue(i, columnName)
						End If
					End If
				Next
				' Set after the copy so the new row points at this entry and belongs to the
				' current user, whatever was copied.
				UserRegistryEntry.Properties("UserRegistryEntry_RegistryEntry_ID").Value = UserRegistryEntry_RegistryEntry_ID
				UserRegistryEntry.Properties("UserRegistryEntry_User_ID").Value = Portal.User.ID
				UserRegistryEntry.SaveAndCloseToDBScript(script, True)
				existingUserRegistryEntryIDs.Remove(UserRegistryEntry_RegistryEntry_ID)
				j = j + 1
			End If
		Next
		' j counts the rows added; the script runs only if at least one was added.
		If j > 0 Then
			script.Execute()
		End If
	End Sub

	''' <summary>
	''' Reloads the tree grid only while the form is visible.
	''' </summary>
	Private Sub UpdateSecurity()
		If Visible Then
			DirectCast(Host("TGCustomSettings"), TreeGrid).RefreshData()
		End If
	End Sub

	Private Sub m_app_ItemUpdated(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_app.ItemUpdated
		' All three item handlers only set the flag, so the reload waits until the server update
		' completes.
		If Portal.IsSecurityRelevant(boi) Then
			NeedsRefresh = True
		End If
	End Sub

	Private Sub m_app_ItemDelete1(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_app.ItemDelete
		If Portal.IsSecurityRelevant(boi) Then
			NeedsRefresh = True
		End If
	End Sub

	Private Sub m_app_ItemCreated(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_app.ItemCreated
		If Portal.IsSecurityRelevant(boi) Then
			NeedsRefresh = True
		End If
	End Sub

	Private Sub m_port_ServerEventUpdateComplete() Handles m_port.ServerEventUpdateComplete
		' Several security-relevant item events within one update lead to a single reload here.
		If NeedsRefresh Then
			UpdateSecurity()
		End If
	End Sub

#End Region

End Class
End Namespace
