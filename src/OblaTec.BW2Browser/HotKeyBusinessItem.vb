' Builds a table of the selected business object's actions for the TGActions tree grid and shows
' each action's shortcut from the portal's HotKeyCache. Changing HotKey_BusinessObject_Guid
' rebuilds the table, and the grid then pulls it through RefreshingData. A CheckHotKey event
' creates or updates a hotkey business item and stores its ID in the row, while the grid's
' DeleteItem menu deletes that item again.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms
Public Class HotKeyBusinessItem
	Inherits OverridableBusinessItem

	''' <summary>
	''' Stays Nothing until UpdateBusinessObject first runs. SetValue addresses cells by column
	''' index, so indices 0–8 follow the order of the Columns.Add calls below.
	''' </summary>
	Private m_table As Tools.Table

	Public Sub New()
		MyBase.New()
	End Sub

	Private Sub UpdateBusinessObject()
		m_table = New Tools.Table()

		m_table.Columns.Add("Action_PictureName", BW2Global.DataTypeEnum.tString)
		m_table.Columns.Add("Action_CurrentCaption", BW2Global.DataTypeEnum.tString)
		m_table.Columns.Add("Action_Shortcut", BW2Global.DataTypeEnum.tString)
		m_table.Columns.Add("Action_Key", BW2Global.DataTypeEnum.tString)
		m_table.Columns.Add("Action_Enabled", BW2Global.DataTypeEnum.tBoolean)
		m_table.Columns.Add("Action_ID", BW2Global.DataTypeEnum.tDecimal)
		m_table.Columns.Add("Action_Order", BW2Global.DataTypeEnum.tDecimal)
		m_table.Columns.Add("Action_Parent_ID", BW2Global.DataTypeEnum.tDecimal)
		m_table.Columns.Add("Action_HotKey_ID", BW2Global.DataTypeEnum.tDecimal)


		Dim BOGUID As String = Properties.Item("HotKey_BusinessObject_Guid").Value
		Dim bo As Infos.BusinessObjectInfo
		Dim i As Integer
		Dim Parent As Integer()

		' With no GUID the grid still gets a table with all nine columns but no rows.
		If BOGUID = "" Then Return

		bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOGUID)

		With bo.ActionInfos
			m_table.Rows.Add(.Count)
			' Gives Count+1 zeroed slots. Parent(level) holds the 1-based row ID of the latest row
			' at that level. For rows at levels 1, 2, 2, row 1 sets Parent(1)=1, and rows 2 and 3
			' both read 1 as their parent.
			ReDim Parent(.Count)

			For i = 0 To .Count - 1
				With .Item(i)
					m_table.SetValue(i, 0, .CurrentPictureID)
					m_table.SetValue(i, 1, .CurrentCaption)
					' When a create action targets a group, it gets no shortcut and the group
					' caption is appended, for example "New" becomes "New (Group caption)".
					If .Type = Infos.ActionInfo.ActionType.CreateItem Then
						If Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(.GetCreateGUID(.m_Parameters)) Then
							m_table.SetValue(i, 2, "")
							m_table.SetValue(i, 1, .CurrentCaption & " (" & Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(.GetCreateGUID(.m_Parameters)).CurrentCaption & ")")
						Else
							Dim bo2 As Infos.BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos.Item(.GetCreateGUID(.m_Parameters))
							Dim HotKey As String
							Dim de As DictionaryEntry
							Dim currentID As Long

							HotKey = ""

							'loop through our hotkeys and see if theres a match, better would be the portal create a hotkey reference when cached data is loaded and maybe when hotkey entries change...

							For Each de In Me.Portal.HotKeyCache.HotKeyIDs
								currentID = CType(de.Key, Long)
								If Me.Portal.HotKeyCache.GetHotKeyProperty(currentID, "HotKey_BusinessObject_Guid") = bo2.GUID AndAlso Me.Portal.HotKeyCache.GetHotKeyProperty(currentID, "HotKey_ActionKey") = "Create" Then
									HotKey = CType(de.Value, String)
									m_table.SetValue(i, 8, currentID)
									Exit For
								End If
							Next

							m_table.SetValue(i, 2, HotKey)
						End If
					' Method and property-change actions match hotkeys on this object's GUID and
					' the action's own Key instead of "Create".
					ElseIf .Type = Infos.ActionInfo.ActionType.Method OrElse .Type = Infos.ActionInfo.ActionType.PropertyChange Then
						Dim HotKey As String
						Dim de As DictionaryEntry
						Dim currentID As Long

						HotKey = ""

						For Each de In Me.Portal.HotKeyCache.HotKeyIDs
							currentID = CType(de.Key, Long)
							If Me.Portal.HotKeyCache.GetHotKeyProperty(currentID, "HotKey_BusinessObject_Guid") = bo.GUID AndAlso Me.Portal.HotKeyCache.GetHotKeyProperty(currentID, "HotKey_ActionKey") = .Key Then
								HotKey = CType(de.Value, String)
								m_table.SetValue(i, 8, currentID)
								Exit For
							End If
						Next

						m_table.SetValue(i, 2, HotKey)
					Else
						m_table.SetValue(i, 2, "")
						If .Type = Infos.ActionInfo.ActionType.Separator Then
							m_table.SetValue(i, 1, "----------")
						End If
					End If
					m_table.SetValue(i, 3, .Key)
					' Only Method and PropertyChange rows count as enabled, and that flag gates
					' DeleteItem/OpenItem and shortcut assignment. Create rows can display a
					' shortcut but cannot be edited here.
					m_table.SetValue(i, 4, .Type = Infos.ActionInfo.ActionType.Method OrElse .Type = Infos.ActionInfo.ActionType.PropertyChange)
					' IDs start at 1 so that a parent value of 0 in column 7 can mean a top-level
					' row.
					m_table.SetValue(i, 5, i + 1)
					m_table.SetValue(i, 6, i)
					m_table.SetValue(i, 7, Parent.GetValue(.Level - 1))
					Parent(.Level) = i + 1
				End With
			Next
		End With
	End Sub

	Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
		Select Case sender.Name
			Case "HotKey_BusinessObject_Guid"
				' The solution GUID is copied only for a non-empty object GUID. The table is
				' rebuilt either way, and the grid is refreshed only while visible.
				If CStr(sender.Value) <> "" Then
					Properties.Item("HotKey_BusinessSolution_Guid").Value = Portal.ConfigurationInfo.BusinessObjectInfos.Item(CStr(sender.Value)).BusinessSolutionGUID
				End If
				UpdateBusinessObject()
				If Visible Then
					CType(Host.Control("TGActions"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
				End If
		End Select
	End Sub

	Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
		Select Case sender.Name
			Case "TGActions"
				Select Case True
					Case TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData
						' The grid may ask for data before any property change has built the
						' table.
						If m_table Is Nothing Then
							UpdateBusinessObject()
						End If
						With CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData)
							.Table = m_table
							.Handled = True
						End With
					Case e.Name = "QueryMenuItemEnabled"
						Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
						With CType(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
							Select Case .Key
								Case "DeleteItem", "OpenItem"
									.Return = CBool(tg.InnerTable.GetValue("Action_Enabled"))
									.Handled = True
							End Select
						End With
					Case e.Name = "SelectRow"
						With CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
							.RefreshDataLocal()
						End With
					Case e.Name = "MenuItem.DeleteItem"
						With CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
							' A nonzero hotkey ID converts to True. After deletion the ID is reset
							' to 0, so the next assignment creates a new item instead of opening
							' the deleted one.
							If CBool(.InnerTable.GetValue(.InnerTable.CurrentRowIndex, "Action_Enabled")) Then
								.InnerTable.SetValue(.InnerTable.CurrentRowIndex, "Action_Shortcut", "")
								If CType(.InnerTable.GetValue("Action_HotKey_ID"), Long) Then
									Portal.DeleteItem(CType(.InnerTable.GetValue("Action_HotKey_ID"), Long), Portal.ConfigurationInfo.BusinessObjectInfos.Item("6f145672-c656-41f7-8c58-2e8e9458e05d"), Nothing, Nothing)
									.InnerTable.SetValue(.InnerTable.CurrentRowIndex, "Action_HotKey_ID", 0)
								End If
								.Refresh()
							End If
						End With
				End Select
			Case Else
				If e.Name = "CheckHotKey" Then
					With CType(Host.Control("TGActions"), OblaTec.BW2Browser.Controls.TreeGrid)
						' A shortcut is applied only when a row is selected and the grid has
						' focus.
						If .InnerTable.CurrentRowIndex >= 0 AndAlso .HasFocus Then
							If CType(.InnerTable.GetValue("Action_Enabled"), Boolean) Then
								.InnerTable.SetValue(.InnerTable.CurrentRowIndex, "Action_Shortcut", e.StringArgument("Shortcut"))
								Dim hotKeyItem As BusinessObjects.BusinessItem
								' ID 0 means the row has no hotkey item yet. Storing the new
								' item's ID afterwards makes later presses update that item rather
								' than create another.
								If CType(.InnerTable.GetValue("Action_HotKey_ID"), Long) = 0 Then
									hotKeyItem = CreateItem("6f145672-c656-41f7-8c58-2e8e9458e05d", False)
									hotKeyItem.Properties.Item("HotKey_Shortcut").Value = e.StringArgument("Shortcut")
									hotKeyItem.Properties.Item("HotKey_ActionKey").Value = .InnerTable.GetValue("Action_Key")
									hotKeyItem.Properties.Item("HotKey_BusinessObject_Guid").Value = Properties.Item("HotKey_BusinessObject_Guid").Value
									hotKeyItem.Properties.Item("HotKey_BusinessSolution_Guid").Value = Properties.Item("HotKey_BusinessSolution_Guid").Value
									hotKeyItem.SaveAndClose()
									.InnerTable.SetValue(.InnerTable.CurrentRowIndex, "Action_HotKey_ID", hotKeyItem.ID)
								Else
									' The existing item is reopened and all four properties are
									' overwritten, so the action key and object/solution GUIDs
									' follow the current row and selection.
									hotKeyItem = OpenItem(CType(.InnerTable.GetValue("Action_HotKey_ID"), Long), BusinessObjects.BusinessItem.OpenStyle.Normal, boi:=Nothing)
									hotKeyItem.Properties.Item("HotKey_Shortcut").Value = e.StringArgument("Shortcut")
									hotKeyItem.Properties.Item("HotKey_ActionKey").Value = .InnerTable.GetValue("Action_Key")
									hotKeyItem.Properties.Item("HotKey_BusinessObject_Guid").Value = Properties.Item("HotKey_BusinessObject_Guid").Value
									hotKeyItem.Properties.Item("HotKey_BusinessSolution_Guid").Value = Properties.Item("HotKey_BusinessSolution_Guid").Value
									hotKeyItem.SaveAndClose()
								End If

								.Refresh()
							End If
							' Marked handled even when the selected row is disabled and nothing
							' was changed.
							e.Handled = True
						ElseIf Host.Control("Input_Shortcut").HasFocus Then
							Dim shortcut As String = e.StringArgument("Shortcut")
							Select Case CType(e.Argument("Key"), Keys)
								Case Keys.Back
								Case Keys.Clear

							End Select
						End If
					End With
				End If
		End Select

	End Sub
	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()
		' Set on every layout pass, after the base layout has run.
		CType(Host.Control("Input_Shortcut"), Controls.InputControl).m_HandleAsShortcut = True
	End Sub
End Class
