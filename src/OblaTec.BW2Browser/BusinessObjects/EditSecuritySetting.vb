' Two dialog items for editing role-based security settings. EditSecuritySetting holds one
' setting's fields and records in Button whether the dialog was confirmed.
' EditSecuritySettingWizard is given a table of settings through FillList. It shows every role
' from tbw2Roles as a multi-select list, with the roles already in the table preselected. On OK it
' edits that same table in place so that the table holds one row per selected role. FillList has
' to run before layout, because OnLayout hands the list that FillList builds to the ListRoles
' control.
Namespace BusinessObjects

	Friend Class EditSecuritySetting
		Inherits BusinessItem

		Protected Overrides Sub OnCreate()
			With Properties
				.Add("Role", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "1c642167-1e80-4a0f-8524-7ddbf81bb0df", "", 0)
				.Add("SQLStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
				.Add("ConditionsSQL", BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, True)
				.Add("ConditionsProperty", BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, True)
				.Add("ConditionsFunction", BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, True)
				.Add("Access", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
				' Access offers keys 0 and 1, shown by their restriction texts, and starts at 1.
				Dim tmpListItems As New Tools.ListItems(True)
				tmpListItems.Add(0L, "Security_Restriction_0")
				tmpListItems.Add(1L, "Security_Restriction_1")
				.Item("Access").ListItems = tmpListItems
				.Item("Access").Value = 1

				.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			End With
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
			If e.Name = "Click" Then
				Select Case sender.Name
					Case "ButtonOK"
						' Button becomes 1 only on OK; on Cancel it keeps its previous value,
						' which lets the caller tell the two apart after Hide.
						Properties.Item("Button").Value = 1
						Hide()
					Case "ButtonCancel"
						Hide()
				End Select
			End If
		End Sub
	End Class

	Friend Class EditSecuritySettingWizard
		Inherits BusinessItem

		''' <summary>
		''' Holds the caller's table itself, so rows added or deleted on OK are seen by the caller.
		''' </summary>
		Friend m_tb As OblaTec.BW2Browser.Tools.Table
		Private m_List As OblaTec.BW2Browser.Tools.ListItems

		Protected Overrides Sub OnCreate()
			Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			m_List = New Tools.ListItems(False) With {.Type = Tools.ListItems.ListItemsType.MultiSelect}
		End Sub

		Friend Sub FillList(ByVal tb As Tools.Table)
			m_tb = tb
			Dim tmptb As Tools.Table = GetTable("SELECT Role_ID FROM tbw2Roles")
			Dim I As Integer

			Dim tmpText As String
			Dim tmpLong As Long
			Dim tmpString As String

			' Each role becomes a list entry keyed by its GUID, so keys can be matched against the
			' Role_Guid column of m_tb.
			For I = 0 To tmptb.RowCount - 1
				tmpLong = CLng(tmptb.GetValue(I, "Role_ID"))
				tmpString = Portal.ConfigurationInfo.GetGUIDFromID(tmpLong)
				tmpText = Portal.Cache.GetItemTextMedium(tmpLong)
				m_List.Add(tmpString, tmpText)
			Next

			Dim tmpBool As Boolean

			' Preselects every role that already has a row in the table, so the list opens showing
			' the current state.
			For I = 0 To m_tb.RowCount - 1
				tmpString = CStr(m_tb.GetValue(I, "Role_Guid"))
				tmpBool = m_List.KeyExists(tmpString)
				If tmpBool = True Then
					m_List.GetItem(tmpString).Selected = True
				End If
			Next

		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
			If e.Name = "Click" Then

				Select Case sender.Name
					Case "ButtonOK"
						' AddRemove runs before Button is set, so the table is already updated
						' when the caller sees Button = 1.
						AddRemove()
						Properties.Item("Button").Value = 1
						Hide()
					Case "ButtonCancel"
						Hide()
				End Select
			End If
		End Sub

		Protected Overrides Sub OnLayout()
			DirectCast(Host.Control("ListRoles"), Tools.List).Value = m_List
		End Sub

		Private Sub AddRemove()
			Dim I As Integer
			' Brings the table in line with the selection: with rows for roles A and B and a
			' selection of B and C, a row for C is added and A's row is removed, while B is left
			' alone.
			For I = 0 To m_List.Count - 1
				If m_List.Item(I).Selected = True Then
					If ExistsInTable(CStr(m_List.Item(I).Key)) = False Then
						AddToTable(CStr(m_List.Item(I).Key))
					End If
				Else
					If ExistsInTable(CStr(m_List.Item(I).Key)) = True Then
						RemoveFromTable(CStr(m_List.Item(I).Key))
					End If
				End If
			Next

		End Sub

		''' <summary>
		''' Returns the default False when no row matches.
		''' </summary>
		Private Function ExistsInTable(ByVal GUID As String) As Boolean
			Dim I As Integer
			For I = 0 To m_tb.RowCount - 1
				If CStr(m_tb.GetValue(I, "Role_Guid")) = GUID Then
					Return True
				End If
			Next
		End Function

		Private Sub AddToTable(ByVal GUID As String)
			' A new row gets Access 1 and an empty SQLStatement; its other columns are left as the
			' table creates them.
			m_tb.Rows.Add(1)
			m_tb.SetValue(m_tb.RowCount - 1, "Role_Guid", GUID)
			m_tb.SetValue(m_tb.RowCount - 1, "Access", 1)
			m_tb.SetValue(m_tb.RowCount - 1, "SQLStatement", "")
		End Sub

		Private Sub RemoveFromTable(ByVal GUID As String)
			Dim I As Integer
			For I = 0 To m_tb.RowCount - 1
				If CStr(m_tb.GetValue(I, "Role_Guid")) = GUID Then
					' Only the first row with that GUID is deleted.
					m_tb.DeleteRow(I)
					Exit Sub
				End If
			Next
		End Sub
	End Class

End Namespace
