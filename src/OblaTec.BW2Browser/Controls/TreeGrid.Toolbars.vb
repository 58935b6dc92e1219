' Builds and refreshes the grid's standard toolbar and shows its header and row context menus.
' Every entry is taken from the shared MenuItem collection, which ConfigureMenuItems fills when it
' is empty. ConfigureStandardToolbar rebuilds the toolbar cell from scratch in a fixed order of
' groups, choosing entries by grid style (Normal, Hierarchical or OLAP), by the keys listed in
' m_TB_AddedItems and by user permissions. ConfigureToolbars wraps that rebuild in
' SuspendUpdate/ResumeUpdate, while RefreshToolbar only recomputes the enabled states of items.
' Both context-menu methods fill a fresh MenuBar each time and show it only when it holds entries.
Imports OblaTec.BW2Browser.Collections
Imports OblaTec.BW2Browser.Converters
Imports OblaTec.BW2Browser.Data
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Skins
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BusinessObjectServerGlobal
Imports System.Data.SqlClient
Imports System.Drawing.Text
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Data.Statements

Namespace Controls

	Partial Public Class TreeGrid
		Inherits Forms.Control

#Region "Toolbar stuff"
		''' <summary>
		''' Method that configures the toolbar 
		''' </summary>
		Friend Sub ConfigureStandardToolbar()
			Try
				Dim l_Items As MenuItem = MenuItem
				Dim l_DoActionsOnHierarchy As Boolean = DoActionsOnHierarchy(False)
				' Counts groups placed since the last separator, so a separator is written before
				' a new group only when the counter is above zero. This avoids a leading separator
				' and doubled separators; for example, after GridView/ChartView the counter is 1,
				' so SetColumnSizes is preceded by a separator.
				Dim l_SeparatorAdded As Integer = 0

				' The chart cell is hidden while the toolbar is rebuilt; the Finally block shows
				' it again even when an exception is traced.
				If IsInChartMode() AndAlso m_ChartTBCell <> -1 Then m_TB_Standard.Cell(m_ChartTBCell).Visible = False
				' The menu items are created lazily, on the first configuration that finds the
				' collection empty.
				If l_Items.GetChildren.Length = 0 Then ConfigureMenuItems()

				' Cell 0 is cleared so that a repeated configuration re-adds every entry rather
				' than appending duplicates.
				m_TB_Standard.Cell(0).Clear()

				If m_Style = StyleTypes.OLAP AndAlso l_Items.KeyExists("GridView") AndAlso l_Items.KeyExists("ChartView") Then
					If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
					' Only the button that switches to the other view is enabled: in chart view
					' GridView is enabled and ChartView is disabled, and in grid view the reverse
					' holds.
					l_Items.Item("GridView").Enabled = ViewStyle = ViewStyleTypes.Chart
					m_TB_Standard.Add(l_Items.Item("GridView"), True)
					l_Items.Item("ChartView").Enabled = ViewStyle = ViewStyleTypes.Grid
					m_TB_Standard.Add(l_Items.Item("ChartView"), True)
					l_SeparatorAdded += 1
				End If

				If m_Style = StyleTypes.Hierarchical Then
					' Indent/Outdent appear only when hierarchy actions are allowed, both items
					' exist and "indent/outdent" was requested; their enabled states come from
					' SetIndentOutdentEnabled.
					If l_DoActionsOnHierarchy AndAlso l_Items.KeyExists("Outdent") AndAlso l_Items.KeyExists("Indent") AndAlso m_TB_AddedItems.Contains("indent/outdent") Then
						If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
						m_TB_Standard.Add(l_Items.Item("Outdent"))
						m_TB_Standard.Add(l_Items.Item("Indent"))
						SetIndentOutdentEnabled()
						l_SeparatorAdded += 1
					End If
				End If

				If m_Style <> StyleTypes.OLAP Then

					'create new actions
					Dim l_ItemsAdded As Integer = 0
					' A parent column counts as set only when it is non-empty and differs from the
					' localized "(none)" caption wrapped in parentheses.
					Dim l_HasParentColumn As Boolean = m_HierarchicalParentColumn <> "" AndAlso m_HierarchicalParentColumn <> "(" & GetCaptionByKey("none") & ")"
					Dim l_AddNew As Boolean = m_Style = StyleTypes.Hierarchical AndAlso l_HasParentColumn

					' New is always allowed for non-hierarchical grids; a hierarchical grid allows
					' it only with a parent column or when hierarchy actions are allowed.
					If l_AddNew OrElse (m_Style <> StyleTypes.Hierarchical) OrElse l_DoActionsOnHierarchy Then
						If m_TB_AddedItems.Contains("new") AndAlso l_Items.KeyExists("NewItem") Then
							If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
							l_SeparatorAdded = 0
							If ShowTBNewAsSeparateIcons Then
								' With separate icons, each drop-down child of NewItem becomes its
								' own button, which requires NewItem to be a
								' DropDownButtonMenuItem.
								For Each l_Item As MenuItem In CType(l_Items.Item("NewItem"), DropDownButtonMenuItem).DropDownItems
									m_TB_Standard.Add(l_Item)
									l_ItemsAdded += 1
								Next
							Else
								m_TB_Standard.Add(l_Items.Item("NewItem"))
								l_ItemsAdded += 1
							End If
						End If
					End If

					'open
					If m_TB_AddedItems.Contains("open") AndAlso l_Items.KeyExists("OpenItem") Then
						If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
						l_SeparatorAdded = 0
						m_TB_Standard.Add(l_Items.Item("OpenItem"))
						l_ItemsAdded += 1
					End If

					'delete
					If m_TB_AddedItems.Contains("remove") Then
						If m_Style = StyleTypes.Hierarchical Then
							If l_Items.KeyExists("Remove") AndAlso (l_DoActionsOnHierarchy OrElse l_AddNew) Then
								If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
								l_SeparatorAdded = 0
								m_TB_Standard.Add(l_Items.Item("Remove"))
								l_ItemsAdded += 1
							End If
						Else
							If l_Items.KeyExists("DeleteItem") Then
								If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
								l_SeparatorAdded = 0
								m_TB_Standard.Add(l_Items.Item("DeleteItem"))
								l_ItemsAdded += 1
							End If
						End If


					End If
					' When the action group placed items, the counter becomes their number (for
					' example 2), so the next group is separated. When nothing was placed, the
					' earlier counter value is kept.
					If l_SeparatorAdded = 0 Then l_SeparatorAdded = l_ItemsAdded

					' Enabled states are computed through IsMenuItemEnabled whether or not these
					' items were put on the toolbar.
					If l_Items.KeyExists("NewItem") Then
						Dim l_Enabled As Boolean = IsMenuItemEnabled("NewItem")
						If ShowTBNewAsSeparateIcons Then
							For Each l_item As MenuItem In CType(l_Items.Item("NewItem"), DropDownButtonMenuItem).DropDownItems
								l_item.Enabled = l_Enabled
							Next
						Else
							l_Items.Item("NewItem").Enabled = l_Enabled
						End If
					End If
					If l_Items.KeyExists("OpenItem") Then l_Items.Item("OpenItem").Enabled = IsMenuItemEnabled("OpenItem")

					If m_Style = StyleTypes.Hierarchical Then
						If l_Items.KeyExists("Remove") Then l_Items.Item("Remove").Enabled = IsMenuItemEnabled("Remove")
					Else
						If l_Items.KeyExists("DeleteItem") Then l_Items.Item("DeleteItem").Enabled = IsMenuItemEnabled("DeleteItem")
					End If

					' The toggle appears only when a hidden WHERE clause exists, and its Checked
					' state mirrors m_UseInvisibleWhere.
					If m_SQLWhereInvisible <> "" AndAlso m_TB_AddedItems.Contains("invisiblewhere") Then
						If l_Items.KeyExists("UseInvisibleWhere") Then
							If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()

							m_TB_Standard.Add(l_Items.Item("UseInvisibleWhere"))
							l_Items.Item("UseInvisibleWhere").Checked = m_UseInvisibleWhere

							l_SeparatorAdded += 1
						End If
					End If
				End If

				If IsExternalControlIntegrationEnabled() Then
					' The container receives the toolbar in the event arguments so that its
					' handlers can add their own items after the action group. Items added this
					' way do not change the separator counter.
					Dim l_E As New ControlEventArg("OnAddExternalControlMenuItems")
					l_E("Toolbar") = m_TB_Standard
					Container.RaiseControlEvent(Me, l_E)
				End If

				'update-menu
				If m_Style <> StyleTypes.OLAP Then
					If ShowTBSearch AndAlso l_Items.KeyExists("SearchText") Then
						If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
						' RefreshSearch and SearchText are placed together as one group.
						m_TB_Standard.Add(l_Items.Item("RefreshSearch"))
						m_TB_Standard.Add(l_Items.Item("SearchText"))
						l_SeparatorAdded += 1
					End If
					If ShowTBFilterToolbarEnabled Then
						If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
						m_TB_FilterBar.AddCompactModeMenuItems(m_TB_Standard)
						l_SeparatorAdded += 1
					End If

				End If

				If ShowTBTopEnabled Then
					If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
					Me.AddLabel(m_TB_Standard, "TFCaptionKey", "BW2GridTopFilterCaption", "")

					Dim l_MaxWidth As Integer = 0
					' The Top drop-down is as wide as its widest caption plus 20 pixels; for
					' example, a widest caption of 60 gives 80. It is created once only, so later
					' caption changes keep the first width.
					For l_Cnt As Integer = 0 To m_FilterTop_List.Count - 1
						l_MaxWidth = Math.Max(GetTextWidth(Me.Skin.ControlSkin.Font, m_FilterTop_List(l_Cnt).CurrentCaption), l_MaxWidth)
					Next

					If l_Items.KeyExists("Top") = False Then l_Items.Add("Top", m_FilterTop_List, l_MaxWidth + 20, "TTTTopNRecords")

					m_TB_Standard.Add(l_Items.Item("Top"))

					l_SeparatorAdded += 1
				End If

				'OLAP
				If m_Style = StyleTypes.OLAP Then
					If l_Items.KeyExists("SetColumnSizes") Then
						If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
						m_TB_Standard.Add(l_Items.Item("SetColumnSizes"), True)
						l_SeparatorAdded += 1
					End If

					'Views
					If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
					m_Views.AddToToolbar(m_TB_Standard)
					l_SeparatorAdded += 1
				End If

				'recordcount
				If l_Items.KeyExists("RecordCount") Then l_Items.Item("RecordCount").Remove()
				If m_TB_AddedItems.Contains("recordcount") AndAlso l_Items.KeyExists("GotoFirst") AndAlso l_Items.KeyExists("GotoLast") Then
					If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
					l_Items.Item("GotoFirst").Enabled = IsMenuItemEnabled("GotoFirst")
					m_TB_Standard.Add(l_Items.Item("GotoFirst"))

					Dim l_Text As String = "0/0"
					If m_Table IsNot Nothing Then
						l_Text = GetRowNo(m_Table.CurrentRowIndex) & "/" & m_Table.RowCount
						If IsAbleToReceiveMoreData Then l_Text &= "+"
					End If
					Dim l_StrLen As Integer = GetTextWidth(Me.Skin.ControlSkin.Font, l_Text)
					' A width of 40 is used when the text width measures zero or less.
					If l_StrLen <= 0 Then l_StrLen = 40
					' An existing label is updated in place, and its caption is written only when
					' it changed. Only a newly added label receives the measured width.
					If m_TB_Standard.Exists("RecordCount") Then
						If m_TB_Standard.Item("RecordCount").CurrentCaption <> l_Text Then
							m_TB_Standard.Item("RecordCount").CurrentCaption = l_Text
						End If
						Dim l_cfgText = GetCaptionByKey(If(l_Text.EndsWith("+"), "TTTGridNumberOfRecordsMoreData", "TTTGridNumberOfRecords"))
						m_TB_Standard.Item("RecordCount").CurrentToolTipText = l_cfgText
					Else
						m_TB_Standard.Add("RecordCount", l_StrLen, l_Text, "TTTGridNumberOfRecords")
					End If
					l_Items.Item("GotoLast").Enabled = IsMenuItemEnabled("GotoLast")
					m_TB_Standard.Add(l_Items.Item("GotoLast"))
					l_SeparatorAdded += 1
				End If


				'refresh
				If m_TB_AddedItems.Contains("refresh") AndAlso l_Items.KeyExists("Refresh") Then
					If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
					m_TB_Standard.Add(l_Items.Item("Refresh"))
					AddCubeLastRefreshMenuItem()
					l_SeparatorAdded += 1
				End If

				'export
				Dim l_AddExcelExport As Boolean = m_Portal.User.HasPermissionStatic("e40f897f-2aa8-4b93-b876-8108b0142281", ItemPermission.ViewFilterGroups, Nothing)
				If l_AddExcelExport AndAlso Me.BusinessObjectGUID <> "" Then
					' A single business object requires FullControl on its security group. For a
					' group, any member whose group the user can view but lacks FullControl on
					' denies export. An unknown GUID denies export.
					If m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BusinessObjectGUID) Then
						Dim l_BOI As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(BusinessObjectGUID)
						Dim l_SGUID As String = l_BOI.SecurityGroupGUID
						l_AddExcelExport = m_Portal.User.HasPermissionStatic(l_SGUID, ItemPermission.FullControl, l_BOI, , Container.BusinessItem)
					Else
						If m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BusinessObjectGUID) Then
							Dim l_Members As String = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(BusinessObjectGUID).MembersGUID
							If l_Members <> "" Then
								' Members are comma-separated GUIDs, each looked up as a business
								' object info.
								Dim l_Arr() As String = Split(l_Members, ",")
								For l_Cnt As Integer = 0 To l_Arr.GetUpperBound(0)
									Dim l_BOI As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(l_Arr(l_Cnt))
									Dim l_SGUID As String = l_BOI.SecurityGroupGUID
									' Members with an empty security group, or one the user cannot
									' view, never deny the export.
									If l_SGUID <> "" Then
										If m_Portal.User.HasPermission(l_SGUID, ItemPermission.ViewFilterGroups, l_BOI, , Container.ControlDataProvider) Then
											If Not m_Portal.User.HasPermission(l_SGUID, ItemPermission.FullControl, l_BOI, , Container.ControlDataProvider) Then
												l_AddExcelExport = False
												Exit For
											End If
										End If
									End If
								Next
							End If
						Else
							l_AddExcelExport = False
						End If
					End If
				End If

				If l_AddExcelExport AndAlso m_TB_AddedItems.Contains("excelexport") AndAlso l_Items.KeyExists("ExcelExport") Then
					If l_SeparatorAdded > 0 Then m_TB_Standard.AddSeparator()
					m_TB_Standard.Add(l_Items.Item("ExcelExport"))
					l_SeparatorAdded += 1
				End If

				'set column as NoStream
				If m_Style <> StyleTypes.OLAP AndAlso m_StreamPropertyDefinitionTable IsNot Nothing Then
					If l_Items.KeyExists("AddStreamProperty") AndAlso l_Items.KeyExists("RemoveStreamProperty") Then
						If l_SeparatorAdded > 0 Then
							m_TB_Standard.AddSeparator()
						End If
						m_TB_Standard.Add(l_Items.Item("AddStreamProperty"))
						m_TB_Standard.Add(l_Items.Item("RemoveStreamProperty"))
					End If
				End If

				' After every entry is placed, the toolbar is finalized, enabled-state handlers
				' are queried and the toolbar is repainted.
				m_TB_Standard.OnAfterConfiguration()

				RaiseQueryMenuItemEnabled()

				m_TB_Standard.Refresh()

			Catch ex As Exception
				' Errors are traced and not rethrown, so the toolbar may be left partly built.
				TraceError(ex)
			Finally
				If IsInChartMode() AndAlso m_ChartTBCell <> -1 Then m_TB_Standard.Cell(m_ChartTBCell).Visible = True
			End Try

		End Sub

		''' <summary>
		''' The rebuild runs between SuspendUpdate and ResumeUpdate. Because
		''' ConfigureStandardToolbar catches its own exceptions, ResumeUpdate is still reached, and
		''' a missing toolbar skips both calls.
		''' </summary>
		Private Sub ConfigureToolbars()
			If m_TB_Standard IsNot Nothing Then m_TB_Standard.SuspendUpdate()
			ConfigureStandardToolbar()
			If m_TB_Standard IsNot Nothing Then m_TB_Standard.ResumeUpdate()
		End Sub

		''' <summary>
		''' Method to call after changes that might affect the toolbar items' enabled states, AND ONLY them (no hierarchy changes, no indent/outdent enabled etc)
		''' </summary>
		Public Sub RefreshToolbar()
			' Only enabled states of existing items are recomputed; nothing is added or removed,
			' so a change of style or grouping needs ConfigureStandardToolbar instead.
			Dim l_Items As MenuItem = MenuItem

			If l_Items.KeyExists("NewItem") Then l_Items.Item("NewItem").Enabled = IsMenuItemEnabled("NewItem")
			If l_Items.KeyExists("OpenItem") Then l_Items.Item("OpenItem").Enabled = IsMenuItemEnabled("OpenItem")
			If m_Style = StyleTypes.Hierarchical Then
				If l_Items.KeyExists("Remove") Then l_Items.Item("Remove").Enabled = IsMenuItemEnabled("Remove")
			Else
				If l_Items.KeyExists("DeleteItem") Then l_Items.Item("DeleteItem").Enabled = IsMenuItemEnabled("DeleteItem")
			End If

			If l_Items.KeyExists("SeriesMutation") Then l_Items.Item("SeriesMutation").Enabled = IsMenuItemEnabled("SeriesMutation")

			'update
			SetIndentOutdentEnabled()
			If l_Items.KeyExists("SaveTree") Then l_Items.Item("SaveTree").Enabled = IsMenuItemEnabled("SaveTree")
			If l_Items.KeyExists("SearchText") Then l_Items.Item("SearchText").Enabled = IsMenuItemEnabled("SearchText")

			'recordcount
			If m_TB_AddedItems.Contains("recordcount") AndAlso l_Items.KeyExists("GotoFirst") AndAlso l_Items.KeyExists("GotoLast") Then
				l_Items.Item("GotoFirst").Enabled = IsMenuItemEnabled("GotoFirst")
				l_Items.Item("GotoLast").Enabled = IsMenuItemEnabled("GotoLast")
			End If

			'export
			If m_TB_AddedItems.Contains("excelexport") AndAlso l_Items.KeyExists("ExcelExport") Then
				' ExcelExport is enabled whenever the external control is hidden; the permission
				' checks from configuration are not repeated here.
				l_Items.Item("ExcelExport").Enabled = Not IsExternalControlVisible()
			End If

			RaiseQueryMenuItemEnabled()
		End Sub
#End Region

#Region "ContextMenu"
		''' <summary>
		''' Builds the popup for a clicked column header from shared menu items, adding separators
		''' only after earlier entries.
		''' </summary>
		Private Sub ShowHeaderContextMenu()
			Dim l_item As MenuItem = MenuItem

			Dim l_ContextMenu As New MenuBar
			Dim l_ItemsAdded As Integer = 0

			If m_Style <> StyleTypes.OLAP Then
				' The ID at the current row and the selected IDs are recorded before any menu
				' command can change the data.
				RememberNextID(m_Table.CurrentRowIndex)
				RememberSelectedIDs()
			End If

			' OLAP column-group, row-group and measure headers, as well as normal or hierarchical
			' column headers, allow column commands.
			Dim l_ColumnsHeader As Boolean = (m_Style = StyleTypes.OLAP AndAlso (m_SelectedHeader.Source = HeaderSources.ColGC OrElse m_SelectedHeader.Source = HeaderSources.RowGC OrElse m_SelectedHeader.Source = HeaderSources.Measures))
			Dim l_NormalHeader As Boolean = ((m_Style = StyleTypes.Normal OrElse m_Style = StyleTypes.Hierarchical) AndAlso (m_SelectedHeader.Source = HeaderSources.Columns))

			' A header of Nothing stands for the header covering all columns, which cannot be
			' removed.
			Dim l_AllHeader As Boolean = m_SelectedHeader.Header Is Nothing
			Dim l_IndentSelected As Boolean = (m_Style = StyleTypes.Hierarchical) AndAlso Not l_AllHeader AndAlso m_SelectedHeader.Header.m_Indent
			Dim l_ColumnCommandEnabled As Boolean = If(l_NormalHeader, True, l_ColumnsHeader)


			If l_AllHeader = False AndAlso l_IndentSelected = False Then
				If l_ColumnCommandEnabled Then
					' RemoveColumn is offered only when more than one column exists or in OLAP, so
					' a normal grid cannot lose its last column.
					If m_ColumnHeaders.Count > 1 OrElse m_Style = StyleTypes.OLAP Then
						l_ContextMenu.Add(l_item.Item("RemoveColumn"))
						l_ItemsAdded += 1
					End If
				End If
			End If

			If l_ColumnCommandEnabled AndAlso l_IndentSelected = False Then
				AddColumns(l_ContextMenu, l_item, l_ItemsAdded)
				If m_Style = StyleTypes.Normal Then
					If m_ColumnHeaders.Count > 1 OrElse m_RowGCHeaders.Count > 0 Then
						l_ContextMenu.AddSeparator()
						l_ContextMenu.Add(l_item.Item("GroupContainerVisible"))
						l_ItemsAdded += 1
					End If
				End If
			End If

			' Filter entries appear for OLAP group headers that carry a column filter, but not for
			' measures; both items are created once and reused.
			If l_ColumnsHeader AndAlso Not m_SelectedHeader.Source = HeaderSources.Measures Then
				If Not l_AllHeader Then
					If (m_SelectedHeader.Header).m_ColumnsFilter IsNot Nothing Then
						If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
						'filter
						If l_item.KeyExists("FilterData") = False Then
							l_item.Add("FilterData", "FilterData", "filter")
						End If
						If l_item.KeyExists("FilterDataAll") = False Then
							l_item.Add("FilterDataAll", "FilterDataChooseAll")
						End If
						l_ContextMenu.Add(l_item.Item("FilterData"))
						l_ContextMenu.Add(l_item.Item("FilterDataAll"))

						l_ItemsAdded += 1
					End If
				End If
			End If

			' Normal grids with row grouping and hierarchical grids on the indent header get
			' expand/collapse over the row nodes; OLAP headers are handled in the Else branch.
			Dim l_ExpandCollapseRows = m_Style = StyleTypes.Normal AndAlso m_RowGCHeaders.Count > 0
			Dim l_CollapseExpandIndent = m_Style = StyleTypes.Hierarchical AndAlso (Not l_AllHeader AndAlso m_SelectedHeader.Header.m_Indent)
			If l_ExpandCollapseRows OrElse l_CollapseExpandIndent Then
				If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
				AddCollapseExpand(l_ContextMenu, l_item, m_RowNodes,
								  m_SelectedRowHeader, m_SelectedHeader)
				l_ItemsAdded += 1
			Else

				If m_Style = StyleTypes.OLAP AndAlso Not l_AllHeader Then
					If m_ColGCHeaders.Count > 0 AndAlso m_SelectedHeader.Header.m_Headers Is m_ColGCHeaders Then
						' The last group level is excluded: with 3 levels, only indices 0 and 1
						' receive expand/collapse.
						If m_SelectedHeader.Header.Index < m_ColGCHeaders.Count - 1 Then
							If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
							AddCollapseExpand(l_ContextMenu, l_item, m_ColNodes,
											  Nothing, m_SelectedHeader)
							l_ItemsAdded += 1
						End If
					ElseIf m_RowGCHeaders.Count > 0 AndAlso m_SelectedHeader.Header.m_Headers Is m_RowGCHeaders Then
						If m_SelectedHeader.Header.Index < m_RowGCHeaders.Count - 1 Then
							If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
							AddCollapseExpand(l_ContextMenu, l_item, m_RowNodes,
											  m_SelectedRowHeader, m_SelectedHeader)
							l_ItemsAdded += 1
						End If
					End If
				End If
			End If

			If l_ContextMenu.Count > 0 Then
				' Editing is stopped before the popup opens, and only when the popup has entries.
				StopEdit(True)
				l_ContextMenu.ShowPopUp()
			End If
		End Sub

		''' <summary>
		''' Builds the row popup. In link mode it holds only the row menu and a selected-ID filter;
		''' otherwise it holds new/open/delete, refresh, expand/collapse, the row menu and object
		''' actions.
		''' </summary>
		Private Sub ShowContextMenu()
			Dim l_item As MenuItem = MenuItem

			Dim l_ContextMenu As New MenuBar
			Dim l_ItemsAdded As Integer = 0

			If m_Style <> StyleTypes.OLAP Then
				RememberNextID(m_Table.CurrentRowIndex)
				RememberSelectedIDs()
			End If

			Dim l_NodeClicked As Boolean = False
			' A node counts as clicked when it is a group row with a non-empty key in a
			' non-hierarchical grid, or a level-1 node in a hierarchical Outlook-style grid.
			If Not m_SelectedRowHeader Is Nothing Then
				Dim l_RowNode As Boolean = ((Not m_SelectedRowHeader.m_Node.Key = "") AndAlso
										(Not m_Style = StyleTypes.Hierarchical))

				Dim l_NodeEvent As Boolean = (m_Style = StyleTypes.Hierarchical AndAlso IsOutlookStyle() AndAlso m_SelectedRowHeader.m_Node.Level = 1)

				l_NodeClicked = l_RowNode OrElse l_NodeEvent

			End If

			RaiseOnShowContextMenu(l_NodeClicked)

			If m_LinkEnabled Then
				'add link menu
				If m_ContextMenu_Row IsNot Nothing AndAlso m_CellRow IsNot Nothing Then
					If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
					l_ContextMenu.Add(m_ContextMenu_Row)
					l_ItemsAdded += 1
				End If
				If AddSelectedIDFilter(l_ContextMenu, l_ItemsAdded > 0) Then l_ItemsAdded += 1
			Else

				If m_Style <> StyleTypes.OLAP Then

					' Row actions need a default business object info or a business object ID
					' column.
					If DefaultBusinessObjectInfo IsNot Nothing OrElse Trim(m_BOIDColumn) <> "" Then
						Dim l_DoActionsOnHierarchy As Boolean = DoActionsOnHierarchy(False)
						If (m_Style <> StyleTypes.Hierarchical) OrElse l_DoActionsOnHierarchy Then
							If m_ContextMenu_AddedItems.Contains("new") Then
								l_item.Item("NewItem").Enabled = IsMenuItemEnabled("NewItem")
								l_ContextMenu.Add(l_item.Item("NewItem"))
								l_ItemsAdded += 1
							End If
						End If

						'open
						If m_ContextMenu_AddedItems.Contains("open") AndAlso m_CellRow IsNot Nothing Then
							l_item.Item("OpenItem").Enabled = IsMenuItemEnabled("OpenItem")
							l_ContextMenu.Add(l_item.Item("OpenItem"))
							l_ItemsAdded += 1
						End If

						'delete
						If m_ContextMenu_AddedItems.Contains("remove") AndAlso m_CellRow IsNot Nothing Then
							If m_Style = StyleTypes.Hierarchical Then
								If l_DoActionsOnHierarchy Then
									' The hierarchical Remove entry takes its enabled state from
									' the DeleteItem check.
									l_item.Item("Remove").Enabled = IsMenuItemEnabled("DeleteItem")
									l_ContextMenu.Add(l_item.Item("Remove"))
									l_ItemsAdded += 1
								End If
							Else
								l_item.Item("DeleteItem").Enabled = IsMenuItemEnabled("DeleteItem")
								l_ContextMenu.Add(l_item.Item("DeleteItem"))
								l_ItemsAdded += 1
							End If
						End If
					End If
				End If

				If m_ContextMenu_AddedItems.Contains("refresh") Then
					If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
					l_ContextMenu.Add(l_item.Item("Refresh"))
					l_ItemsAdded += 1
				End If

				If m_Style = StyleTypes.Hierarchical AndAlso m_CellRow IsNot Nothing Then
					' Expand/collapse is offered only for rows whose node has children.
					If m_CellRow IsNot Nothing AndAlso m_CellRow.m_Node.ChildCount > 0 Then
						If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
						AddCollapseExpand(l_ContextMenu, MenuItem, m_RowNodes,
										  m_SelectedRowHeader, m_SelectedHeader)
						l_ItemsAdded += 1
					End If
				End If

				'contextmenu
				If m_ContextMenu_Row IsNot Nothing AndAlso m_CellRow IsNot Nothing Then
					If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
					l_ContextMenu.Add(m_ContextMenu_Row)
					l_ItemsAdded += 1
				End If
			End If

			If m_EnableActions AndAlso Not m_CellRow Is Nothing Then
				Dim l_Row As Integer = m_Table.CurrentRowIndex
				' For a clicked node, actions are filled for the node's DataLink row instead of
				' the current table row.
				If l_NodeClicked Then l_Row = m_SelectedRowHeader.m_Node.DataLink

				If FillObjectActions(l_Row, True) Then
					If m_MarkItemAsRead Then
						If MenuItem.Item("MarkItemRead").Enabled OrElse MenuItem.Item("MarkItemUnRead").Enabled Then
							If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
							l_ItemsAdded += 1
							' Read/unread entries are inserted at position 0. Since MarkItemUnRead
							' is inserted second, it ends up above MarkItemRead at the top of the
							' menu.
							If MenuItem.Item("MarkItemRead").Enabled Then
								l_ContextMenu.AddAtPosition(MenuItem.Item("MarkItemRead"), 0)
							End If
							If MenuItem.Item("MarkItemUnRead").Enabled Then
								l_ContextMenu.AddAtPosition(MenuItem.Item("MarkItemUnRead"), 0)
							End If
						End If
					End If

					'actions
					If MenuItem.KeyExists("ContextObjectActions") Then
						Dim l_MenuItems() As MenuItem = MenuItem.Item("ContextObjectActions").GetChildren()
						If l_MenuItems.Length > 0 Then
							If l_ItemsAdded > 0 Then l_ContextMenu.AddSeparator()
							l_ContextMenu.Add(l_MenuItems)
							l_ItemsAdded += 1
						End If
					End If
				End If
			End If

			' The link state at the moment the menu opened is stored, so later menu commands can
			' use these values.
			m_LinkEnabledOnMenu = m_LinkEnabled
			m_LinkValueOnMenu = m_LinkValue

			StopEdit(True)

			' Handlers may change the menu before it is shown; a menu left empty is never shown.
			RaiseOnShowPopupMenu(l_NodeClicked, l_ContextMenu)

			If l_ContextMenu.Count > 0 Then
				l_ContextMenu.ShowPopUp()
			End If

		End Sub
#End Region

		''' <summary>
		''' The dialog receives this grid before Init runs, is shown modally and is passed to
		''' CloseBItem once it closes.
		''' </summary>
		Private Sub ShowUserSettingsWizard()
			Dim l_Dlg As GridUserSettings = CreateUserSettingsWizard()
			l_Dlg.m_TG = Me
			l_Dlg.Init()
			l_Dlg.ShowDialog()
			CloseBItem(l_Dlg)
		End Sub

	End Class

End Namespace
