' Applies each property change made in the grid's design-time editor to the grid's own state,
' keyed by the property name. Names starting with "TBShow" or "MenuShow" are handled first and
' update the lists of added toolbar and context-menu items. All other names go through one Select
' Case, grouped into general, data, layout, behaviour, OLAP, column format, filter control and
' format rule settings. Many cases compare the new value with the stored field and return early
' when nothing changed. Edits to SQL parts replace the table, validate the statement, then refresh
' the data and refill the editor, or show the error in a balloon and log it.
#Region " Imports "
Imports System.ComponentModel
Imports NCrontab
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Serialization
Imports OblaTec.BW2Browser.Alerting
Imports OblaTec.BW2Browser.Configuration
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Grid
#End Region ' Imports
Namespace Controls
	Partial Public Class TreeGrid
		Inherits OblaTec.BW2Browser.Forms.Control
		Implements OblaTec.BW2Browser.Forms.IScrollable
		Implements IFilterable
		Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo
#Region " Edit Properties "

		''' <summary>
		''' EditItem is the editor's item. Its properties and host controls are read and written
		''' back here, so the editor stays consistent with the grid (locked fields, enabled inputs,
		''' refreshed lists).
		''' </summary>
		Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
			' While m_IgnorePropertyChange is set, the whole handler does nothing, so values
			' written into the editor in that state are not applied to the grid.
			If Not m_IgnorePropertyChange Then
				' DirectCast requires EditItem to be a Design.EditGridItem and throws otherwise.
				' Open balloons are hidden on every change unless that item asks to keep them.
				If Not DirectCast(EditItem, Design.EditGridItem).m_IgnoreHideBalloons Then HideBalloons(Nothing)

				' "TBShow" has six characters, so a name such as "TBShowSave" yields the header
				' name "Save".
				If Name.StartsWith("TBShow") Then
					Dim HeaderName As String = Name.Substring(6)
					' The method returns only when the list really changed. A value that is
					' already in the requested state falls through to the Select Case, which has
					' no matching case for these names.
					If CBool(NewValue) Then
						If Not m_TB_AddedItems.Contains(HeaderName) Then
							m_TB_AddedItems.Add(HeaderName)
							ConfigureToolbars()
							Return
						End If
					ElseIf m_TB_AddedItems.Contains(HeaderName) Then
						m_TB_AddedItems.Remove(HeaderName)
						ConfigureToolbars()
						Return
					End If
				ElseIf Name.StartsWith("MenuShow") Then
					' "MenuShow" has eight characters, so "MenuShowDelete" yields "Delete".
					Dim HeaderName As String = Name.Substring(8)
					If CBool(NewValue) Then
						If Not m_ContextMenu_AddedItems.Contains(HeaderName) Then
							' Unlike the toolbar branch, only the list is updated here and no
							' configure call follows.
							m_ContextMenu_AddedItems.Add(HeaderName)
							Return
						End If
					ElseIf m_ContextMenu_AddedItems.Contains(HeaderName) Then
						m_ContextMenu_AddedItems.Remove(HeaderName)
						Return
					End If
				End If

				Select Case Name
					'General
					Case "Style"
						' Both sides are compared as integers, so re-selecting the current style
						' does nothing.
						If CType(Style, Integer) = CType(NewValue, Integer) Then Return
						SetStyle(CType(NewValue, StyleTypes))
						' GCVisible is unlocked so it can be re-read from RowGCVisible after
						' SetStyle, then locked again for the hierarchical style.
						EditItem.Properties("GCVisible").ReadOnly = False
						EditItem.Properties("GCVisible").Value = RowGCVisible
						If m_Style = StyleTypes.Hierarchical Then
							EditItem.Properties("GCVisible").ReadOnly = True
						End If
						' Each host control and property is touched only if the editor contains
						' it. The hierarchical inputs are shown only in hierarchical style.
						If EditItem.Host.ControlNames.ContainsKey("InputHierarchicalParentColumn") Then EditItem.Host("InputHierarchicalParentColumn").Visible = (m_Style = StyleTypes.Hierarchical)
						' The order column needs a parent column, and the parent path column needs
						' both a parent column and a local order column.
						If EditItem.Properties.Exists("HierarchicalOrderColumn") Then EditItem.Properties("HierarchicalOrderColumn").ReadOnly = (m_HierarchicalParentColumn = "")
						If EditItem.Host.ControlNames.ContainsKey("InputHierarchicalOrderColumn") Then EditItem.Host("InputHierarchicalOrderColumn").Visible = (m_Style = StyleTypes.Hierarchical)
						If EditItem.Properties.Exists("HierarchicalParentPathColumn") Then EditItem.Properties("HierarchicalParentPathColumn").ReadOnly = (m_HierarchicalParentColumn = "") OrElse (m_HierarchicalLocalOrderColumn = "")
						If EditItem.Host.ControlNames.ContainsKey("InputHierarchicalParentPathColumn") Then EditItem.Host("InputHierarchicalParentPathColumn").Visible = (m_Style = StyleTypes.Hierarchical)
						If EditItem.Host.ControlNames.ContainsKey("InputHierarchicalRowSelectableColumn") Then EditItem.Host("InputHierarchicalRowSelectableColumn").Visible = (m_Style = StyleTypes.Hierarchical)

						' In OLAP style the preferences container is shown and its colour and
						' ratio properties are seeded from the stored fields. Otherwise the
						' container is hidden.
						If m_Style = StyleTypes.OLAP Then
							If EditItem.Host.ControlNames.ContainsKey("ContainerOLAPPreferences") Then CType(EditItem.Host.ControlContainer("ContainerOLAPPreferences"), OblaTec.BW2Browser.Forms.Container).Visible = True
							If EditItem.Properties.Exists("OLAPColsColorOuter") Then EditItem.Properties("OLAPColsColorOuter").Value = m_OLAPColsColorOuter
							If EditItem.Properties.Exists("OLAPColsColorInner") Then EditItem.Properties("OLAPColsColorInner").Value = m_OLAPColsColorInner
							If EditItem.Properties.Exists("OLAPRowsColorOuter") Then EditItem.Properties("OLAPRowsColorOuter").Value = m_OLAPRowsColorOuter
							If EditItem.Properties.Exists("OLAPRowsColorInner") Then EditItem.Properties("OLAPRowsColorInner").Value = m_OLAPRowsColorInner
							If EditItem.Properties.Exists("OLAPMixingRatio") Then EditItem.Properties("OLAPMixingRatio").Value = m_OLAPMixingRatio
						Else
							If EditItem.Host.ControlNames.ContainsKey("ContainerOLAPPreferences") Then CType(EditItem.Host.ControlContainer("ContainerOLAPPreferences"), OblaTec.BW2Browser.Forms.Container).Visible = False
						End If
						' Properties, menus and toolbars that depend on the style are recomputed
						' after the style itself is set.
						UpdatePropertyHierarchicalAllowSave(EditItem)
						UpdatePropertyIndentOutdent(EditItem)
						ConfigureMenuItems()
						ConfigureToolbars()
					Case "WaitForFilter"
						WaitForFilter = CType(NewValue, Boolean)
					Case "SQLStatement"
						' An unchanged statement returns early to avoid a full rebuild and
						' requery.
						If m_SQL = CStr(NewValue) Then Return
						' Only tab characters are stripped; spaces and line breaks are kept.
						m_SQL = CStr(NewValue)
						'Remove whitespace
						m_SQL = Replace(m_SQL, vbTab, "", 1, -1, CompareMethod.Binary)
						'Cubes
						If m_IDColumn = "" Then m_IDColumn = GetAutoIDColumn()
						' A fresh empty table replaces the old one before validation, so no
						' columns or rows from the previous statement survive.
						m_Table = New Tools.Table
						' CheckStatement returns the validation error instead of throwing. Nothing
						' means the statement can be used.
						Dim ex As Exception = CheckStatement()
						If ex Is Nothing Then
							' Whether the statement targets a cube decides if a cube is opened or
							' closed before the data is loaded.
							If IsCubeStatement() Then
								OpenCube()
							Else
								CloseCube()
							End If
							RefreshData()
							' The editor is refilled because the column-dependent lists may differ
							' after the new statement.
							OnFillEditProperties(EditItem)
						Else
							' The error balloon is always anchored to the SQL statement input,
							' even for the WHERE, ORDER BY, GROUP BY and HAVING cases.
							EditItem.Host("InputSQLStatement").BalloonBox(ex.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
							m_Portal.Trace.Log(ex, Me)
						End If
					Case "SQLWhere"
						If m_SQLWhere = CStr(NewValue) Then Return
						m_SQLWhere = CStr(NewValue)
						m_Table = New Tools.Table
						Dim ex As Exception = CheckStatement()
						If ex Is Nothing Then
							RefreshData()
							OnFillEditProperties(EditItem)
						Else
							EditItem.Host("InputSQLStatement").BalloonBox(ex.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
							m_Portal.Trace.Log(ex, Me)
						End If
					Case "DefaultBusinessObjectID"
						' The GUID is read from the editor property, not from NewValue.
						DefaultBusinessObjectGUID = EditItem.Properties("DefaultBusinessObjectID").GetGUID
						RefreshData()
						' Automatic ID and business-object ID columns are chosen only when none is
						' set, after the data has been refreshed.
						If m_IDColumn = "" Then m_IDColumn = GetAutoIDColumn()
						If m_BOIDColumn = "" Then m_BOIDColumn = GetAutoBOIDColumn()
						OnFillEditProperties(EditItem)
					Case "OpenBusinessObjectColumn"
						If m_IDColumn = CStr(NewValue) Then Return
						m_IDColumn = CStr(NewValue)
						' The localized "(none)" list entry is stored as an empty column name.
						If m_IDColumn = "(" & GetCaptionByKey("none") & ")" Then m_IDColumn = ""
					Case "BOIDColumn"
						If m_BOIDColumn = CStr(NewValue) Then Return
						m_BOIDColumn = CStr(NewValue)
						If m_BOIDColumn = "(" & GetCaptionByKey("none") & ")" Then m_BOIDColumn = ""
						' Without a business-object ID column, editing is switched off. The
						' Editable property is written back in its own data type, boolean or
						' numeric.
						If m_BOIDColumn = "" Then
							m_EditStyle = EditStyleTypes.noEdit
							If EditItem.Properties("Editable").DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
								EditItem.Properties("Editable").Value = CBool(m_EditStyle)
							Else
								EditItem.Properties("Editable").Value = CLng(m_EditStyle)
							End If
						End If
						' The "all editable" input is usable only while a business-object ID
						' column is set.
						EditItem.Host("InputAllEditable").Enabled = (m_BOIDColumn <> "")
					Case "HierarchicalParentColumn"
						If m_HierarchicalParentColumn = CStr(NewValue) Then Return
						m_HierarchicalParentColumn = CStr(NewValue)
						' Clearing the parent column also clears the order and path properties
						' that depend on it, before their read-only states are recomputed.
						If m_HierarchicalParentColumn = "" Then
							EditItem.Properties("HierarchicalOrderColumn").Value = ""
							EditItem.Properties("HierarchicalParentPathColumn").Value = ""
						End If
						EditItem.Properties("HierarchicalOrderColumn").ReadOnly = (m_HierarchicalParentColumn = "")
						EditItem.Properties("HierarchicalParentPathColumn").ReadOnly = (m_HierarchicalParentColumn = "") OrElse (m_HierarchicalLocalOrderColumn = "")
						UpdatePropertyHierarchicalAllowSave(EditItem)
						ConfigureStandardToolbar()
					Case "HierarchicalOrderColumn"
						If m_HierarchicalLocalOrderColumn = CStr(NewValue) Then Return
						m_HierarchicalLocalOrderColumn = CStr(NewValue)
						EditItem.Properties("HierarchicalParentPathColumn").ReadOnly = (m_HierarchicalParentColumn = "") OrElse (m_HierarchicalLocalOrderColumn = "")
						UpdatePropertyHierarchicalAllowSave(EditItem)
					Case "HierarchicalParentPathColumn"
						If m_HierarchicalParentPathColumn = CStr(NewValue) Then Return
						m_HierarchicalParentPathColumn = CStr(NewValue)
						SetParentPath()
					Case "HierarchicalRowSelectableColumn"
						If m_HierarchicalRowSelectableColumn = CStr(NewValue) Then Return
						m_HierarchicalRowSelectableColumn = CStr(NewValue)
					Case "DefaultAsRestriction"
						DefaultAsRestriction = CBool(NewValue)
						RefreshData()
					Case "Editable"
						' With a boolean property, True means click-edit. With a numeric one, only
						' the value 2 means click-edit, so for example 1 gives noEdit. CByte
						' throws for values outside 0 to 255.
						Dim NewEditStyle = EditStyleTypes.noEdit
						If EditItem.Properties("Editable").DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
							If CBool(NewValue) Then NewEditStyle = EditStyleTypes.ClickEdit
						Else
							If CByte(NewValue) = 2 Then NewEditStyle = EditStyleTypes.ClickEdit
						End If
						If m_EditStyle = NewEditStyle Then Return
						m_EditStyle = NewEditStyle
						' The column read-only input exists only while a column is being
						' formatted. It is enabled when the edit style converts to True.
						If m_FormatHeader Is Nothing Then Return
						EditItem.Host("InputColumnReadOnly").Enabled = CBool(m_EditStyle)
					'Data
					Case "AllowSave"
						' Changing whether hierarchical saving is allowed affects the indent and
						' outdent property and the standard toolbar.
						If m_HierarchicalAllowSave = CBool(NewValue) Then Return
						m_HierarchicalAllowSave = CBool(NewValue)
						UpdatePropertyIndentOutdent(EditItem)
						ConfigureStandardToolbar()
					Case "SQLOrderBy"
						If m_SQLOrderBy = CStr(NewValue) Then Return
						m_SQLOrderBy = CStr(NewValue)
						' When sorting is not enabled, the sort markers are cleared on every
						' header group. OLAP style clears the column GC and measure headers, while
						' other styles clear the plain column headers.
						If Not SortEnabled Then
							ClearSortColumns(m_HiddenHeaders)
							ClearSortColumns(m_PoolHeaders)
							ClearSortColumns(m_RowGCHeaders)
							If m_Style = StyleTypes.OLAP Then
								ClearSortColumns(m_ColGCHeaders)
								ClearSortColumns(m_MeasuresHeaders)
							Else
								ClearSortColumns(m_ColumnHeaders)
							End If
						End If
						m_Table = New Tools.Table
						Dim ex As Exception = CheckStatement()
						If ex Is Nothing Then
							RefreshData()
							OnFillEditProperties(EditItem)
						Else
							EditItem.Host("InputSQLStatement").BalloonBox(ex.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
							m_Portal.Trace.Log(ex, Me)
						End If
					Case "SQLGroupBy"
						If m_SQLGroupBy = CStr(NewValue) Then Return
						m_SQLGroupBy = CStr(NewValue)
						m_Table = New Tools.Table
						Dim ex As Exception = CheckStatement()
						If ex Is Nothing Then
							RefreshData()
							OnFillEditProperties(EditItem)
						Else
							EditItem.Host("InputSQLStatement").BalloonBox(ex.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
							m_Portal.Trace.Log(ex, Me)
						End If
					Case "SQLHaving"
						If m_SQLHaving = CStr(NewValue) Then Return
						m_SQLHaving = CStr(NewValue)
						m_Table = New Tools.Table
						Dim ex As Exception = CheckStatement()
						If ex Is Nothing Then
							RefreshData()
							OnFillEditProperties(EditItem)
						Else
							EditItem.Host("InputSQLStatement").BalloonBox(ex.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
							m_Portal.Trace.Log(ex, Me)
						End If
					Case "TableFilter"
						' m_SettingTableFilters is set around the write-back below, so the
						' resulting change event for TableFilter is ignored.
						If m_SettingTableFilters Then Return
						' The text is trimmed first, so input made only of whitespace clears the
						' filter layout instead of being parsed.
						Dim NewFilter As String = CStr(NewValue).Trim
						If NewFilter <> "" Then
							' The filter is parsed against the current table, so it refers to that
							' table's columns.
							m_FilterLayout.Parse(NewFilter, m_Table)
						Else
							m_FilterLayout.Clear()
						End If
						m_SettingTableFilters = True
						' The property is overwritten with the layout's own string form, so the
						' editor shows the filter as parsed.
						EditItem.Properties("TableFilter").Value = m_FilterLayout.GetString()
						m_SettingTableFilters = False
						RefreshDataInner(True, True)
					Case "SelectedItemColumn"
						SelectedItemIDColumn = CStr(NewValue)
					Case "InheritReadOnlyState"
						If m_UseParentReadOnlyStateByLayout = CBool(NewValue) Then Return
						m_UseParentReadOnlyStateByLayout = CBool(NewValue)
						' The code-level flag is reset to match the layout setting, and the
						' toolbar is refreshed to reflect it.
						m_UseParentReadOnlyStateByCode = m_UseParentReadOnlyStateByLayout
						RefreshToolbar()
					Case "EventControl"
						' Without list items, the GUID array becomes empty.
						Dim ListItems = EditItem.Properties("EventControl").ListItems
						If ListItems Is Nothing Then
							m_EventControlGUIDs = New String() {}
						Else
							' The array is first sized to the full list, filled with the keys of
							' the selected items, then shrunk to the number found. For example,
							' with three items where the first and third are selected, it ends
							' with two keys. With none selected, ReDim Preserve to -1 leaves an
							' empty array.
							ReDim m_EventControlGUIDs(ListItems.Count - 1)
							Dim counter As Integer = 0
							For i As Integer = 0 To ListItems.Count - 1
								If ListItems(i).Selected Then
									m_EventControlGUIDs(counter) = CStr(ListItems(i).Key)
									counter += 1
								End If
							Next
							ReDim Preserve m_EventControlGUIDs(counter - 1)
						End If
						SetEventControls()
					Case "StreamPropertyDefinitionSource"
						StreamPropertyDefinitionSource = CStr(NewValue)
					Case "ShowNotUsedAvailableFields"
						m_ShowNotUsedAvailableFields = CBool(NewValue)
						If m_ShowNotUsedAvailableFields Then
							' The field list is rebuilt with or without unused available fields,
							' then the selection button state is refreshed.
							CType(EditItem.Host("ListFields"), OblaTec.BW2Browser.Tools.List).Value = GetFieldsListItems(True)
						Else
							CType(EditItem.Host("ListFields"), OblaTec.BW2Browser.Tools.List).Value = GetFieldsListItems(False)
						End If
						RefreshSelectionButton(EditItem, True)
					'Layout
					Case "DrawingStyle"
						DrawingStyle = CType(CInt(NewValue), DrawingStyleTypes)
					Case "BehaviourStyle"
						BehaviourStyle = CType(CInt(NewValue), BehaviourStyleTypes)
					Case "CollapseStyle"
						CollapseStyle = CType(CInt(NewValue), CollapseStyleTypes)
						' AllCollapsed sets the rows count, and in OLAP the columns count, to
						' m_MaxColsCollapsedCount - 1; a maximum of 4 gives 3. AllExpanded sets
						' them to 0. Other styles leave both counts untouched.
						Select Case m_CollapseStyle
							Case CollapseStyleTypes.AllCollapsed
								m_RowsCollapsedCount = m_MaxColsCollapsedCount - 1
								If m_Style = StyleTypes.OLAP Then m_ColsCollapsedCount = m_MaxColsCollapsedCount - 1
							Case CollapseStyleTypes.AllExpanded
								m_RowsCollapsedCount = 0
								If m_Style = StyleTypes.OLAP Then m_ColsCollapsedCount = 0
						End Select
					Case "ToolbarVisible"
						ToolbarVisible = CBool(NewValue)
					Case "GCVisible"
						RowGCVisible = CBool(NewValue)
					Case "HeadersVisible"
						HeadersVisible = CBool(NewValue)
					Case "IndentRows"
						IndentRows = CBool(NewValue)
					Case "RelativeColumnWidth"
						AutosizeColumns = CBool(NewValue)
					Case "FixColumns"
						FixColumns = CInt(NewValue)
					Case "SaveUserFilters"
						IsSaveUserFilters = CBool(NewValue)
					Case "SaveUserSelected"
						IsSaveUserSelection = CBool(NewValue)
					Case "MarkItemAsRead"
						' The previous value is kept so the editor property can be set back if
						' removing the read marking reports failure.
						Dim OldValue As Boolean = m_MarkItemAsRead
						m_MarkItemAsRead = CBool(NewValue)

						If m_MarkItemAsRead Then
							AddItemRead(EditItem)
						Else
							If RemoveItemRead(EditItem) = False Then EditItem.Properties("MarkItemAsRead").Value = OldValue
						End If

					Case "ShowItemLocked"
						' Works the same way as the read marking: if RemoveItemLocked returns
						' False, the editor property is restored to the previous value.
						Dim OldValue As Boolean = m_ShowItemLocked
						m_ShowItemLocked = CBool(NewValue)

						If m_ShowItemLocked Then
							AddItemLocked(EditItem)
						Else
							If RemoveItemLocked(EditItem) = False Then EditItem.Properties("ShowItemLocked").Value = OldValue
						End If

					Case "SaveUserSettings"
						m_SaveUserSettings = CBool(NewValue)
					'Behaviour
					Case "ShowLines"
						ShowLines = CInt(NewValue)
					Case "MultiSelect"
						MultiSelect = CBool(NewValue)
					Case "DblClickEnabled"
						m_DblClickEnabled = CBool(NewValue)
					Case "AskForDeletion"
						m_AskForDeletion = CBool(NewValue)
					'Measures Pool
					Case "ClipMeasureToColumn"
						m_ClipMeasureToColumn = CBool(NewValue)
					'OLAP
					Case "OLAPColsColorOuter"
						' OLAP colours are ignored outside OLAP style. After a change, the data
						' row formats are rebuilt and the grid is repainted.
						If m_Style <> StyleTypes.OLAP Then Return
						m_OLAPColsColorOuter = CType(NewValue, Color)
						InitOlapDatarowFormats()
						Refresh()
					Case "OLAPColsColorInner"
						If m_Style <> StyleTypes.OLAP Then Return
						m_OLAPColsColorInner = CType(NewValue, Color)
						InitOlapDatarowFormats()
						Refresh()
					Case "OLAPRowsColorOuter"
						If m_Style <> StyleTypes.OLAP Then Return
						m_OLAPRowsColorOuter = CType(NewValue, Color)
						InitOlapDatarowFormats()
						Refresh()
					Case "OLAPRowsColorInner"
						If m_Style <> StyleTypes.OLAP Then Return
						m_OLAPRowsColorInner = CType(NewValue, Color)
						InitOlapDatarowFormats()
						Refresh()
					Case "OLAPMixingRatio"
						' The ratio is clamped to 0 to 255, so -5 becomes 0 and 300 becomes 255.
						' In those two cases the editor's OLAPRowsAlpha property is also set to
						' the clamped value. In-range values are stored as a byte.
						If m_Style <> StyleTypes.OLAP OrElse m_OLAPMixingRatio = CInt(NewValue) Then Return
						Dim NewRatio As Integer = CInt(NewValue)
						If NewRatio < 0 Then
							EditItem.Properties("OLAPRowsAlpha").Value = 0
							m_OLAPMixingRatio = 0
						ElseIf NewRatio > 255 Then
							EditItem.Properties("OLAPRowsAlpha").Value = 255
							m_OLAPMixingRatio = 255
						Else
							m_OLAPMixingRatio = CByte(NewRatio)
						End If
						InitOlapDatarowFormats()
						Refresh()
					'Format Column
					Case "Alignment"
						' Column format cases act only on the selected header, and are skipped
						' while that header is being loaded into the editor, so loading does not
						' write values back.
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_Alignment = CType(NewValue, TextAlignment)
						EditColumnRefreshLayout()
					Case "PictureBehaviour"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_PictureBehaviour = CType(NewValue, PictureBehaviour)
						EditColumnRefreshData()
					Case "TranslationPrefix"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_TranslationPrefix = CStr(NewValue)
						RefreshDataInner(True, True)
					Case "Format"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.ValueFormat(True) = CStr(NewValue)
						EditColumnRefreshLayout()
					Case "ColumnCaptionKey"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						' The caption is resolved before and after the key changes. The layout is
						' redone only if the displayed caption actually differs.
						Dim OldCaption As String = m_FormatHeader.Caption
						m_FormatHeader.CaptionKey = CStr(NewValue)
						If OldCaption = m_FormatHeader.Caption Then Return
						EditColumnRefreshLayout()
					Case "TranslateFormat"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						If m_FormatHeader.m_TranslateFormat = CStr(NewValue) Then Return
						' ExText records, before the overwrite, whether the old format was
						' "PictureName" (compared case-insensitively), so leaving that format can
						' restore the default width.
						Dim ExText As Boolean = (String.Compare(m_FormatHeader.m_TranslateFormat, "PictureName", True) = 0)
						m_FormatHeader.m_TranslateFormat = CStr(NewValue)
						' Filter controls bound to this header take the new format.
						For Each FilterControl As Grid.Filters.FilterControl In m_FilterControls
							If FilterControl.Header Is m_FormatHeader Then FilterControl.Format = m_FormatHeader.m_TranslateFormat
						Next
						' Only columns that are shown or fetched are reprocessed; others just keep
						' the new format string.
						If m_FormatHeader.IsVisible OrElse m_FormatHeader.IsGetData Then
							' Switching to PictureName centres the column, translates values into
							' pictures and sets the minimum width. Switching away from it restores
							' the default width.
							If String.Compare(m_FormatHeader.m_TranslateFormat, "PictureName", True) = 0 Then
								m_FormatHeader.m_Alignment = TextAlignment.Center
								m_FormatHeader.m_PictureBehaviour = PictureBehaviour.Translate
								m_FormatHeader.SetWidth(Grid.TGHeaders.TGHeader.m_DefaultMinimumWidth)
								SetFormatHeader(m_FormatHeader, EditItem)
							ElseIf ExText Then
								m_FormatHeader.SetWidth(Grid.TGHeaders.TGHeader.m_DefaultWidth)
								SetFormatHeader(m_FormatHeader, EditItem)
							End If
							' With a translation set, an unrelated column gets its related column
							' refreshed, with errors traced rather than raised. A related column
							' is translated in place.
							If m_FormatHeader.Translation <> "" Then
								If Not m_Table.Columns.Column(m_FormatHeader.m_FieldIndex).IsRelated Then
									Try
										m_Table.Columns.RefreshRelated(m_FormatHeader.m_TranslatedName, m_FormatHeader.FieldName, m_FormatHeader.m_FieldIndex, m_FormatHeader.m_TranslateFormat, m_FormatHeader.Translation, m_Portal, "", GetCachePropertyDatatype(m_FormatHeader.m_TranslateFormat))
									Catch ex As Exception
										TraceError(ex)
									End Try
								Else
									m_Table.Columns.Column(m_FormatHeader.m_FieldIndex).Translate(m_FormatHeader.m_TranslateFormat, m_FormatHeader.Translation, "")
								End If
							End If
							' The nodes are rebuilt and the layout is recalculated before the
							' caption is reset and the grid is repainted.
							SetNodes(True)
							OnResize(Position, Size)
							m_FormatHeader.SetCaption()
							Refresh()
						End If
					Case "Translation"
						' An unchanged translation returns early, before the hourglass is shown.
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader OrElse m_FormatHeader.Translation = CStr(NewValue) Then Return
						Dim NewTranslation As String
						Try
							' The hourglass is ended in the Finally block, so it is cleared even
							' if translating throws.
							m_App.Hourglass()
							NewTranslation = CType(NewValue, String)
							If m_FormatHeader.IsVisible OrElse m_FormatHeader.IsGetData Then
								' Adding a first translation creates a related column under a new
								' name and points the header at its index. Removing the
								' translation points the header back at the raw field. Any other
								' change retranslates the existing column.
								If m_FormatHeader.Translation = "" AndAlso NewTranslation <> "" Then
									'create new field and translate
									Dim NewTranslatedName As String = GetNewTranslatedName(m_FormatHeader.FieldName)
									m_Table.Columns.AddRelated(NewTranslatedName, m_FormatHeader.FieldName, m_FormatHeader.m_TranslateFormat, NewTranslation, m_Portal, "", GetCachePropertyDatatype(m_FormatHeader.m_TranslateFormat))
									m_FormatHeader.m_FieldIndex = m_Table.Columns.Column(NewTranslatedName).Index
								ElseIf m_FormatHeader.Translation <> "" AndAlso NewTranslation = "" Then
									'remove translation
									m_FormatHeader.m_FieldIndex = m_Table.Columns.Column(m_FormatHeader.FieldName).Index
								Else
									'retranslate
									If Not m_Table.Columns.Column(m_FormatHeader.m_FieldIndex).IsRelated Then
										Try
											m_Table.Columns.RefreshRelated(m_FormatHeader.m_TranslatedName, m_FormatHeader.FieldName, m_FormatHeader.m_FieldIndex, m_FormatHeader.m_TranslateFormat, NewTranslation, m_Portal, "", GetCachePropertyDatatype(m_FormatHeader.m_TranslateFormat))
										Catch ex As Exception
											TraceError(ex)
										End Try
									Else
										m_Table.Columns.Column(m_FormatHeader.m_FieldIndex).Translate(m_FormatHeader.m_TranslateFormat, NewTranslation, "")
									End If
								End If
							End If
							' The header's translation is updated only after the table columns,
							' because the branches above compare against its old value.
							m_FormatHeader.Translation = NewTranslation
							SetFormatHeader(m_FormatHeader, EditItem)
							' Filter controls bound to this header take the new translation.
							For Each FilterControl As Grid.Filters.FilterControl In m_FilterControls
								If FilterControl.Header Is m_FormatHeader Then FilterControl.Translation = m_FormatHeader.Translation
							Next
							If m_FormatHeader.IsVisible OrElse m_FormatHeader.IsGetData Then
								SetNodes(True)
								OnResize(Position, Size)
								m_FormatHeader.SetCaption()
								' The Format choices are rebuilt from the header after the
								' translation change.
								EditItem.Properties("Format").ListItems = GetDataTypeFormatListItems(m_FormatHeader)
								Refresh()
							End If
						Finally
							m_App.EndHourglass()
						End Try
					Case "FullTranslateStatement"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_FullTranslateStatement = CStr(NewValue)
						EditColumnRefreshData()
					Case "GroupCalculateSum"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_CalculateSum = CBool(NewValue)
						' Each group calculation flag changes the cell types, so
						' SetColumnsCellType runs before the nodes are refreshed.
						SetColumnsCellType()
						EditColumnRefreshNodes()
					Case "GroupCalculateCount"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_CalculateCount = CBool(NewValue)
						SetColumnsCellType()
						EditColumnRefreshNodes()
					Case "GroupCalculateAverage"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_CalculateAverage = CBool(NewValue)
						SetColumnsCellType()
						EditColumnRefreshNodes()
					Case "GroupCalculateMax"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_CalculateMax = CBool(NewValue)
						SetColumnsCellType()
						EditColumnRefreshNodes()
					Case "GroupCalculateMin"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_CalculateMin = CBool(NewValue)
						SetColumnsCellType()
						EditColumnRefreshNodes()
					Case "GroupCalculateEmpty"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_CalculateEmpty = CBool(NewValue)
						SetColumnsCellType()
						EditColumnRefreshNodes()
					Case "Link"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_Link = CBool(NewValue)
						EditColumnRefreshLayout()
					Case "ColumnReadOnly"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.ReadOnly = CBool(NewValue)
						EditColumnRefreshLayout()
					Case "SortAsDatatype"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_SortAsDatatype = CType(NewValue, Tools.SortAsDatatypes)
						' When CheckSortAs returns True, the corrected sort type is written back
						' to the editor as a Long.
						If CheckSortAs(m_FormatHeader) Then EditItem.Properties("SortAsDatatype").Value = CLng(CInt(m_FormatHeader.m_SortAsDatatype))
						' The sort columns are reapplied and the data reloaded so the new sort
						' type takes effect.
						SetSortColumns(True)
						RefreshDataInner(True, True)
					Case "ConvertRTF"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.m_ConvertRTF = CBool(NewValue)
						RefreshDataInner(True, True)
					Case "ColumnHidden"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						' Hiding a column forces ColumnVisible to False and ColumnGetData to True,
						' and disables both inputs. Unhiding re-enables the inputs but keeps their
						' values.
						SetColumnVisibilityForLayout(m_FormatHeader, CBool(NewValue))
						If CBool(NewValue) = True Then
							EditItem.Properties("ColumnVisible").Value = False
							EditItem.Properties("ColumnGetData").Value = True
						End If
						EditItem.Host("InputColumnVisible").Enabled = Not CBool(NewValue)
						EditItem.Host("InputColumnGetData").Enabled = Not CBool(NewValue)
					Case "ColumnVisible"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						SetColumnVisibilityForUser(m_FormatHeader, CBool(NewValue))
						' A column made visible is also brought into view.
						If CBool(NewValue) Then MakeColumnVisible(m_FormatHeader)
					Case "ColumnGetData"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						m_FormatHeader.IsGetData = CBool(NewValue)
						RefreshColumnChange(m_FormatHeader.FieldName)
					Case "ColumnIndent"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						' Only 0 and 1 change the indent; any other value leaves it as it was.
						Select Case CLng(NewValue)
							Case 0
								m_FormatHeader.m_Indent = False
							Case 1
								m_FormatHeader.m_Indent = True
						End Select
						Refresh()
					Case "PictureKey"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						' Appending "" turns Nothing into an empty string.
						m_FormatHeader.m_PictureKey = CStr(NewValue) & ""
						EditColumnRefreshLayout()
					Case "PrefixIconColumn"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						' A header value sets the prefix column. If its field is already in the
						' table, only the column data is refreshed. Otherwise the data is reloaded
						' in full, but only when the formatted column is shown or fetched. Any
						' other value clears the prefix column.
						If TypeOf NewValue Is Grid.TGHeaders.TGHeader Then
							m_FormatHeader.PrefixIconColumn = CType(NewValue, Grid.TGHeaders.TGHeader)
							If m_Table.Columns.Exists(m_FormatHeader.PrefixIconColumn.FieldName) Then
								EditColumnRefreshData()
							Else
								If m_FormatHeader.IsVisible OrElse m_FormatHeader.GetData Then RefreshData()
							End If
						Else
							m_FormatHeader.PrefixIconColumn = Nothing
							EditColumnRefreshLayout()
						End If
					Case "PostfixColumn"
						If m_FormatHeader Is Nothing OrElse m_FillFormatHeader Then Return
						' The postfix column follows the same rules as the prefix icon column
						' above.
						If TypeOf NewValue Is Grid.TGHeaders.TGHeader Then
							m_FormatHeader.PostfixColumn = CType(NewValue, Grid.TGHeaders.TGHeader)
							If m_Table.Columns.Exists(m_FormatHeader.PostfixColumn.FieldName) Then
								EditColumnRefreshData()
							Else
								If m_FormatHeader.IsVisible OrElse m_FormatHeader.GetData Then RefreshData()
							End If
						Else
							m_FormatHeader.PostfixColumn = Nothing
							EditColumnRefreshLayout()
						End If
					'Filters Controls
					Case "FilterPosition.X"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						' X is stored through the filter's indexer, keyed by the current control
						' width. The control is placed at that X plus m_FiltersLeftBorder, so X 10
						' with a border of 4 gives 14.
						m_FormatFilter(Size.Width) = CInt(NewValue)
						m_FormatFilter.Control.Position = New Point(m_FormatFilter(Size.Width) + m_FiltersLeftBorder, m_FormatFilter.Control.Position.Y)
					Case "FilterPosition.Y"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						' The control's Y is the stored top plus m_FiltersUpperBorder. The filter
						' area height is recomputed and the layout redone, because a moved filter
						' can change that height.
						m_FormatFilter.m_Top = CInt(NewValue)
						m_FormatFilter.Control.Position = New Point(m_FormatFilter.Control.Position.X, m_FormatFilter.m_Top + m_FiltersUpperBorder)
						SetFilterControlsHeight()
						OnResize(Position, Size)
						Refresh()
					Case "FilterWidth"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						m_FormatFilter.Width(Size.Width) = CInt(NewValue)
					Case "FilterCaptionKey"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						Dim NewCaptionKey As String = CStr(NewValue)
						m_FormatFilter.CaptionKey = NewCaptionKey
						' The selected entry in the controls list shows the new caption key and
						' the list is repainted.
						CType(EditItem.Host("ListControls"), Tools.List).abf.SelectedItem.m_CurrentCaption = NewCaptionKey
						CType(EditItem.Host("ListControls"), Tools.List).Refresh()
					Case "FilterCaptionWidth"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						m_FormatFilter.Control.CaptionWidth = CInt(NewValue)
						m_FormatFilter.Control.Refresh()
					Case "FilterType"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						' String values are matched in lower case with the invariant culture.
						' Unknown strings and non-string values fall back to SQLStatement. The
						' field is cleared in every branch, while translation and format are
						' cleared only for string values.
						If TypeOf NewValue Is String Then
							Select Case CType(NewValue, String).ToLower(Globalization.CultureInfo.InvariantCulture)
								Case "sqlstatement"
									m_FormatFilter.Type = Controls.Grid.Filters.FilterControl.FilterType.SQLStatement
									m_FormatFilter.Field = ""
								Case "switch true"
									m_FormatFilter.Type = Controls.Grid.Filters.FilterControl.FilterType.SwitchTrue
									m_FormatFilter.Field = ""
								Case "switch false"
									m_FormatFilter.Type = Controls.Grid.Filters.FilterControl.FilterType.SwitchFalse
									m_FormatFilter.Field = ""
								Case Else
									m_FormatFilter.Type = Grid.Filters.FilterControl.FilterType.SQLStatement
									m_FormatFilter.Field = ""
							End Select
							m_FormatFilter.Translation = ""
							m_FormatFilter.Format = ""
						Else
							m_FormatFilter.Type = Grid.Filters.FilterControl.FilterType.SQLStatement
							m_FormatFilter.Field = ""
						End If
						' The filter control is rebuilt from the changed settings.
						SetFormatFilterControl(m_FormatFilter, EditItem, False)
					Case "FilterDatatype"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						m_FormatFilter.Datatype = CType(CType(NewValue, Integer), Grid.Filters.FilterControl.FilterDatatypes)
					Case "FilterBrowseID"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						m_FormatFilter.BrowseGUID = EditItem.Properties("FilterBrowseID").GetGUID
						SetFormatFilterControl(m_FormatFilter, EditItem, False)
					Case "FilterStatement"
						If m_FormatFilter Is Nothing OrElse m_FillFormatFilter Then Return
						m_FormatFilter.Statement = CStr(NewValue)
						SetFormatFilterControl(m_FormatFilter, EditItem, False)
					'Format Rule
					Case "RuleColumn"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						' After the rule column changes, the rules list is redrawn.
						m_FormatRule.Header(True) = CType(NewValue, Grid.TGHeaders.TGHeader)
						CType(EditItem.Host("ListRules"), Tools.List).Value = GetRulesListItems(m_FormatRule)
						Try
							' Browsing for a value is offered only for Equal and NotEqual, and
							' only if the column's property can be browsed. Any exception is
							' swallowed and leaves the button unchanged.
							If m_FormatRule.Operator = Grid.TGRules.RuleOperator.Equal OrElse m_FormatRule.Operator = Grid.TGRules.RuleOperator.NotEqual Then
								EditItem.Host("ButtonRuleBrowseValue1").Enabled = Design.EditControlMethods.IsPropertyAbleToBrowse(Me.DefaultBusinessObjectInfo, m_Portal.ConfigurationInfo.BusinessObjectInfos, m_FormatRule.Header(True).FieldName)
							Else
								EditItem.Host("ButtonRuleBrowseValue1").Enabled = False
							End If
						Catch
						End Try
						' The rules list is redrawn again, then the column change is applied with
						' an empty field name when the rule has no header.
						CType(EditItem.Host("ListRules"), Tools.List).Value = GetRulesListItems(m_FormatRule)
						If m_FormatRule.Header(True) Is Nothing Then
							RefreshColumnChange("")
						Else
							RefreshColumnChange(m_FormatRule.Header(True).FieldName)
						End If
					Case "RuleOperator"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						' Equal is the default. A numeric value is converted to an operator, and a
						' failed conversion returns without changing the rule. Non-numeric values
						' become Equal.
						Dim newop = Grid.TGRules.RuleOperator.Equal
						If IsNumeric(NewValue) Then
							Try
								newop = CType(CType(NewValue, Integer), Grid.TGRules.RuleOperator)
							Catch ex As Exception
								Return
							End Try
						End If
						m_FormatRule.Operator = newop
						CType(EditItem.Host("ListRules"), Tools.List).Value = GetRulesListItems(m_FormatRule)
						Refresh()
						SetFormatRule(m_FormatRule, EditItem, True)
					Case "RuleValue1"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						m_FormatRule.Value1 = CStr(NewValue)
						' A value containing "getitemidbyguid", in any case, is resolved through
						' ReplaceSQL to an item ID, and that item's text is written to RuleValue2
						' for display. CLng throws if the result is not numeric.
						If m_FormatRule.Value1.IndexOf("getitemidbyguid", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
							Dim ID As Long = CLng(ReplaceSQL(m_FormatRule.Value1, True, Nothing))
							EditItem.Properties("RuleValue2").Value = m_Portal.Cache.GetItemText(ID, m_FormatRule.Header(True).m_TranslateFormat)
						ElseIf m_FormatRule.Operator = Grid.TGRules.RuleOperator.Equal OrElse m_FormatRule.Operator = Grid.TGRules.RuleOperator.NotEqual Then
							If CStr(EditItem.Properties("RuleValue2").Value) <> "" Then EditItem.Properties("RuleValue2").Value = ""
						End If
						CType(EditItem.Host("ListRules"), Tools.List).Value = GetRulesListItems(m_FormatRule)
						' ReplaceValue runs after the list is redrawn, then the grid is repainted
						' with the new rule.
						m_FormatRule.ReplaceValue()
						Refresh()
					Case "RuleValue2"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						m_FormatRule.Value2 = CStr(NewValue)
						CType(EditItem.Host("ListRules"), Tools.List).Value = GetRulesListItems(m_FormatRule)
						m_FormatRule.ReplaceValue()
						Refresh()
					Case "RuleColor"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						m_FormatRule.TextColor = CType(NewValue, System.Drawing.Color)
						Refresh()
					Case "RuleBGColor"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						m_FormatRule.BackGroundColor = CType(NewValue, System.Drawing.Color)
						Refresh()
					Case "RuleFrameColor"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						m_FormatRule.FrameColor = CType(NewValue, System.Drawing.Color)
						Refresh()
					Case "RuleBold"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						' Nothing marks the font style as undefined and resets the flag to False.
						' Any other value defines the style with that boolean.
						If NewValue Is Nothing Then
							m_FormatRule.IsBoldDefined = False
							m_FormatRule.FontBold = False
						Else
							m_FormatRule.IsBoldDefined = True
							m_FormatRule.FontBold = CBool(NewValue)
						End If
						Refresh()
					Case "RuleItalic"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						If NewValue Is Nothing Then
							m_FormatRule.IsItalicDefined = False
							m_FormatRule.FontItalic = False
						Else
							m_FormatRule.IsItalicDefined = True
							m_FormatRule.FontItalic = CBool(NewValue)
						End If
						Refresh()
					Case "RuleUnderline"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						If NewValue Is Nothing Then
							m_FormatRule.IsUnderlineDefined = False
							m_FormatRule.FontUnderline = False
						Else
							m_FormatRule.IsUnderlineDefined = True
							m_FormatRule.FontUnderline = CBool(NewValue)
						End If
						Refresh()
					Case "RuleStrikethru"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						If NewValue Is Nothing Then
							m_FormatRule.IsStrikeoutDefined = False
							m_FormatRule.FontStrikeout = False
						Else
							m_FormatRule.IsStrikeoutDefined = True
							m_FormatRule.FontStrikeout = CBool(NewValue)
						End If
						Refresh()
					Case "RuleApplyColumn"
						If m_FormatRule Is Nothing OrElse m_FillFormatRule Then Return
						' Only a header object sets the apply column; any other value clears it.
						If TypeOf NewValue Is Grid.TGHeaders.TGHeader Then
							m_FormatRule.ApplyColumn = CType(NewValue, Grid.TGHeaders.TGHeader)
						Else
							m_FormatRule.ApplyColumn = Nothing
						End If
						Refresh()
					Case "FilterKey"
						' The filter and ribbon keys are stored as given, with no refresh.
						m_FilterKey = CStr(NewValue)
					Case "AdvancedFilterKey"
						m_AdvancedFilterKey = CStr(NewValue)
					Case "RibbonMenuKeys"
						m_RibbonMenuKeys = CStr(NewValue)
				End Select

			End If

		End Sub


#End Region ' Edit Properties
	End Class
End Namespace
