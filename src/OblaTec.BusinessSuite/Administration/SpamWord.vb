' Adds property-change actions for six spam keyword fields to a business object's shared actions
' menu. It does so only when a "propertychange" submenu already exists, and it places a separator
' after those entries.
#Region "[Imports]"
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.ApplicationExtensions
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
#End Region

Namespace Administration
Public Class SpamWord
	Inherits BusinessSuiteBase

#Region "[Event Management]"

	Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

		If sharedactions.MenuItem.KeyExists("propertychange") Then
			Dim menu = sharedactions.MenuItem("propertychange")
			' Each PropertyChangeActionInfo names one field the user can change from this menu for
			' the given item and business object.
			sharedactions.AddPropertyChangeActions(menu, ItemID, boi, {New PropertyChangeActionInfo("SpamKeyword_CheckFrom"), New PropertyChangeActionInfo("SpamKeyword_CheckHeader"), New PropertyChangeActionInfo("SpamKeyword_CheckSubject"), New PropertyChangeActionInfo("SpamKeyword_CheckText"), New PropertyChangeActionInfo("SpamKeyword_DeleteMail"), New PropertyChangeActionInfo("SpamKeyword_User_ID")})
			sharedactions.AddSeparatorToMenu(menu)
		End If
	End Sub

#End Region

End Class

End Namespace
