' Bridges drag-and-drop between Windows Forms and the container's control events, and lets callers
' tell whether the grid lists documents or document links. It also declares the grid's state
' fields. QueryDragOver and DragDrop each create their own event object and pass it to
' FillAndRaiseDragEvent. That method records which recognised data formats the drag carries and
' which row lies under the pointer, then raises the event through the container.
' IsGridShowingDocuments reads the portal configuration for the grid's business object, and
' IsGridShowingDocumentsLinks adds a column check on InnerTable.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Commands
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid

Namespace Controls
<System.ComponentModel.DesignerCategory("DataControls")> Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements IScrollable
    Implements IFilterable
    Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo

    ''' <summary>
    ''' Width reserved for the search text menu item.
    ''' </summary>
    Private m_SearchTextMenuItemWidth As Integer
    Private m_IgnoreSetLocalSearchFocus As Boolean
    Private m_DropIntention As Tools.DropIntention
    Private m_RequiredFieldNames As New ArrayList
    Public DeletionPromptKey As String
    ''' <summary>
    ''' Property values kept in a SortedList, so its keys stay in sorted order.
    ''' </summary>
    Private m_CachedProperties As SortedList
    ''' <summary>
    ''' Three-state lock behaviour, which leaves room for a "not set" value besides on and off.
    ''' </summary>
    Private m_LockBehaviour As TriState
    Private m_EnableActions As Boolean
    Private m_RememberCollapsed As Hashtable
    Private m_IgnoreRefreshData As Boolean
    ''' <summary>
    ''' Holds the name of a time format, set by default to the literal "Optional Time".
    ''' </summary>
    Private m_OptionalTime As String = "Optional Time"
    ''' <summary>
    ''' Holds the name of a time format, set by default to the literal "Short Time".
    ''' </summary>
    Private m_ShortTimeFormat As String = "Short Time"
    Private m_AutosizeToDefault As Boolean
    Private m_SelectedOLAPColumnWidth As AutosizeOLAPColumns
    Private m_IsLayoutSet As Boolean
    Private m_LayoutInitialised As Boolean
    Private m_LayoutSelectedNewButton As String
    ''' <summary>
    ''' Created empty with the grid, so consumers can be added without a null check.
    ''' </summary>
    Private m_AsyncTableConsumers As New ArrayList
    Private m_IsAbleToReceiveMoreData As Boolean
    Private m_RememberedCurrentRow As Integer
    Private m_SelectLastRow As Boolean
    Private m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged As Boolean
    ''' <summary>
    ''' Item IDs for a pending new selection.
    ''' </summary>
    Private m_NewSelectionIDs() As Long
    Private m_UseParentReadOnlyStateByLayout As Boolean
    Private m_UseParentReadOnlyStateByCode As Boolean
    ''' <summary>
    ''' Row header, node index and key state captured when a key is pressed, kept across the key
    ''' events that follow.
    ''' </summary>
    Private m_KeyPressedRowHeader As TGHeaders.TGHeader
    Private m_KeyPressedNodeIndex As Integer
    Private m_KeyPressed As KeyPressed
    Private m_HandledKeyDown As Boolean
    Private m_AddingColumns As Boolean
    Private m_TooltipOLAPColUpperPart As Boolean
    Private m_TooltipColumn As TGHeaders.TGHeader
    Private m_TooltipRow As TGHeaders.TGHeader
    Private m_TooltipPart As TGHeaders.TGHeader.Part
    Private m_AddedColumns As ArrayList
    ''' <summary>
    ''' A HashSet, so each computed column name is held at most once and membership checks stay
    ''' cheap.
    ''' </summary>
    Private m_ComputedColumns As New HashSet(Of String)
    Private m_IgnoreSaveUsersettings As Boolean
    ''' <summary>
    ''' Public flag that callers can set directly. It is a separate field from the private
    ''' m_IgnoreEvents below, and setting one does not change the other.
    ''' </summary>
    Public IgnoreEvents As Boolean
    Private m_IgnoreEvents As Boolean
    Private m_IgnoreGetDataFromCache As Boolean
    Private m_IgnoreErrorMessage As Boolean
    ''' <summary>
    ''' Holds the exceptions collected while several items are deleted in one operation.
    ''' </summary>
    Private m_MultipleDeletionExceptions As Hashtable
    Private m_NextID As Long
    ''' <summary>
    ''' Created with the grid so remembered selections can be stored before any data is loaded.
    ''' </summary>
    Private m_RememberedSelectedIDs As New Hashtable
    ''' <summary>
    ''' The m_Collect*IDs lists gather item IDs by outcome (saved, deleted, created, updated,
    ''' locked). They have no initialiser and stay Nothing until assigned.
    ''' </summary>
    Private m_CollectSavedIDs As ArrayList
    Private m_CollectDeletedIDs As ArrayList
    Private m_CollectCreatedIDs As ArrayList
    Private m_CollectUpdatedIDs As ArrayList
    Private m_CollectLockedIDs As ArrayList
    Private m_ItemReadRegroup As Boolean
    Private m_ItemReadHandled As Boolean
    ''' <summary>
    ''' Default name of the column used to mark an item as read. It is kept in a field so the
    ''' default can be replaced.
    ''' </summary>
    Private m_MarkItemAsReadColumnName As String = "BW2ItemRead"
    Private m_MarkItemAsRead As Boolean
    ''' <summary>
    ''' Default name of the column used to show that an item is locked.
    ''' </summary>
    Private m_ItemLockedColumnName As String = "BW2ItemLocked"
    Private m_ShowItemLocked As Boolean
    Friend m_SelectedNewItemGUID As String
    Friend m_SaveUserSettings As Boolean
    Private m_SaveUserSelected As Boolean
    Private m_SaveUserFilters As Boolean
    Private m_EditItem As Design.EditGridItem
    Private m_AskForDeletion As Boolean
    Private m_IgnorePropertyChange As Boolean
    Private m_NeedsRetranslate As Boolean
    Private m_NewItemID As Long
    Friend m_HeaderGUIDs As Hashtable
    ''' <summary>
    ''' These header collections are all built with the (Me, False) overload. m_ColumnHeaders below
    ''' passes True instead.
    ''' </summary>
    Friend m_HiddenHeaders As New TGHeaders(Me, False)
    Friend m_PoolHeaders As New TGHeaders(Me, False)
    Friend m_RowGCHeaders As New TGHeaders(Me, False)
    Friend m_ColGCHeaders As New TGHeaders(Me, False)
    Friend m_MeasuresHeaders As New TGHeaders(Me, False)
    Friend m_ColumnHeaders As New TGHeaders(Me, True)
    ''' <summary>
    ''' Serialized layout data for headers and their defaults, stored as raw bytes.
    ''' </summary>
    Private m_HolderLayoutHeaders() As Byte
    Private m_HolderLayoutDefaults() As Byte
    ''' <summary>
    ''' These collections use the (True, Me) constructor overload, which is a different overload
    ''' from the (Me, Boolean) one used above.
    ''' </summary>
    Private m_VisibleColumnsHeaders As New TGHeaders(True, Me)
    Private m_VisibleRowsHeaders As New TGHeaders(True, Me)
    Private m_MeasuresCountNormal As Boolean
    Private m_MeasuresHeadersNormal As New TGHeaders(True, Me)
    Private m_Moving As Boolean
    ''' <summary>
    ''' Offset and bitmap used to draw a column header while it is being dragged.
    ''' </summary>
    Private m_MoveOffset As System.Drawing.Point
    Private m_MovePic As System.Drawing.Bitmap
    Private m_MoveHeader As MoveHeaderStruct
    Private m_DestHeader As MoveHeaderStruct
    Private m_InsertBefore As Boolean
    Private m_Sizing As Boolean
    Private m_SizeEnabled As Boolean
    Private m_SizeHeader As TGHeaders.TGHeader
    Private m_SizeOLAPRows As Boolean
    Private m_SizeOLAPColumns As Boolean
    Private m_SelectedHeader As MoveHeaderStruct
    Private m_SelectedRowHeader As TGHeaders.TGHeader
    Private m_CellHeader As TGHeaders.TGHeader
    Private m_CellRow As TGHeaders.TGHeader
    Private m_ClickedX As Integer
    Private m_MouseDownPosition As System.Drawing.Point
    Private m_DragStartAsked As Boolean
    Private m_DragStarted As Boolean
    Private m_ChangingCell As Boolean
    Private m_EditColumnFound As Boolean
    Private m_EditEnabled As Boolean
    Private m_Editing As Boolean
    Private m_StopEditing As Boolean
    Private m_DrawEditCell As Boolean
    Private m_WasInvalidEditValue As Boolean
    ''' <summary>
    ''' Time of the click that started editing, stored as a Double.
    ''' </summary>
    Private m_EditClickTime As Double
    Private m_EditProp As BusinessProperty
    Private m_EditBItem As BusinessItem
    Private m_EditID As Long
    Private m_EditingMethod As EditingMethod
    Private m_EditStyle As EditStyleTypes
    Private m_IgnoreCloseEditItem As Boolean
    Private m_LinkEnabled As Boolean
    Private m_LinkValue As String
    Private m_LinkEnabledOnMenu As Boolean
    Private m_LinkValueOnMenu As String
    Private m_OpenLink As Boolean
    Private m_HierarchicalRowMovedOutOfControl As Boolean
    ''' <summary>
    ''' State for dragging rows in hierarchical mode: the row pressed, the drag position and
    ''' rectangle, the number of rows moved, the target row and the colour blend used to draw the
    ''' move.
    ''' </summary>
    Private m_RowMouseDownHierarchal As TGHeaders.TGHeader
    Private m_MoveRowHierarchal As Boolean
    Private m_MoveRowPos As System.Drawing.Point
    Private m_MoveRowRect As System.Drawing.Rectangle
    Private m_MoveRowCount As Integer
    Private m_MoveRowDest As TGHeaders.TGHeader
    Private m_MoveRowBlend As System.Drawing.Drawing2D.ColorBlend
    Private m_CurrentNodeIndex As Integer
    Private m_MultiSelectShiftNodeIndex As Integer
    Private m_MultiSelectDidShift As Boolean
    Private m_Active As Boolean
    Private m_ReadOnly As Boolean
    Private m_OLAPTable As OLAPTable
    Private m_AvailableFieldsTable As Tools.Table
    Private m_HierarchicalAllowSave As Boolean
    Private m_HierarchicalTableName As String
    Private m_HierarchicalItemIDColumn As String
    Private m_HierarchicalParentColumn As String
    Private m_HierarchicalOrderColumn As String
    Private m_HierarchicalLevelColumn As String
    ''' <summary>
    ''' Default names of the generated hierarchy columns. They are initialised here, unlike the
    ''' configurable ID, parent and order column names above, which start as Nothing.
    ''' </summary>
    Private m_HierarchicalBW2CodeColumn As String = "BW2WBSCode"
    Private m_HierarchicalIsParentColumn As String
    Private m_HierarchicalCreatedItems As New Hashtable
    Private m_HierarchicalBW2OrderColumn As String = "BW2Order"
    Private m_HierarchicalBW2LevelColumn As String = "BW2Level"
    Private m_HierarchicalBW2HasChildrenColumn As String = "BW2HasChildren"
    Private m_HierarchicalParentPathColumn As String = "BW2ParentPath"
    Private m_HierarchicalLocalOrderColumn As String
    Private m_HierarchicalRowSelectableColumn As String = "IsRowSelectable"
    Private m_HierarchicalUpdateOrder As Boolean
    Private m_HierarchicalUpdateParent As Boolean
    Private m_HierarchicalCustomOrderTableName As String
    Private m_HierarchicalCustomOrderIDColumn As String
    Private m_HierarchicalCustomOrderColumn As String
    Private m_HierarchicalCustomParentTableName As String
    Private m_HierarchicalCustomParentIDColumn As String
    Private m_HierarchicalCustomParentColumn As String
    Private m_HierarchicalDefaultOrderColumn As String
    Private m_HierarchicalDefaultLevelColumn As String
    Private m_RowHeight As Integer
    Private m_ColumnHeaderHeight As Integer
    ''' <summary>
    ''' Built while fields are initialised, when m_RowHeight still holds its Integer default of 0,
    ''' because that field has no initialiser and the constructor body has not run yet.
    ''' </summary>
    Private m_RowNodes As New TGNodes(m_RowHeight, Me)
    Private m_LastRowNodeIndex As Integer
    Private m_RowIndentions() As Integer
    Private m_ColIndentions() As Integer
    Private m_ColWidth As Integer
    ''' <summary>
    ''' Seeded with the shared default header width, not an instance field, so the value is
    ''' available while fields are initialised.
    ''' </summary>
    Private m_ColNodes As New TGNodes(TGHeaders.TGHeader.m_DefaultWidth, Me)
    Private m_LastColNodeIndex As Integer
    Private m_OutlookStyleBIG_PicSize As Integer
    Private m_OutlookStyleBIG_RowHeight As Integer
    ''' <summary>
    ''' Widths of column nodes, stored in a Hashtable.
    ''' </summary>
    Private m_ColNodesWidths As New Hashtable
    ''' <summary>
    ''' Declared WithEvents, so methods with Handles clauses on this field receive the application's
    ''' events.
    ''' </summary>
    Friend WithEvents m_App As Application
    Friend m_Rules As New TGRules(Me)
    ''' <summary>
    ''' Filter state comes from several sources: list filters, filter controls, a local filter
    ''' string, and filters from the layout and from outside the grid. These are held separately so
    ''' each can be changed without touching the others.
    ''' </summary>
    Private m_ListFilters As New Grid.Filters.ListFilters(Me)
    Friend m_FilterControls As New ArrayList
    Private m_FillFiltersControls As Boolean
    Private m_TopFilterSet As Boolean
    Private m_FilterLocal_Changed As Boolean
    Private m_FilterLocal As String
    Private m_FilterLayout As New Grid.Filters.TableFilters
    Private m_FilterExternal As New Grid.Filters.TableFilters
    Private m_FilterKey As String
    Private m_AdvancedFilterKey As String
    Private m_RibbonMenuKeys As String
    ''' <summary>
    ''' Maximum and current counts of collapsed rows and columns.
    ''' </summary>
    Private m_MaxRowsCollapsedCount As Integer
    Private m_MaxColsCollapsedCount As Integer
    Private m_RowsCollapsedCount As Integer
    Private m_ColsCollapsedCount As Integer
    Private m_UserExpandeds As Hashtable
    Private m_SingleExpandedKeyRow As String
    Private m_SingleExpandedKeyCol As String
    Private m_LastSelectedItemID As Long
    Private m_LastCanReceiveFocus As Boolean
    Private m_UpdateEnabled As Boolean
    ''' <summary>
    ''' Declared WithEvents so that scroll events from both bars reach their Handles methods.
    ''' </summary>
    Friend WithEvents m_ScrollV As ScrollBar
    Friend WithEvents m_ScrollH As ScrollBar
    Private m_ToScrollDown As Boolean
    Private m_ScrollVRect As System.Drawing.Rectangle
    Private m_ScrollHRect As System.Drawing.Rectangle
    Private m_ScrollVValue As Integer
    Private m_ContextMenu_Row As Tools.MenuBar
    ''' <summary>
    ''' Sets of names of items added to the context menu and the toolbar. A HashSet keeps each name
    ''' only once.
    ''' </summary>
    Private m_ContextMenu_AddedItems As HashSet(Of String)
    Private m_ShowHeaderContectMenu As Boolean
    Private m_TB_AddedItems As HashSet(Of String)
    Private m_TB_ShowStandard As Boolean
    Private m_TB_ShowFilter As Boolean
    Private m_TB_Standard_Rect As System.Drawing.Rectangle
    Private m_TB_FilterBar_Rect As System.Drawing.Rectangle
    Private m_TB_Standard_Visible As Boolean
    Private m_IsEmptyDropDownNewItem As Boolean
    Private m_Chart As Chart
    Private m_ChartTBCell As Integer
    ''' <summary>
    ''' External controls, looked up by a string key, together with the one currently selected.
    ''' </summary>
    Private m_ExternalControls As Dictionary(Of String, Forms.Control)
    Private m_ExternalSelectedControl As Forms.Control
    ''' <summary>
    ''' Layout rectangles for each area of the grid, computed from the borders, heights and widths
    ''' declared below.
    ''' </summary>
    Private m_FiltersRect As System.Drawing.Rectangle
    Private m_PoolRect As System.Drawing.Rectangle
    Private m_RowGCRect As System.Drawing.Rectangle
    Private m_ColGCRect As System.Drawing.Rectangle
    Private m_MeasuresGCRect As System.Drawing.Rectangle
    Friend m_HeadersRect As System.Drawing.Rectangle
    Private m_TreeColRect As System.Drawing.Rectangle
    Private m_DataRect As System.Drawing.Rectangle
    Private m_PoolHeaderHeight As Integer
    Private m_PoolDistance As Integer
    Private m_RuleBorderSize As Integer
    Private m_LeftBorder As Integer
    Private m_UpperBorder As Integer
    Private m_RightBorder As Integer
    Private m_LowerBorder As Integer
    Private m_FiltersHeight As Integer
    Private m_PoolHeight As Integer
    Private m_RowGCHeightNormal As Integer
    Private m_RowGCHeightOLAP As Integer
    Private m_OLAPGCHeight As Integer
    Private m_TreeColWidth As Integer
    Private m_MinTreeColWidth As Integer
    Private m_MoveTriangleSize As Integer
    Private m_SizeRegion As Integer
    Friend m_TextOffset As System.Drawing.Point
    Friend m_HeaderTextOffset As System.Drawing.Point
    Private m_MinFiltersHeight As Integer
    Private m_FiltersLeftBorder As Integer
    Private m_FiltersUpperBorder As Integer
    Private m_FiltersLowerBorder As Integer
    Private m_FiltersDistanceVertical As Integer
    Private m_MeasuresDefaultOffsetNormal As Integer
    Private m_MeasuresOffsetNormal As Integer
    Private m_MeasuresDefaultWidthNormal As Integer
    Private m_MeasuresWidthNormal As Integer
    Private m_OLAPShowZeroValues As Boolean
    Private m_OLAPDefaultColsColorOuter As System.Drawing.Color
    Private m_OLAPDefaultColsColorInner As System.Drawing.Color
    Private m_OLAPDefaultRowsColorOuter As System.Drawing.Color
    Private m_OLAPDefaultRowsColorInner As System.Drawing.Color
    ''' <summary>
    ''' Mixing ratio stored as a Byte, which limits it to 0 through 255. The default and current
    ''' values are kept apart, as with the colours above.
    ''' </summary>
    Private m_OLAPDefaultMixingRatio As Byte
    Private m_OLAPColsColorOuter As System.Drawing.Color
    Private m_OLAPColsColorInner As System.Drawing.Color
    Private m_OLAPRowsColorOuter As System.Drawing.Color
    Private m_OLAPRowsColorInner As System.Drawing.Color
    Private m_OLAPMixingRatio As Byte
    Private m_MaxOLAPColumnsToView As Integer
    Private m_OLAPRowGCWidth As Integer
    Private m_CubeBI As Cube
    Private m_RefreshCube As Boolean
    Private m_Formatting As Grid.Formatting.GridFormats
    Private m_FormatLink As Grid.Formatting.DataRowFormat
    Private m_FormatMeasureHeader As Grid.Formatting.DataRowFormat
    Private m_DisabledTBBackBrush As System.Drawing.Brush
    Private m_BackBrush As System.Drawing.Brush
    Private m_RowGCBackBrush As System.Drawing.Brush
    Private m_HeaderBackBrush As System.Drawing.Brush
    Private m_HeaderFontBrush As System.Drawing.Brush
    Private m_SortSignBrush As System.Drawing.Brush
    Private m_CellFontBrush As System.Drawing.Brush
    Private m_CurrentFocusBrush As System.Drawing.Brush
    Private m_CurrentNoFocusBrush As System.Drawing.Brush
    Private m_CurrentFocusBrushWithRules As System.Drawing.Brush
    Private m_ContainerBackBrush As System.Drawing.Brush
    Private m_HeaderFont As System.Drawing.Font
    Private m_SortSignFont As System.Drawing.Font
    Friend m_CellFont As System.Drawing.Font
    Private m_MoveRectPen As System.Drawing.Pen
    Private m_MoveTriangleBrush As System.Drawing.Brush
    Private m_SortSignPen As System.Drawing.Pen
    Friend m_LineColor As System.Drawing.Color
    Private m_PicExpand As System.Drawing.Bitmap
    Private m_PicCollapse As System.Drawing.Bitmap
    Private m_PicSum As System.Drawing.Bitmap
    Private m_PicAverage As System.Drawing.Bitmap
    Private m_PicTrue As System.Drawing.Bitmap
    Private m_PicFalse As System.Drawing.Bitmap
    ''' <summary>
    ''' Created with the grid so translated images can be cached by string key without a null check.
    ''' </summary>
    Private m_TranslatedPics As New Dictionary(Of String, System.Drawing.Bitmap)
    Private m_ShowFilters As Boolean
    Private m_ShowPool As Boolean
    Private m_ShowRowGC As Boolean
    Private m_ShowHeaders As Boolean
    Private m_IndentRows As Boolean
    Private m_DrawLinesHorizontal As Boolean
    Private m_DrawLinesVertical As Boolean
    Private m_SelectRowEnabled As Boolean
    Private m_RightClickRowEnabled As Boolean
    Private m_SettingTableFilters As Boolean
    Private m_UseInvisibleWhere As Boolean
    Private m_IgnoreFocusDisplay As Boolean
    Private m_FormatHeader As TGHeaders.TGHeader
    Private m_FillFormatHeader As Boolean
    Private m_FormatFilter As Grid.Filters.FilterControl
    Private m_FillFormatFilter As Boolean
    Private m_FormatRule As TGRules.TGRule
    Private m_FillFormatRule As Boolean
    Private m_FormatListFilter As Grid.Filters.ListFilters.ListFilter
    Private m_FillFormatListFilter As Boolean
    Private m_ShowNotUsedAvailableFields As Boolean
    Private m_GotTableFirst As Boolean
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so Length and For Each work before any event
    ''' controls are assigned. The same is done for m_EventControls.
    ''' </summary>
    Private m_EventControlGUIDs() As String = New String() {}
    Private m_WrapperColumns As New TreeGridColumns(Me)
    Private m_WrapperRules As New TreeGridRules(Me)
    Friend m_Style As StyleTypes
    Private m_DrawingStyle As DrawingStyleTypes
    Private m_BehaviourStyle As BehaviourStyleTypes
    Private m_CollapseStyle As CollapseStyleTypes
    Friend m_AutosizeColumns As Boolean
    ''' <summary>
    ''' Parts of the SQL statement (where, order by, group by, having) are kept in separate fields
    ''' so each can be replaced on its own.
    ''' </summary>
    Private m_SQL As String
    Private m_SQLWhere As String
    Private m_SQLOrderBy As String
    Private m_SQLGroupBy As String
    Private m_SQLHaving As String
    Private m_SQLWhereInvisible As String
    Private m_SQLRestriction As String
    Private m_SQLDefaultOrderBy As String
    Private m_KeepLocalSortEnabled As Boolean
    Private m_IDColumn As String
    Private m_BOIDColumn As String
    Private m_SelectedItemIDColumn As String
    Private m_StreamPropertyDefinitionSource As String
    Private m_StreamPropertyDefinitionTable As Tools.Table
    Private m_WaitForFilter As Boolean
    Private m_MultiSelect As Boolean
    Private m_EventControls() As Forms.Control = New Forms.Control() {}
    Private m_DblClickEnabled As Boolean
    Private m_ClipMeasureToColumn As Boolean
    Private m_DefaultAsRestriction As Boolean
    Private m_DefaultBusinessObjectInfo As IBrowseable
    Private m_FilterControlsVisible As Boolean
    Private m_RowGCVisible As Boolean
    Private m_HeadersVisible As Boolean
    Private m_FixColumns As Integer
    Private m_DefaultValues As New DefaultValues(Me)
    Private m_txtTitleBW2Notification As String
    Private m_txtTitleBW2StatementError As String
    Private m_IgnoreResetUsersettings As Boolean
    Private m_DefaultFilterGUID As String
    Private m_AlternatingRowBrush As System.Drawing.Brush
    Private m_RefreshingData As Boolean
    Private dataProvider As IControlTableDataProvider
    Private m_updated As Boolean
    Private m_UserSettingsLoaded As Boolean
    ''' <summary>
    ''' Keys are compared with InvariantCultureIgnoreCase, so "Name" and "NAME" refer to the same
    ''' restriction entry.
    ''' </summary>
    Private m_SQLAdditionalRestrictionsHT As IDictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
    Private m_LastStatement As String
    ''' <summary>
    ''' Shared, so one full-text search instance serves every TreeGrid.
    ''' </summary>
    Private Shared m_ftindex As IFullTextSearch
    Private m_asyncGetTableProvider As AsyncGetTableProvider
    Private m_invalidData As Boolean
    ''' <summary>
    ''' Created with the grid to collect IDs of items deleted by actions.
    ''' </summary>
    Private itemDeletedInActionIds As New List(Of Long)

    ''' <summary>
    ''' Shared default for every grid. It is False unless changed.
    ''' </summary>
    Public Shared DefaultShowTopInStandardToolbar As Boolean = False

#Region "Drag & Drop"
#Region "Drop out"
    ''' <summary>
    ''' Builds a DragOverEvent, lets FillAndRaiseDragEvent fill and raise it, then returns its
    ''' DropEffect. If the drag carries no recognised format, the event is not raised, and the
    ''' returned effect is the value the event object was created with.
    ''' </summary>
    Public Overrides Function QueryDragOver(ByVal e As System.Windows.Forms.DragEventArgs) As System.Windows.Forms.DragDropEffects

        Dim cea As New DragOverEvent
        FillAndRaiseDragEvent(e, cea)
        QueryDragOver = cea.DropEffect

    End Function

    ''' <summary>
    ''' Fills cea with every recognised format found in the drag data, the item IDs of the row under
    ''' the pointer and the drag effect, then raises it on the container. If none of the three
    ''' formats is present, nothing is raised.
    ''' </summary>
    Private Sub FillAndRaiseDragEvent(ByVal e As System.Windows.Forms.DragEventArgs, ByVal cea As DragDropBase)
        Dim ido As System.Windows.Forms.IDataObject = e.Data
        ' A fresh Hashtable for each call, so arguments from an earlier drag never carry over.
        ' Each key is added at most once, so Hashtable.Add cannot meet a duplicate key.
        cea.m_Args = New Hashtable
        Dim BW2Allowed As Boolean = False
        ' The checks are independent, not exclusive. A drag carrying several formats adds one
        ' entry for each.
        If TypeOf ido Is PortalDocumentDataObject Then
            cea.m_Args.Add("PortalDocumentDataObject", ido)
            BW2Allowed = True
        End If
        ' The standard file-drop format, as used for files dragged from the shell.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            cea.m_Args.Add("FilePathDataObject", ido)
            BW2Allowed = True
        End If
        ' The format name includes the current portal instance's GUID, so only grid selections
        ' carrying that exact name match. autoConvert False accepts the exact format only, not
        ' converted ones.
        If ido.GetDataPresent("CYRIVO." & Portal.CurrentInstance.GUID & ".GridSelection", False) Then
            cea.m_Args.Add("PortalGridSelectionObject", ido)
            BW2Allowed = True
        End If
        ' Setting the parameter to Nothing only affects this method's local reference, because it
        ' is passed ByVal. The caller's object stays, unraised.
        If Not BW2Allowed Then cea = Nothing
        If cea IsNot Nothing Then
            ' DragEventArgs gives screen coordinates, so they are converted to the container's
            ' client coordinates before the row under the pointer is looked up.
            Dim pt As New System.Drawing.Point(e.X, e.Y)
            pt = Me.Container.PointToClient(pt)
            Dim index As Integer = GetRowIndexUnderMouse(pt.X, pt.Y)
            ' A negative index, or one at or past RowCount, leaves DropTarget_ID and
            ' DropTarget_BOID unset.
            If index > -1 AndAlso Me.InnerTable.RowCount > index Then
                ' Each ID is read only when its column name is set and the column exists in
                ' InnerTable.
                If Not String.IsNullOrEmpty(IDColumn) AndAlso Me.InnerTable.Columns(IDColumn) Then
                    cea.DropTarget_ID = CType(Me.InnerTable.GetValue(index, IDColumn), Long)
                End If
                If Not String.IsNullOrEmpty(BOIDColumn) AndAlso Me.InnerTable.Columns(BOIDColumn) Then
                    cea.DropTarget_BOID = CType(Me.InnerTable.GetValue(index, BOIDColumn), Long)
                End If
            End If
            ' Copy and Move are passed through unchanged. Any other effect, for example None or
            ' Link, is recorded as Copy.
            Select Case e.Effect
                Case DragDropEffects.Copy
                    cea.m_Args.Add("Effect", DragDropEffects.Copy)
                Case DragDropEffects.Move
                    cea.m_Args.Add("Effect", DragDropEffects.Move)
                Case Else
                    cea.m_Args.Add("Effect", DragDropEffects.Copy)
            End Select
            ' Raised through the container, so the drag reaches the container's control event
            ' handling, with this grid as the source.
            Me.Container.RaiseControlEvent(Me, cea)
        End If
    End Sub
#End Region
#Region "Drop in"
    ''' <summary>
    ''' Uses the same filling as QueryDragOver, but with a DragDropEvent. No effect is returned
    ''' here, so the handlers alone decide what the drop does.
    ''' </summary>
    Public Overrides Sub DragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
        Dim cea As New DragDropEvent
        FillAndRaiseDragEvent(e, cea)
    End Sub
#End Region
    ''' <summary>
    ''' Returns True when the grid's business object is configured in the portal and any of three
    ''' GUID flags is set on it. If it is not configured, its own GUID is compared with two of those
    ''' three values. The first GUID is checked only in the configured branch.
    ''' </summary>
    Public Function IsGridShowingDocuments() As Boolean
        Dim isDocumentGrid As Boolean = False
        Dim bosGuid As String = Me.BusinessObjectGUID
        If m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(bosGuid) Then
            Dim oIBrowseable As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(bosGuid)
            ' Each lookup passes a GUID string to the BusinessObjectInfo indexer and uses the
            ' result as a Boolean. The first match wins.
            If oIBrowseable("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8") Then
                isDocumentGrid = True
            ElseIf oIBrowseable("427651e7-5748-4003-a0ba-ce303e766b64") Then
                isDocumentGrid = True
            ElseIf oIBrowseable("5859a7e2-bbae-46dc-a6e1-bf91459236c2") Then
                isDocumentGrid = True
            End If
        Else
            If bosGuid = "427651e7-5748-4003-a0ba-ce303e766b64" Then
                isDocumentGrid = True
            ElseIf bosGuid = "5859a7e2-bbae-46dc-a6e1-bf91459236c2" Then
                isDocumentGrid = True
            End If
        End If
        Return isDocumentGrid
    End Function
    Public Function IsGridShowingDocumentsLinks() As Boolean
        ' AndAlso short-circuits, so InnerTable is read only when the grid already shows
        ' documents. The result is True only if the DocumentLink_ID column is also present.
        Dim isDocumentGrid As Boolean = IsGridShowingDocuments() AndAlso Me.InnerTable.Columns("DocumentLink_ID")
        Return isDocumentGrid
    End Function
    ''' <summary>
    ''' Events that the grid exposes for row double-clicks and for completed data refreshes.
    ''' </summary>
    Public Event RowDoubleClick As RowDoubleClickEventHandler
    Public Event DataRefreshed As DataRefreshedEventHandler
#End Region

    ''' <summary>
    ''' Declared WithEvents so that portal events reach this grid's Handles methods. Earlier members
    ''' also use it to read the configuration.
    ''' </summary>
    Friend WithEvents m_Portal As Portal

End Class
End Namespace
