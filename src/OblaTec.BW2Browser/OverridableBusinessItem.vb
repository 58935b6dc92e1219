Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global

'''********************************************************************************************************************************************************************
'''<summary>Class OverridableBusinessItem, inheriting from the BusinessItem class, it allows an overridable tree of object.</summary>
'''********************************************************************************************************************************************************************
Public Class OverridableBusinessItem
	Inherits BusinessItem

	''' <summary>Create a BusinessObjectOverride item.</summary>
	<BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.None)> _
	Public Sub OverrideObject()
		' Runs only when the lookup returns 0, meaning no override setting exists yet for this
		' business object and item pair.
		If CLng(GetSQLValue("SELECT BusinessObjectSetting_ID FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_BusinessObject_Guid='" & BusinessObject.GUID & "' " & _
			"AND BusinessObjectSetting_Item_Guid='" & GUID & "'")) = 0L Then

			Dim SqlScript As DBScript = Portal.CreateDBScript
			' The setting save and the server event share one transaction, so they are
			' committed together when the script executes.
			SqlScript.AddBeginTransaction()
			SqlScript.AddCommitAllTransactionsOnExecute()

			Dim BusinessObjectOverride As BusinessItem = CreateItem("ffa6e226-5ddb-498c-94c7-c123e4fe352f", True)
			BusinessObjectOverride.Properties("BusinessObjectSetting_BusinessObject_Guid").Value = BusinessObject.GUID
			BusinessObjectOverride.Properties("BusinessObjectSetting_Item_Guid").Value = GUID
			BusinessObjectOverride.Properties("BusinessObjectSetting_Overridden").Value = True

			BusinessObjectOverride.SaveAndCloseToDBScript(SqlScript, False)
			PostServerEvent(SqlScript, ServerEventEnum.CreateEvent, Long.MaxValue, Long.MaxValue, "")
			SqlScript.Execute()

			' Only a TreeGrid caller is updated in place, and only if it has an ID column and
			' a BW2OverriddenObject column. Any other caller is left unchanged.
			If TypeOf ActionCallerInfo.CallingObject Is TreeGrid Then
				With DirectCast(ActionCallerInfo.CallingObject, TreeGrid)
					If .IDColumn <> "" AndAlso .InnerTable.Columns.Exists("BW2OverriddenObject") Then
						.InnerTable.SetValue(.InnerTable.GetRowIndex(ID, .IDColumn), "BW2OverriddenObject", True)
						.RefreshDataLocal()
					End If
				End With
			End If
		End If
	End Sub

	''' <summary>Handles the AddActionsMenu event of the BusinessItem class.</summary>
	''' <param name="SharedActions">The SharedActions where the menu is build.</param>
	''' <param name="ItemID">The ID of the Item for which we need to build the menu.</param>
	''' <param name="BOI">The BusinessObjectInfo.</param>
	Public Shared Sub OnAddActionsMenu(SharedActions As SharedActions, ItemID As Long, BOI As BusinessObjectInfo)
		' AndAlso skips the settings query for users who are not solution developers. Only the
		' item ID is known here, so its GUID is looked up in tbw2Items inside the same query.
		If IsAllowed(BOI) AndAlso CLng(BOI.Portal.GetSQLValue("SELECT BusinessObjectSetting_ID FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_BusinessObject_Guid='" & BOI.GUID & "' " & _
			"AND BusinessObjectSetting_Item_Guid=(SELECT Item_Guid FROM tbw2Items WHERE Item_ID=" & ItemID & ")")) = 0L Then
			SharedActions.MenuItem.AddSeparator()
			SharedActions.AddActionToMenu(SharedActions.MenuItem, "BW2OverrideObject", "BW2OverrideObject", "override", "", Nothing, ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All)
		End If
	End Sub

	''' <summary>Invokes an action on the current objects.</summary>
	''' <param name="ActionMenuItem">The ActionMenuItem that triggered the invoke.</param>
	Protected Overrides Sub OnActionInvoke(ByVal ActionMenuItem As SharedActions.ActionMenuItem)
           ' Permission is checked again on invoke, because the menu check ran only when the menu
           ' was built.
               Select Case ActionMenuItem.Key
                   Case "BW2OverrideObject"
                       If IsAllowed(BusinessObject) Then OverrideObject()

                   Case Else
                       MyBase.OnActionInvoke(ActionMenuItem)
               End Select
	End Sub

	''' <summary>Indicates if the current user is allowed to access this action.</summary>
	''' <param name="boi">The BusinessObjectInfo object.</param>
	Private Shared Function IsAllowed(boi As BusinessObjectInfo) As Boolean
		Return boi.Portal.User.IsSolutionDeveloper
	End Function

End Class
