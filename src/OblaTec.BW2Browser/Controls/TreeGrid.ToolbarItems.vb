' Builds and maintains the TreeGrid's toolbar and context-menu items, and creates new items by
' browsing for records. ConfigureMenuItems rebuilds the whole MenuItem set, and the other helpers
' read or adjust entries it added: UpdateAutosizeButton works on the OLAP "SetColumnSizes"
' drop-down, and AddCollapseExpand copies "ExpandAll" and "CollapseAll" into a context MenuBar.
' AddDefaultAddedItems fills the two case-insensitive key sets that decide which optional entries
' appear, so it must run before AddCollapseExpand reads them. BrowseForNewItem opens a browse
' dialog and creates one business item per chosen ID, either batched in a DBScript transaction or
' saved one by one.
#Region "Imports"

Imports System.ComponentModel

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Database.Reader
Imports OblaTec.BW2Browser.Docs
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.OLAP
Imports OblaTec.BW2Browser.Tools
Imports Nortavex

#End Region

Namespace Controls

Partial Public Class TreeGrid : Inherits OblaTec.BW2Browser.Forms.Control
	Implements OblaTec.BW2Browser.Forms.IScrollable,
               IFilterable,
               OblaTec.BW2Browser.Infos.IUpdatableGridInfo

	''' <summary>
	''' Returns the key of the move-destination row's node converted to Long. It is 0 when there is
	''' no destination or when the conversion throws, because the exception is only logged.
	''' </summary>
	Public ReadOnly Property TargetItemID As Long
		Get
			Dim RetVal As Long

			Try
				If m_MoveRowDest Is Nothing = False Then
					RetVal = CType(m_MoveRowDest.m_Node.Key, Long)
				End If
			Catch ex As Exception
				m_Portal.Trace.Log(ex, Me)
			End Try

			Return RetVal
		End Get
	End Property

	Public ReadOnly Property LastSQLStatement As String
		Get
			Return m_LastStatement
		End Get
	End Property

	''' <summary>
	''' True only when the grid is neither in chart mode nor showing an external control. The two
	''' empty branches leave the result False.
	''' </summary>
	Private Function ShowNormalGridContent() As Boolean
		Dim blnRetVal As Boolean

		If IsInChartMode() Then

		ElseIf IsExternalControlVisible() Then

		Else
			blnRetVal = True
		End If

		Return blnRetVal
	End Function

	''' <summary>
	''' Replaces both key sets. The invariant case-insensitive comparer lets callers test keys such
	''' as "ExcelExport" against the lowercase entries added here.
	''' </summary>
	Private Sub AddDefaultAddedItems()
        m_TB_AddedItems = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
        m_ContextMenu_AddedItems = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)

        With m_TB_AddedItems
            .Add("indent/outdent")
            .Add("new")
            .Add("open")
            .Add("remove")
            .Add("invisiblewhere")
            .Add("searchtext")
            .Add("filtertoolbarenabled")
            .Add("topenabled")
            .Add("recordcount")
            .Add("excelexport")
        End With

        ' AddCollapseExpand reads this set to decide which context-menu entries may appear.
        With m_ContextMenu_AddedItems
            .Add("collapseall")
            .Add("expandall")
        End With
	End Sub

	''' <summary>
	''' Clears IgnoreRefresh and repaints only those toolbars that had it set, so an already visible
	''' toolbar is not invalidated again.
	''' </summary>
	Private Sub MakeToolbarsVisible()
		If m_TB_Standard.IgnoreRefresh = True Then
			m_TB_Standard.IgnoreRefresh = False
			m_TB_Standard.InvalidateDisplay()
		End If

		If m_TB_FilterBar.IgnoreRefresh = True Then
			m_TB_FilterBar.IgnoreRefresh = False
			m_TB_FilterBar.InvalidateDisplay()
		End If
	End Sub

	''' <summary>
	''' Relies on the "SetColumnSizes" drop-down that AddDropDownButton_AutosizeOLAPColumns adds,
	''' which ConfigureMenuItems creates only in OLAP style.
	''' </summary>
	Private Sub UpdateAutosizeButton(ToKey As AutosizeOLAPColumns)
		m_SelectedOLAPColumnWidth = ToKey

		Dim DropDown As DropDownButtonMenuItem = CType(MenuItem.Item("SetColumnSizes"), DropDownButtonMenuItem)

		Dim FoundKey As Boolean = False
		' CStr on an enum yields its numeric text. This matches the keys built with
		' CStr(AutosizeOLAPColumns.…) when the drop-down was filled.
		Dim strToKey As String = CStr(m_SelectedOLAPColumnWidth)

		For X As Integer = 0 To DropDown.DropDownItems.GetUpperBound(0)
			If DropDown.DropDownItems(X).Key = strToKey Then
				DropDown.SelectedItem = DropDown.DropDownItems(X)
				DropDown.ButtonItem = DropDown.SelectedItem
				DropDown.SetToolTipTextKey(DropDown.SelectedItem.CurrentToolTipText)
				FoundKey = True
				Exit For
			End If
		Next

		' A mode that matches neither ToDefault nor ToMax leaves the button with no selection and
		' the "CustomizedColumnWidth" tooltip.
		If FoundKey = False Then
			DropDown.SelectedItem = Nothing
			DropDown.ButtonItem = Nothing
			DropDown.SetToolTipTextKey("CustomizedColumnWidth")
		End If
	End Sub

	''' <summary>
	''' Builds a two-entry drop-down keyed by enum value strings. It preselects the entry for the
	''' current m_SelectedOLAPColumnWidth and uses its tooltip, otherwise the customized-width
	''' tooltip.
	''' </summary>
	Private Sub AddDropDownButton_AutosizeOLAPColumns(MenuItem As MenuItem)
		'autoset column sizes list
		Dim dropdownmenu As MenuItem = New Menus(Container.BusinessItem, False).Add("DropDownColumnSizeMenuItems")
		dropdownmenu.Add(CStr(AutosizeOLAPColumns.ToDefault), "FitToDefaultColumnWidth", "FitToDefaultColumnWidth", "FitToDefaultColumnWidth")
		dropdownmenu.Add(CStr(AutosizeOLAPColumns.ToMax), "FitToMaxColumnWidth", "FitToMaxColumnWidth", "FitToMaxColumnWidth")

		Dim selected As MenuItem = Nothing
		If dropdownmenu.KeyExists(CStr(m_SelectedOLAPColumnWidth)) = True Then
			selected = dropdownmenu.Item(CStr(m_SelectedOLAPColumnWidth))
		End If

		Dim ToolTip As String = "CustomizedColumnWidth"

		If selected Is Nothing = False Then
			ToolTip = selected.CurrentToolTipText
		End If

		MenuItem.AddDropDownButton("SetColumnSizes", dropdownmenu.GetChildren(), ToolTip, selected, "autosize")
	End Sub

	''' <summary>
	''' Runs only when BrowseInfo.Found is set. The user picks one or more records, and each nonzero
	''' ID becomes a new item whose BrowseInfo.Name property holds that ID. The unique browse types
	''' first exclude IDs already shown in the grid.
	''' </summary>
	Private Sub BrowseForNewItem(BOInfo As BusinessObjectInfo, BrowseInfo As DefaultValueBrowseInfo)
		If BrowseInfo.Found = True Then
			Try
				Dim BrowseRestriction As String = ""

				' Parentheses keep the existing restriction's precedence intact when the NOT IN
				' clause is appended with AND.
				If BrowseInfo.BrowseRestriction = "" = False Then
					BrowseRestriction = "(" & BrowseInfo.BrowseRestriction & ")"
				End If

				If BrowseInfo.BrowseType = DefaultValueBrowseType.BrowseUnique _
				OrElse BrowseInfo.BrowseType = DefaultValueBrowseType.BrowseMultipleUnique Then
					If m_Table Is Nothing = False Then
						If m_Table.RowCount > 0 Then
							Dim Header As TGHeaders.TGHeader = Nothing
							Dim FieldName As String = BrowseInfo.Name

							' If no column is named exactly after the property, the first header
							' whose Translation ends with that name supplies the field, and that
							' header's translation is used below.
							If m_Table.Columns.Exists(FieldName) = False Then
								For X As Integer = 0 To m_ColumnHeaders.Count - 1
									With m_ColumnHeaders.Item(X)
										If .Translation.EndsWith(BrowseInfo.Name) = True Then
											FieldName = .FieldName
											Header = m_ColumnHeaders.Item(X)
											Exit For
										End If
									End With
								Next
							End If

							If m_Table.Columns.Exists(FieldName) = True Then
								Dim Translation As Cache.TranslationTree = Nothing

								If Header Is Nothing = False Then
									' A translation tree is used only when the header's
									' Translation contains a backslash. Each cell value is then
									' mapped through Translate before being collected.
									If InStr(Header.Translation, "\") > 0 Then
										Translation = m_Portal.Cache.GetTranslationTree(Header.Translation)
									End If
								End If

								Dim IDList As String = ""
								Dim Value As String
								Dim ParsedID As Long

								For X As Integer = 0 To m_Table.RowCount - 1
									Value = CType(m_Table.GetValue(X, FieldName), String)

									If Translation Is Nothing = False AndAlso Value = "" = False Then
										Value = CType(Translation.Translate(CType(Value, Long)), String)
									End If

									' Only nonempty, nonzero values that parse as invariant
									' integers are collected, and each is rewritten from the
									' parsed Long. For example, rows "12", "0", "", "abc" and "
									' 007" give IDList "12,7" and the clause "([{IDFIELD}] NOT IN
									' (12,7))".
									If Value = "" = False _
									AndAlso Value = "0" = False _
									AndAlso Long.TryParse(Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ParsedID) Then
										Value = ParsedID.ToString(Globalization.CultureInfo.InvariantCulture)

										If IDList = "" = True Then
											IDList = Value
										Else
											IDList = IDList & "," & Value
										End If
									End If
								Next

								If IDList = "" = False Then
									If BrowseRestriction = "" = True Then
										BrowseRestriction = "([{IDFIELD}] NOT IN (" & IDList & "))"
									Else
										BrowseRestriction = BrowseRestriction & " AND ([{IDFIELD}] NOT IN (" & IDList & "))"
									End If
								End If
							End If
						End If
					End If
				End If

				Dim BrowseButtons As MessageBoxButton = MessageBoxButton.OK
				' A one-element array, so the single-select branch can store its ID in slot 0 and
				' both branches share the loops below. Zero IDs are skipped there.
				Dim Items(0) As Long

				Select Case BrowseInfo.BrowseType
					Case DefaultValueBrowseType.BrowseMultiple,
					     DefaultValueBrowseType.BrowseMultipleUnique
						Items = Container.BusinessItem.BrowseMultiSelect(BrowseInfo.BrowseGUID, BrowseRestriction, "", BrowseButtons, Nothing)
					Case Else
						Dim BrowseID As Long = Container.BusinessItem.Browse(BrowseInfo.BrowseGUID, 0, BrowseRestriction, "", BrowseButtons)
						Items(0) = BrowseID
				End Select

				' Items are created only if BrowseButtons reads OK after the browse call.
				If BrowseButtons = MessageBoxButton.OK Then
					If Items.GetUpperBound(0) >= 0 Then
						Try
							m_App.Hourglass()

							Select Case BrowseInfo.BrowseType
								Case DefaultValueBrowseType.BrowseMultiple,
							         DefaultValueBrowseType.BrowseMultipleUnique
									' Multi-select saves every new item into one script inside a
									' transaction that is committed on Execute. A failure while
									' building one item is reported, that item is closed, and the
									' remaining items still go into the script.
									Dim Script As DBScript = m_Portal.CreateDBScript()

									Script.AddBeginTransaction()
									Script.AddCommitAllTransactionsOnExecute()

									For X As Integer = 0 To Items.GetUpperBound(0)
										If Items(X) = 0 = False Then
											Dim BItem As BusinessObjects.BusinessItem = Nothing

											Try
												BItem = NewItem(BOInfo, False)

												If BItem Is Nothing = False Then
													BItem.Properties(BrowseInfo.Name).Value = Items(X)

													BItem.Silent = True
													BItem.SaveAndCloseToDBScript(Script, False)
												End If
											Catch ex As BW2CancelledException
												m_Portal.Trace.Log(ex, Me)
												CloseBItem(BItem)
												BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
											Catch ex As LocalizableException
												m_Portal.Trace.Log(ex, Me)
												CloseBItem(BItem)
												BalloonBox(LocalizableMessageTranslator.Translate(ex.LocalizableMessage), m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
											Catch ex As Exception
												' Every user gets the generic "could not create"
												' caption. Solution developers additionally see the
												' raw exception text first.
												m_Portal.Trace.Log(ex, Me)
												CloseBItem(BItem)
												Dim Caption As String = GetCaptionByKey("BW2CouldNotCreateItem")
												If IsUserSolutionDeveloper Then
													BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
												End If
												BalloonBox(Caption, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
											End Try
										End If
									Next

									' A failure while executing the batch is reported once:
									' developers see the exception message, and other users see
									' the generic caption.
									Try
										Script.Execute()
									Catch ex As Exception
										m_Portal.Trace.Log(ex, Me)

										If IsUserSolutionDeveloper Then
											BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
										Else
											Dim Caption As String = GetCaptionByKey("BW2CouldNotCreateItem")
											BalloonBox(Caption, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
										End If
									End Try
								' Single selection saves each item directly with SaveAndClose
								' instead of going through a script.
								Case Else
									For X As Integer = 0 To Items.GetUpperBound(0)
										Dim BItem As BusinessObjects.BusinessItem = Nothing

										Try
											If Items(X) = 0 = False Then
												BItem = NewItem(BOInfo, False)
											End If

											If BItem Is Nothing = False AndAlso Items(X) = 0 = False Then
												BItem.Properties(BrowseInfo.Name).Value = Items(X)

												BItem.Silent = True
												BItem.SaveAndClose()
											End If
										Catch ex As Exception
											m_Portal.Trace.Log(ex, Me)
											CloseBItem(BItem)
											If IsUserSolutionDeveloper Then
												BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
											Else
												Dim Caption As String = GetCaptionByKey("BW2CouldNotCreateItem")
												BalloonBox(Caption, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
											End If
										End Try
									Next
							End Select
						Finally
							' The hourglass is ended even if item creation or script execution
							' throws.
							m_App.EndHourglass()
						End Try
					End If
				End If
			Catch ex As Exception
				' Any other failure, including a translation or browse error, ends the whole
				' operation here.
				TraceError(ex)
			End Try
		End If
	End Sub

	''' <summary>
	''' Removes any MenuItem entry with the same key, then ensures the toolbar holds a label. An
	''' existing label has its caption and tooltip keys reset only when the translated text differs.
	''' A new label is sized to the caption's width in the skin font.
	''' </summary>
	Private Sub AddLabel(TB As ToolBar, MenuItemKey As String, CaptionKey As String, Optional TooltipKey As String = "")
		If MenuItem.KeyExists(MenuItemKey) Then
			MenuItem.Item(MenuItemKey).Remove()
		End If

		Dim Caption As String = GetCaptionByKey(CaptionKey)

		If TB.Exists(MenuItemKey) Then
			Dim Item As MenuItem = TB.Item(MenuItemKey)

			If Item.CurrentCaption <> Caption Then
				Item.SetCaptionKey(CaptionKey)
			End If

			If TooltipKey = "" = False Then
				Dim ToolTip As String = GetCaptionByKey(TooltipKey)

				If Item.CurrentToolTipText <> ToolTip Then
					Item.SetToolTipTextKey(TooltipKey)
				End If
			End If

		Else
			Dim Width As Integer = GetTextWidth(Skin.ControlSkin.Font, Caption)

			TB.Add(MenuItemKey, Width, CaptionKey, TooltipKey, 0)
		End If
	End Sub

	''' <summary>
	''' Adds Expand All and Collapse All to the context bar unless the grid is SingleExpanded. Pass
	''' X=0 handles expand and X=1 handles collapse. With a selected header, an entry is added only
	''' when IsLastNodeWithChildren is False for that header's node index. Without a header, both
	''' listed entries are added. Enabled is True in every path.
	''' </summary>
	Private Sub AddCollapseExpand(MBar As MenuBar, MItem As MenuItem, Nodes As TGNodes, SelectedHeader As TGHeaders.TGHeader, SelectedGCHeader As MoveHeaderStruct)
		Dim ExpandAllInContext As Boolean = m_ContextMenu_AddedItems.Contains("expandall")
		Dim CollapseAllInContext As Boolean = m_ContextMenu_AddedItems.Contains("collapseall")

		If m_BehaviourStyle <> BehaviourStyleTypes.SingleExpanded Then
			If ExpandAllInContext _
			OrElse CollapseAllInContext Then
				Dim AddCollapseAll As Boolean = False
				Dim AddExpandAll As Boolean = False

				For X As Integer = 0 To 1
					If (X = 0 AndAlso ExpandAllInContext) _
					OrElse (X = 1 AndAlso CollapseAllInContext) Then
						Dim Enabled As Boolean = True

						If SelectedHeader Is Nothing = False Then
							Dim NodeIndex As Integer = SelectedHeader.m_Node.Index

							If IsLastNodeWithChildren(Nodes, NodeIndex) = False Then
								If X = 0 Then
									AddExpandAll = True
								Else
									AddCollapseAll = True
								End If
							End If
						Else
							If X = 0 Then
								AddExpandAll = True
							Else
								AddCollapseAll = True
							End If
						End If

						If X = 0 Then
							MItem.Item("ExpandAll").Enabled = Enabled
						Else
							MItem.Item("CollapseAll").Enabled = Enabled
						End If
					End If
				Next

				If AddCollapseAll = True _
				OrElse AddExpandAll = True Then
					' A separator is added only if the bar already has entries, so the menu never
					' starts with one.
					If MBar.Count > 0 Then
						MBar.AddSeparator()
					End If

					If AddExpandAll = True Then
						If ExpandAllInContext Then
							MBar.Add(MItem.Item("ExpandAll"))
						End If
					End If

					If AddCollapseAll = True Then
						If CollapseAllInContext Then
							MBar.Add(MItem.Item("CollapseAll"))
						End If
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Rebuilds every toolbar item from scratch: common commands, style-specific commands, the
	''' search input, then the view and layout items. Finally it raises "MenuItemsRefreshed".
	''' m_InputSearchText is cleared first so it never points at an item removed by Clear.
	''' </summary>
	Private Sub ConfigureMenuItems()
		Dim MenuItem As MenuItem = Me.MenuItem

        m_InputSearchText = Nothing

        MenuItem.Clear()

        AddDropDownButton_New(MenuItem)

        MenuItem.Add("OpenItem", "GridOpenItem", "Edit", "TTTGridOpenItem")
        MenuItem.Add("DeleteItem", "GridDeleteItem", "Delete", "TTTGridDeleteItem")
        MenuItem.Add("CollapseAll", "CollapseAll", "CollapseAll", "TTTCollapseAll")
        MenuItem.Add("ExpandAll", "ExpandAll", "ExpandAll", "TTTExpandAll")
        MenuItem.Add("Refresh", "GridRefreshData", "Refresh", "TTTGridRefreshData")
        MenuItem.Add("GotoFirst", "GridToFirst", "First", "TTTGridToFirst")
        MenuItem.Add("GotoLast", "GridToLast", "Last", "TTTGridToLast")
        MenuItem.Add("ExcelExport", "GridExcelExport", "ExcelExport", "TTTGridExcelExport")
        MenuItem.Add("Autosize", "GridAutoSize", "Autosize", "TTTGridAutoSize")
        MenuItem.Add("UseInvisibleWhere", "UseInvisibleFilter", "Filter", "TTTUseInvisibleFilter")
        ' Hierarchical style gets the node indent, outdent and remove commands. OLAP style gets
        ' chart/grid switching and the column-size drop-down that UpdateAutosizeButton relies on.
        Select Case m_Style
            Case StyleTypes.Hierarchical
                MenuItem.Add("Indent", "GridIndent", "Indent", "TTTGridIndent")
                MenuItem.Add("Outdent", "GridOutdent", "Outdent", "TTTGridOutdent")
                MenuItem.Add("Remove", "GridRemoveNode", "Delete", "TTTGridRemoveNode")

            Case StyleTypes.OLAP
                MenuItem.Add("ChartView", "BW2ChartView", "graph", String.Empty)
                MenuItem.Add("GridView", "BW2GridView", "table", String.Empty)
                AddDropDownButton_AutosizeOLAPColumns(MenuItem)
        End Select

        ' Series mutation and the stream-property commands appear for every style except OLAP.
        If m_Style <> StyleTypes.OLAP Then
            MenuItem.Add("SeriesMutation", "BW2GridSeriesMutation", String.Empty, "TTTGridSeriesMutation")
            MenuItem.Add("AddStreamProperty", "AddStreamProperty", "New", "TTTAddStreamProperty")
            MenuItem.Add("RemoveStreamProperty", "RemoveStreamProperty", "Delete", "TTTRemoveStreamProperty")
        End If

        MenuItem.Add("RefreshSearch", "GridRefreshSearch", "search", "GridRefreshSearch")

        ' When the search box is empty it falls back to the translated "SearchFor" caption, and it
        ' offers autocomplete.
        m_InputSearchText = MenuItem.AddInput("SearchText", m_SearchTextMenuItemWidth, "SearchFor", "", "TTTGridSearchText")
        m_InputSearchText.FallbackDefaultValue = GetCaptionByKey("SearchFor")
        m_InputSearchText.UseAutoComplete = True

        MenuItem.Add("MarkItemRead", "GridMarkItemRead", "markasread", "")
        MenuItem.Add("MarkItemUnRead", "GridMarkItemUnRead", "markasunread", "")
        MenuItem.Add("ShowEditUserSettings", "EditUserSettings", "organize", "TTTEditUserSettings")
        MenuItem.Add("RestoreLayout", "ControlResetUserSettings", "grid_resetusersettings", "ControlResetUserSettings")
        ' The toggle button's initial checked state comes from RowGCVisible.
        MenuItem.Add("GroupContainerVisible", CheckBoxMenuItem.CheckBoxStyle.Button, RowGCVisible, "BW2GridRowGroupPool", "grid_showgrouping", "TTTShowHideGroupContainer")
        MenuItem.Add("RemoveColumn", "BW2GridRemoveColumn", "grid_columnremove", "TTTGridRemoveColumn")
        MenuItem.Add("FilterSelectedRow", "FilterSelectedRow", "filter", "")

        ' Raised only after all items exist, so handlers see the complete set.
        Dim Args As New ControlEventArg("MenuItemsRefreshed", Nothing)
        Container.RaiseControlEvent(Me, Args)
    End Sub
End Class

End Namespace
