' Abstract base for template items, with subclasses supplying the security field name, the
' template selector ID and the generated object GUID. On creation it runs the subclass hooks, and
' during layout it adds security actions to the TGSecurity grid toolbar. When the security field
' changes, it shows or hides the individual-security container. On security or create menu clicks,
' a new item is saved first so that it has an ID. Each save also posts an update event for the
' owning template selector.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Documents

Namespace Activities
	Public MustInherit Class TemplateBase
		Inherits BusinessSuiteBase
		Protected MustOverride Sub SetReplacementStatements()
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' Only unsaved items get replacement statements and defaults. If
			' SetReplacementStatements throws, SetDefaultValues is skipped, the error is shown,
			' and creation still goes on.
			If ID = 0 Then
				Try
					SetReplacementStatements()
					SetDefaultValues()
				Catch ex As Exception
					MyBase.MsgBox(ex.Message, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Critical, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
				End Try
			End If
		End Sub
		''' <summary>
		''' Empty by default; overrides run only for unsaved items, and only after
		''' SetReplacementStatements succeeded.
		''' </summary>
		Protected Overridable Sub SetDefaultValues()
		End Sub

		''OVERRIDEN
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			' The grid may not be in the layout, so actions are added only when it exists; adding
			' is allowed only when the item is editable.
			Dim tg As TreeGrid = CType(Me.Host.Control("TGSecurity"), TreeGrid)
			If tg IsNot Nothing Then
				Dim allowAdd As Boolean = Not Me.ReadOnly

				Dim securityManageController As New Nortavex.Business.CRM.Documents.SecurityManageController(Me.Portal)
				securityManageController.AddSecuritySettingsActionsToToolbar(tg, Me.Menus, allowAdd)
			End If
		End Sub

		Protected Overrides Sub OnSyncUIState(sender As BusinessProperty)
			' A Nothing sender means a full refresh, so the container is re-evaluated then as well
			' as when the security field itself changes.
			If sender Is Nothing OrElse sender.Name = GetSecurityFieldName() Then
				Try
					Dim containerIndividualSecurity As OblaTec.BW2Browser.Forms.Container
					containerIndividualSecurity = Host.Container("ContainerIndividualSecurity")
					If containerIndividualSecurity IsNot Nothing Then
						' Visible only when the security field equals the ID resolved from the
						' fixed GUID; any failure, such as an unconvertible value, is swallowed
						' and visibility stays unchanged.
						containerIndividualSecurity.Visible = CLng(Properties(GetSecurityFieldName).Value) = Portal.GetItemIDbyGUID("ce90a02a-ef4c-44e7-9876-62a9880d3f3a")
					End If
				Catch ex As Exception
				End Try
			End If

			MyBase.OnSyncUIState(sender)
		End Sub

		Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
			If button = MouseButtons.Left Then
				If ID = 0 Then
					' Security and create actions need a stored item, so a new item is saved
					' first; if the save fails, the error is reported and the click goes no
					' further.
					If Key.StartsWith("Sec:") OrElse Key.StartsWith("Create:") Then
						Try
							MyBase.Save()
						Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
							OnDataException(ex, Me.Silent)
							Return
						Catch ex As Exception
							MyBase.MsgBox(ex.Message, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Critical, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
							Return
						End Try
					End If
				End If

				' When the security helper handles the key, the base handler is skipped; other
				' keys and non-left clicks go to the base class.
				If SecuritySetting.HandleSecuritySettingActionClick(Key, Me, (Not [ReadOnly]), GetSecurityFieldName, False, False) Then Exit Sub
			End If

			MyBase.OnMenuItemClick(Key, button)
		End Sub
		Protected MustOverride Function GetSecurityFieldName() As String

		Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript,
			propertyResolver As Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)
			' A zero selector ID skips the event; otherwise the update event is posted through the
			' same script as the save.
			If TemplateSelectorId <> 0 Then
				Portal.PostServerEvent(dbs,
					OblaTec.BW2Global.ServerEventEnum.UpdateEvent,
					TemplateSelectorId,
					Nortavex.Business.Constants.Activities.Objects.TemplateSelector.Id,
					Portal.User.ID,
					Long.MaxValue,
					"",
					"")
			End If
		End Sub

		Protected Overrides Function GetIdentifierBrowseRestriction(boguid As String) As String
			' The identifier restriction is built with the subclass's GeneratedBusinessObjectGuid
			' passed alongside the requested GUID.
			Return GetIdentifierSqlWhere(boguid, Nothing, GeneratedBusinessObjectGuid)
		End Function

		Protected MustOverride ReadOnly Property TemplateSelectorId As Long
		Protected MustOverride ReadOnly Property GeneratedBusinessObjectGuid As String
	End Class
End Namespace
