' Handles page-wise keyboard navigation and most of the configuration properties of the TreeGrid.
' PageDown and PageUp move the vertical scrollbar by GetScrollSum and pass the last or first
' visible node to SelectCurrentRowAfterScroll. That method maps a row node to a table row through
' DataLink and selects the row only when it differs from the table's current row. Most setters
' store a backing field and, only when the value really changes, rerun layout in a fixed order:
' toolbar configuration, OnResize with the current position and size, then Refresh or
' InvalidateDisplay. Toolbar items are switched through the shared m_TB_AddedItems key list. The
' SQL fragments are exposed privately to IUpdatableGridInfo, and two setters replace the
' "[{IDFIELD}]" token with the ID column at assignment time.
#Region "Imports"

Imports Nortavex
Imports System.Text
Imports Newtonsoft.Json
Imports BW2Global.Extras
Imports OblaTec.BW2Browser.Forms
Imports System.ComponentModel.Design
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Groups
Imports OblaTec.BW2Browser.Editing
Imports OblaTec.BW2Browser.Controls.Services
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders

#End Region

Namespace Controls

    Partial Public Class TreeGrid
        Inherits Forms.Control
        Implements IScrollable,
                   IFilterable,
                   Infos.IUpdatableGridInfo


#Region "Behaviours"

#Region "Private Sub SelectCurrentRowAfterScroll(ByVal NewIndex As Integer, ByVal IsPageDown As Boolean)"

        ''' <summary>
        ''' Selecteert de huidige rij na scrollen.
        ''' Deze wordt "IsPageDown=True" aangeroepen vanuit PageDown, of "IsPageDown=False" vanuit PageUp.
        ''' </summary>
        ''' <param name="NewIndex">De index binnen RowNodes waar de selectie verplaatst moet worden, of -1 als er niet gescrollt is.</param>
        ''' <param name="IsPageDown">1x "true", 1x "false".</param>
        ''' <remarks>De structuur is 99% gelijk tussen beide proces's</remarks>
        Private Sub SelectCurrentRowAfterScroll(ByVal NewIndex As Integer, ByVal IsPageDown As Boolean)

            ' A target equal to the current node index is a no-op. The -1 sentinel still passes
            ' this check unless the current node index is also -1.
            If NewIndex <> m_CurrentNodeIndex Then
                Dim IndexRij As Integer = -1

                ' Both the -1 sentinel and index 0 fall back to the grid's last node for PageDown
                ' or its first node for PageUp. For example, pressing PageDown when the scrollbar
                ' is already at Max sends -1, so the selection jumps to the last node.
                If NewIndex <= 0 Then
                    If IsPageDown = True Then
                        IndexRij = m_RowNodes(Me.GetLastNodeIndex(True, False)).DataLink
                    Else
                        IndexRij = m_RowNodes(Me.GetFirstNodeIndex(True, False)).DataLink
                    End If
                Else
                    ' DataLink turns a position in m_RowNodes into a row index of m_Table, which
                    ' is the index that SelectCurrentRow and CurrentRowIndex work with.
                    IndexRij = m_RowNodes(NewIndex).DataLink
                End If
                ' Skipping the selection when the row is already current avoids a needless
                ' reselect and full repaint.
                If IndexRij <> m_Table.CurrentRowIndex Then
                    Me.SelectCurrentRow(IndexRij, False, False, False, True)
                    ' Refresh runs only after a real selection change, so an unchanged selection
                    ' causes no repaint.
                    Me.Refresh()
                End If
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Control flow: exit when there is no vertical scrollbar; jump to the end when nothing is
        ''' selected or the view is at the bottom; otherwise select the last visible node, scrolling
        ''' a page first when needed. The first PageDown therefore moves to the bottom of the page,
        ''' and the next one scrolls.
        ''' </summary>
        Public Sub PageDown()
            'This behaviour will be called when someone hits the "PageDown" key or form button
            '(either the gridviewbase, the dialog or the tabbar).  It simulates the behaviour 
            'of the classic BW and is supposed to help navigating a treegrid with very little
            'interference of the mouse. 
            If m_ScrollV.Visible = False Then Exit Sub

            ' This is a table row index, not a node index. A value of -1 means the table has no
            ' current row.
            Dim CurrentIndex As Integer = m_Table.CurrentRowIndex

            ' Nothing can scroll further here, so the -1 sentinel makes
            ' SelectCurrentRowAfterScroll fall back to the last node instead of a visible one.
            If CurrentIndex = -1 OrElse m_ScrollV.Value = m_ScrollV.Max Then
                Me.SelectCurrentRowAfterScroll(NewIndex:=-1, IsPageDown:=True)
                Exit Sub
            End If

            ' With the current row on screen, NextHierarchal(True) on the current node gives a
            ' starting index. GetNextNodeIndex from there finds the node that follows, and the
            ' scroll decision depends on whether that node is visible.
            If Me.IsRowVisible(CurrentIndex) Then
                Dim IndexAfterLast As Integer = m_RowNodes(m_CurrentNodeIndex).NextHierarchal(True)
                Dim IndexLastNext As Integer = Me.GetNextNodeIndex(IndexAfterLast, True, 0)

                ' When no following node is found (-1), PageDown does nothing at all.
                If IndexLastNext <> -1 Then
                    ' A following node that is off-screen means the current row sits at the bottom
                    ' of the page. The view is scrolled by a page before the last visible node is
                    ' selected.
                    If Me.IsRowVisible(m_RowNodes(IndexLastNext).DataLink) = False Then
                        'Scroll down
                        m_ScrollV.Value += Me.GetScrollSum()
                        ' CheckScrollVertical is called between changing the scroll value and
                        ' looking up the last visible node.
                        Me.CheckScrollVertical()
                        Me.SelectCurrentRowAfterScroll(NewIndex:=GetLastVisibleNodeIndex(), IsPageDown:=True)
                    Else
                        ' The following node is already on screen, so the selection moves to the
                        ' bottom of the current page without scrolling.
                        Me.SelectCurrentRowAfterScroll(NewIndex:=GetLastVisibleNodeIndex(), IsPageDown:=True)
                    End If
                End If
            Else
                'Scroll down
                m_ScrollV.Value += Me.GetScrollSum()
                ' When the current row is off-screen, the scroll is taken from the scrollbar's
                ' current position rather than from the selection. The selection then lands on the
                ' last node of the new page.
                Me.CheckScrollVertical()
                Me.SelectCurrentRowAfterScroll(NewIndex:=GetLastVisibleNodeIndex(), IsPageDown:=True)
            End If

        End Sub

        ''' <summary>
        ''' This mirrors PageDown with Min, PrevHierarchal, GetPreviousNodeIndex and the first
        ''' visible node. It adds one extra case: an off-screen current node equal to
        ''' m_LastRowNodeIndex selects the first visible node without scrolling.
        ''' </summary>
        Public Sub PageUp()
            'This behaviour will be called when someone hits the "PageUp" key or form button
            '(either the gridviewbase, the dialog or the tabbar).  It simulates the behaviour 
            'of the classic BW and is supposed to help navigating a treegrid with very little
            'interference of the mouse. 
            If m_ScrollV.Visible = False Then Exit Sub

            ' This is a table row index, with -1 meaning no current row.
            Dim CurrentIndex As Integer = m_Table.CurrentRowIndex

            ' At the top of the range, or with no selection, the -1 sentinel makes
            ' SelectCurrentRowAfterScroll fall back to the first node.
            If CurrentIndex = -1 OrElse m_ScrollV.Value = m_ScrollV.Min Then
                Me.SelectCurrentRowAfterScroll(NewIndex:=-1, IsPageDown:=False)
                Exit Sub
            End If

            If Me.IsRowVisible(CurrentIndex) Then
                ' PrevHierarchal(True) gives the starting point, and GetPreviousNodeIndex from
                ' there finds the node just before the current one in display order.
                Dim IndexAfterFirst As Integer = m_RowNodes(m_CurrentNodeIndex).PrevHierarchal(True)
                Dim IndexFirstPrev As Integer = Me.GetPreviousNodeIndex(IndexAfterFirst, True, 0)

                ' When no preceding node is found (-1), PageUp does nothing.
                If IndexFirstPrev <> -1 Then
                    ' A preceding node that is off-screen means the current row is the top visible
                    ' row, so the view scrolls up a page before the first visible node is
                    ' selected.
                    If Me.IsRowVisible(m_RowNodes(IndexFirstPrev).DataLink) = False Then
                        'Scroll up
                        m_ScrollV.Value -= Me.GetScrollSum()
                        ' CheckScrollVertical is called between the scroll change and the lookup
                        ' of the first visible node.
                        Me.CheckScrollVertical()
                        Me.SelectCurrentRowAfterScroll(NewIndex:=GetFirstVisibleNodeIndex(), IsPageDown:=False)
                    Else
                        ' The preceding node is still visible, so the selection moves to the top
                        ' of the current page without scrolling.
                        Me.SelectCurrentRowAfterScroll(NewIndex:=GetFirstVisibleNodeIndex(), IsPageDown:=False)
                    End If
                End If
            Else
                'Scroll up
                If m_LastRowNodeIndex = m_CurrentNodeIndex Then
                    ' When the current node equals m_LastRowNodeIndex, the selection only snaps to
                    ' the top of the visible page and the scroll position stays as it is.
                    Me.SelectCurrentRowAfterScroll(NewIndex:=GetFirstVisibleNodeIndex(), IsPageDown:=False)
                    Exit Sub
                End If

                ' Scrolls up by one page measured from the scrollbar's position, not from the
                ' off-screen selection.
                m_ScrollV.Value -= Me.GetScrollSum()
                Me.CheckScrollVertical()
                Me.SelectCurrentRowAfterScroll(NewIndex:=GetFirstVisibleNodeIndex(), IsPageDown:=False)
            End If

        End Sub

#End Region

#Region "Editing Properties/ EditMode Members"

        Public Property UpdateParent As Boolean
            Get
                ' This is a plain wrapper around the hierarchical update-parent flag; it has no
                ' side effects.
                Return m_HierarchicalUpdateParent
            End Get
            Set(ByVal Value As Boolean)
                m_HierarchicalUpdateParent = Value
            End Set
        End Property

        Public ReadOnly Property RequiredFieldNames As ArrayList
            Get
                ' Returns the grid's own ArrayList instance, so callers that add or remove names
                ' change the grid's list directly.
                Return m_RequiredFieldNames
            End Get
        End Property

        Public Property UpdateEnabled As Boolean
            Get
                Return m_UpdateEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_UpdateEnabled = Value
            End Set
        End Property

        Public Property LockBehaviour As Microsoft.VisualBasic.TriState
            Get
                ' The TriState value is stored as-is, with no validation or refresh.
                Return m_LockBehaviour
            End Get
            Set(ByVal Value As Microsoft.VisualBasic.TriState)
                m_LockBehaviour = Value
            End Set
        End Property

        Public Property EnableActions As Boolean
            Get
                ' A read-only grid always reports False, whatever was assigned. The stored value
                ' comes back once ReadOnly is cleared again.
                Return m_EnableActions AndAlso Me.m_ReadOnly = False
            End Get
            Set(ByVal Value As Boolean)
                m_EnableActions = Value
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return m_ReadOnly
            End Get
            Set(ByVal Value As Boolean)
                ' Unlike most setters here, this one refreshes the toolbar and invalidates the
                ' display even when the value is unchanged.
                m_ReadOnly = Value
                Me.RefreshToolbar()
                Me.InvalidateDisplay()
            End Set
        End Property

        Public Property IgnoreFocusDisplay As Boolean
            Get
                Return m_IgnoreFocusDisplay
            End Get
            Set(ByVal Value As Boolean)
                m_IgnoreFocusDisplay = Value
            End Set
        End Property

        Public Property UseParentReadOnlyState As Boolean
            Get
                ' The business item's "InheritReadOnlyState" object is tested first and wins over
                ' the code flag. When neither holds, the getter falls through and returns the
                ' Boolean default, False.
                If Me.Container.BusinessItem.GetObject("InheritReadOnlyState") Then Return True
                If m_UseParentReadOnlyStateByCode Then
                    Return True
                End If
            End Get
            Set(ByVal Value As Boolean)
                ' The setter only changes the code flag, so assigning False cannot override a
                ' business item that sets "InheritReadOnlyState". The toolbar is rebuilt only on a
                ' real change.
                If m_UseParentReadOnlyStateByCode <> Value Then
                    m_UseParentReadOnlyStateByCode = Value
                    Me.RefreshToolbar()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sorteerbaar d.m.v. LocalSortEnabled=True of als er geen ActionIems.Filters.GroupDataSQLOrderBy is.
        ''' </summary>
        Public Property SortEnabled As Boolean
            Get
                ' Returns True for local sorting or when no ORDER BY fragment is set. Otherwise it
                ' falls through to False. For example, with m_SQLOrderBy "Name" and local sort
                ' off, the result is False.
                If LocalSortEnabled Then Return True
                If m_SQLOrderBy = "" Then Return True
            End Get
            Set(ByVal Value As Boolean)
                ' Assigning False does not make the getter return False when m_SQLOrderBy is
                ' empty, because the getter also checks that fragment.
                Me.LocalSortEnabled = Value

                ' This map of ORDER BY columns is keyed by field name and is used below to tag
                ' column headers.
                Dim OrderByColumns As System.Collections.SortedList = GetOrderByColumns(True)

                'Op deze manier de "lokale" sorteerfunctie ondersteunnen.
                For i As Integer = 0 To m_ColumnHeaders.Count - 1
                    With m_ColumnHeaders(i)
                        ' Each header is flagged when its FieldName is a key in the ORDER BY map,
                        ' so only columns named in the ORDER BY fragment get m_SortFromOrderBy
                        ' set.
                        .m_SortFromOrderBy = OrderByColumns.ContainsKey(.FieldName)
                    End With
                Next

            End Set
        End Property

        Public Property LocalSortEnabled As Boolean
            Get
                ' This is the raw flag that SortEnabled reads first.
                Return m_KeepLocalSortEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_KeepLocalSortEnabled = Value
            End Set
        End Property

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' This property gives access to the properties that not only hold some rules,
        ''' but their sole existence already implies some behaviour in the treegrid.
        ''' </summary>
        Public ReadOnly Property Rules As TreeGridRules
            Get
                ' Returns the shared rules wrapper instance rather than a copy.
                Return m_WrapperRules
            End Get
        End Property

        Public ReadOnly Property ToolBar As ToolBar
            Get
                Return m_TB_Standard
            End Get
        End Property

        Public ReadOnly Property FilterToolbar As FilterToolbar Implements IFilterable.FilterToolbar
            Get
                Return m_TB_FilterBar
            End Get
        End Property

        Public Property ToolbarVisible As Boolean
            Get
                Return m_TB_Standard_Visible
            End Get
            Set(ByVal Value As Boolean)
                ' The layout and repaint only run on a real change.
                If m_TB_Standard_Visible <> Value Then
                    m_TB_Standard_Visible = Value
                    ' m_TB_ShowStandard is kept equal to m_TB_Standard_Visible, so code that still
                    ' reads the old field sees the same value.
                    m_TB_ShowStandard = m_TB_Standard_Visible 'Backward compatibility
                    m_TB_Standard.Visible = m_TB_Standard_Visible
                    ' OnResize is called with the unchanged position and size to recompute the
                    ' area left for the grid once the toolbar row appears or disappears.
                    Me.OnResize(Me.Position, Me.Size)
                    Me.Refresh()
                End If
            End Set
        End Property

        Public Property FilterToolbarVisible As Boolean
            Get
                Return m_TB_FilterBar.Visible
            End Get
            Set(ByVal Value As Boolean)
                ' Nothing happens when the filter bar already has the requested visibility.
                If m_TB_FilterBar.Visible <> Value Then
                    ' The filter state is captured before the visibility changes, because changing
                    ' it may alter SelectedFilters.
                    Dim FiltersExist As Boolean = m_TB_FilterBar.SelectedFilters.Count > 0

                    m_TB_FilterBar.Visible = Value
                    ' Filters that appear only after showing the bar also count, so both "had
                    ' filters" and "now has filters" lead to the filter-change path below.
                    If FiltersExist = False AndAlso m_TB_FilterBar.SelectedFilters.Count > 0 Then FiltersExist = True
                    Dim ResetNeeded As Boolean = False
                    ' Hiding the bar while the filter controls are shown also hides the controls.
                    ' Their criteria then no longer apply, so the data must be reloaded.
                    If Not m_TB_FilterBar.Visible AndAlso FilterControlsVisible Then
                        FilterControlsVisible = False
                        ResetNeeded = True
                    End If
                    ' The toolbars are configured before any data or layout refresh, so the
                    ' refresh works on the new toolbar arrangement.
                    Me.ConfigureToolbars()
                    If FiltersExist Then
                        ' Running the selected-filter-changed handler re-applies the data for the
                        ' bar's new state. For example, hiding a bar with one selected filter
                        ' re-evaluates the data once here.
                        m_TB_FilterBar_SelectedFilterChanged(m_TB_FilterBar)
                    Else
                        If ResetNeeded = True Then
                            ' With no filters but hidden filter controls, a full data invalidation
                            ' drops the controls' restriction.
                            InvalidateData()
                        Else
                            ' Without filters or hidden controls only the layout changed, so a
                            ' resize and repaint are enough.
                            Me.OnResize(Me.Position, Me.Size)
                            Me.InvalidateDisplay()
                        End If
                    End If
                End If
            End Set
        End Property

        Friend Property ShowTBRecordCount As Boolean
            Get
                ' Returns True only when "recordcount" is in the added-items list; otherwise it
                ' falls through to False.
                If m_TB_AddedItems.Contains("recordcount") Then Return True
            End Get
            Set(ByVal Value As Boolean)
                ' The setter edits the list only when membership must change, so repeated
                ' assignments cause no rebuild. Only the standard toolbar is reconfigured for this
                ' item.
                If m_TB_AddedItems.Contains("recordcount") = False Then
                    If Value Then
                        m_TB_AddedItems.Add("recordcount")
                        Me.ConfigureStandardToolbar()
                    End If
                Else
                    If Value = False Then
                        m_TB_AddedItems.Remove("recordcount")
                        Me.ConfigureStandardToolbar()
                    End If
                End If
            End Set
        End Property

        Public Property ShowTBSearch As Boolean
            Get
                ' The getter falls through to False when "searchtext" is absent.
                If m_TB_AddedItems.Contains("searchtext") Then Return True
            End Get
            Set(ByVal Value As Boolean)
                ' Adding or removing "searchtext" reconfigures every toolbar, not only the
                ' standard one.
                If m_TB_AddedItems.Contains("searchtext") = False Then
                    If Value Then
                        m_TB_AddedItems.Add("searchtext")
                        Me.ConfigureToolbars()
                    End If
                Else
                    If Value = False Then
                        m_TB_AddedItems.Remove("searchtext")
                        Me.ConfigureToolbars()
                    End If
                End If
            End Set
        End Property

        Public Property ShowTBFilterToolbarEnabled As Boolean
            Get
                If m_TB_AddedItems.Contains("filtertoolbarenabled") Then Return True
            End Get
            Set(ByVal Value As Boolean)
                ' Either branch leads to exactly one reconfiguration. When the filter bar is
                ' visible it is hidden, and the FilterToolbarVisible setter itself calls
                ' ConfigureToolbars.
                If m_TB_AddedItems.Contains("filtertoolbarenabled") = False Then
                    If Value Then
                        m_TB_AddedItems.Add("filtertoolbarenabled")
                        If m_TB_FilterBar.Visible Then
                            Me.FilterToolbarVisible = False
                        Else
                            Me.ConfigureToolbars()
                        End If
                    End If
                Else
                    If Value = False Then
                        m_TB_AddedItems.Remove("filtertoolbarenabled")
                        ' Removing the item while the filter bar is shown also hides the bar,
                        ' through the same setter path as when adding.
                        If m_TB_FilterBar.Visible Then
                            Me.FilterToolbarVisible = False
                        Else
                            Me.ConfigureToolbars()
                        End If
                    End If
                End If
            End Set
        End Property

        Public Property ShowTBTopEnabled As Boolean
            Get
                ' The getter returns False (Exit Property) for every style other than Normal,
                ' whatever the list contains. The setter does not check the style.
                If m_Style <> StyleTypes.Normal Then Exit Property
                If m_TB_AddedItems.Contains("topenabled") Then
                    ' The full-text search service is resolved on each read and can veto the top
                    ' filter for this ID column even when "topenabled" is in the list.
                    If Nortavex.ContainerFactory.GetItem(Of IFullTextSearch)(Nothing).SuppressTop(Me.IDColumn, False) Then Return False
                    Return True
                End If
            End Get
            Set(ByVal Value As Boolean)
                ' The setter only changes list membership and reconfigures the toolbars on a real
                ' change.
                If m_TB_AddedItems.Contains("topenabled") = False Then
                    If Value Then
                        m_TB_AddedItems.Add("topenabled")
                        Me.ConfigureToolbars()
                    End If
                Else
                    If Value = False Then
                        m_TB_AddedItems.Remove("topenabled")
                        Me.ConfigureToolbars()
                    End If
                End If
            End Set
        End Property

        Public Property ShowTBNew As Boolean
            Get
                ' Reports whether the "new" key is present.
                Return m_TB_AddedItems.Contains("new")
            End Get
            Set(ByVal Value As Boolean)
                ' The setter only adds or removes the "new" key; it does not reconfigure any
                ' toolbar.
                If m_TB_AddedItems.Contains("new") = False Then
                    If Value Then
                        m_TB_AddedItems.Add("new")
                    End If
                Else
                    If Value = False Then
                        m_TB_AddedItems.Remove("new")
                    End If
                End If
            End Set
        End Property

        Public Property ShowTBNewAsSeparateIcons As Boolean
            Get
                ' Reports whether the "newMenuItemsAsSeparateIcons" key is present.
                Return m_TB_AddedItems.Contains("newMenuItemsAsSeparateIcons")
            End Get
            Set(ByVal Value As Boolean)
                ' As with ShowTBNew, this setter only edits the key list and triggers no toolbar
                ' configuration.
                If m_TB_AddedItems.Contains("newMenuItemsAsSeparateIcons") = False Then
                    If Value Then
                        m_TB_AddedItems.Add("newMenuItemsAsSeparateIcons")
                    End If
                Else
                    If Not Value Then
                        m_TB_AddedItems.Remove("newMenuItemsAsSeparateIcons")
                    End If
                End If
            End Set
        End Property

        Public Property RowContextMenu As Tools.MenuBar
            Get
                ' This plain accessor for the row context menu has no side effects.
                Return m_ContextMenu_Row
            End Get
            Set(ByVal Value As Tools.MenuBar)
                m_ContextMenu_Row = Value
            End Set
        End Property

        Friend ReadOnly Property HasEventControls As Boolean
            Get
                ' True when at least one event control is registered in the m_EventControls array.
                Return m_EventControls.Length > 0
            End Get
        End Property

#End Region

#Region "Non Public Properties"

#Region "View And Style House"

        ''' <summary>
        ''' Indicates if the TreeGrid is in Chart Mode or Grid Mode (Chart mode is OLAP Only).
        ''' </summary>
        Private Property ViewStyle As ViewStyleTypes
            Get
                ' The view style is derived from IsInChartMode on every read rather than stored.
                If IsInChartMode() Then Return ViewStyleTypes.Chart
                Return ViewStyleTypes.Grid
            End Get
            Set(ByVal value As ViewStyleTypes)
                Select Case value
                    Case ViewStyleTypes.Grid
                        ' Switching to Grid only acts while in chart mode. It disables the
                        ' GridView menu item, enables ChartView, and disposes the chart before
                        ' ChartRefresh redraws.
                        If IsInChartMode() Then
                            ' Each menu item is checked with KeyExists first, because a grid may
                            ' not contain these items.
                            If Me.MenuItem.KeyExists("GridView") Then
                                Me.MenuItem("GridView").Enabled = False
                            End If
                            If Me.MenuItem.KeyExists("ChartView") Then
                                Me.MenuItem("ChartView").Enabled = True
                            End If
                            Me.ChartDispose()
                            Me.ChartRefresh()
                        End If
                    Case ViewStyleTypes.Chart
                        ' Chart view is only entered from grid mode and only for the OLAP style.
                        ' For other styles the assignment is ignored.
                        If IsInChartMode() = False AndAlso m_Style = StyleTypes.OLAP Then
                            If Me.MenuItem.KeyExists("GridView") Then
                                Me.MenuItem("GridView").Enabled = True
                            End If
                            If Me.MenuItem.KeyExists("ChartView") Then
                                Me.MenuItem("ChartView").Enabled = False
                            End If
                            ' ChartConfigure must run before ChartRefresh so that the refresh has
                            ' a configured chart to draw.
                            Me.ChartConfigure()
                            Me.ChartRefresh()
                        End If
                End Select
            End Set
        End Property

#End Region

        Public ReadOnly Property Style As StyleTypes
            Get
                Return m_Style
            End Get
        End Property

        Friend Sub SetStyle(ByVal Style As StyleTypes)
            ' Assigning the current style is a no-op, so none of the rebuild below runs.
            If m_Style = Style Then Exit Sub
            ' m_Style must be assigned before RowGCVisible, because that setter reads m_Style to
            ' force False for the Hierarchical style.
            m_Style = Style
            Me.RowGCVisible = m_Style <> StyleTypes.Hierarchical
            Me.ConfigureToolbars()
            Me.SetDrawingStyle()
            ' The nodes are rebuilt after the toolbars and drawing style are set, followed by
            ' layout and a repaint.
            Me.SetNodes(True)
            Me.OnResize(Me.Position, Me.Size)
            Me.Refresh()
        End Sub

        Friend Property DrawingStyle As DrawingStyleTypes
            Get
                Return m_DrawingStyle
            End Get
            Set(ByVal Value As DrawingStyleTypes)
                ' Assigning the current drawing style is a no-op.
                If m_DrawingStyle = Value Then Exit Property
                ' The old value is captured before it is overwritten. Nodes are rebuilt only when
                ' leaving the big-icons style; entering it skips SetNodes.
                Dim BigIcons As Boolean = m_DrawingStyle = DrawingStyleTypes.OutlookBigIcons
                m_DrawingStyle = Value
                If BigIcons Then
                    Me.SetNodes(True)
                End If
                ' The vertical scroll range is recalculated before the resize, so the layout uses
                ' the new range.
                Me.CalcScrollVertical()
                Me.OnResize(Me.Position, Me.Size)
                Me.Refresh()
            End Set
        End Property

        Friend Property BehaviourStyle As BehaviourStyleTypes
            Get
                Return m_BehaviourStyle
            End Get
            Set(ByVal Value As BehaviourStyleTypes)
                ' Assigning the current behaviour style is a no-op and keeps the expansion state.
                If m_BehaviourStyle = Value Then Exit Property
                m_BehaviourStyle = Value
                ' Changing the behaviour style discards every user expansion and both
                ' single-expanded keys, so rows return to their default expansion.
                m_UserExpandeds = New Hashtable()
                m_SingleExpandedKeyRow = ""
                m_SingleExpandedKeyCol = ""
            End Set
        End Property

        Friend Property CollapseStyle As CollapseStyleTypes
            Get
                Return m_CollapseStyle
            End Get
            Set(ByVal Value As CollapseStyleTypes)
                ' The collapse style is stored without any refresh.
                m_CollapseStyle = Value
            End Set
        End Property

        Private Property FilterControlsVisible As Boolean
            Get
                Return m_FilterControlsVisible
            End Get
            Set(ByVal Value As Boolean)
                ' The setter only propagates on a real change.
                If m_FilterControlsVisible <> Value Then
                    ' The field must be updated before ShowFilters is assigned, because the
                    ' ShowFilters setter forces False whenever m_FilterControlsVisible is False.
                    m_FilterControlsVisible = Value
                    Me.ShowFilters = m_FilterControlsVisible
                End If
            End Set
        End Property

        Friend Property RowGCVisible As Boolean
            Get
                Return m_RowGCVisible
            End Get
            Set(ByVal Value As Boolean)
                ' The Hierarchical style always forces False, whatever value is assigned.
                If m_Style = StyleTypes.Hierarchical Then Value = False
                If m_RowGCVisible <> Value Then
                    ' m_RowGCVisible is updated before ShowRowGC is assigned, because that setter
                    ' clamps to False when this flag is off.
                    m_RowGCVisible = Value
                    Me.ShowRowGC = m_RowGCVisible
                End If
            End Set
        End Property

        Friend Property HeadersVisible As Boolean
            Get
                Return m_HeadersVisible
            End Get
            Set(ByVal Value As Boolean)
                If m_HeadersVisible <> Value Then
                    m_HeadersVisible = Value
                    ' m_ShowHeaders is kept equal to m_HeadersVisible for code that still reads
                    ' it.
                    m_ShowHeaders = m_HeadersVisible ' Backward Compatibility
                    Me.OnResize(Me.Position, Me.Size)
                    Me.Refresh()
                End If
            End Set
        End Property

        Public Property ShowFilters As Boolean
            Get
                Return m_ShowFilters
            End Get
            Set(ByVal Value As Boolean)
                ' Filters cannot be shown while the filter controls are disabled. For example,
                ' assigning True while FilterControlsVisible is False leaves the value False.
                If m_FilterControlsVisible = False Then Value = False
                If m_ShowFilters <> Value Then
                    m_ShowFilters = Value
                    ' The visibility of each filter control follows the new value, then the layout
                    ' makes room for or removes the filter row.
                    For Each fc As Grid.Filters.FilterControl In m_FilterControls
                        fc.Control.Visible = m_ShowFilters
                    Next
                    Me.OnResize(Me.Position, Me.Size)
                    Me.InvalidateDisplay()
                End If
            End Set
        End Property

        Friend Property ShowRowGC As Boolean
            Get
                Return m_ShowRowGC
            End Get
            Set(ByVal Value As Boolean)
                ' The value is clamped by RowGCVisible, in the same way ShowFilters is clamped by
                ' FilterControlsVisible.
                If m_RowGCVisible = False Then Value = False
                If m_ShowRowGC <> Value Then
                    m_ShowRowGC = Value
                    Me.OnResize(Me.Position, Me.Size)
                    Me.Refresh()
                End If
            End Set
        End Property

        Friend Property IsSaveUserFilters As Boolean
            Get
                ' This plain flag has no side effects.
                Return m_SaveUserFilters
            End Get
            Set(ByVal Value As Boolean)
                m_SaveUserFilters = Value
            End Set
        End Property

        Friend Property IsSaveUserSelection As Boolean
            Get
                ' This plain flag has no side effects.
                Return m_SaveUserSelected
            End Get
            Set(ByVal Value As Boolean)
                m_SaveUserSelected = Value
            End Set
        End Property

        Friend ReadOnly Property Cube As Businessobjects.Cube
            Get
                ' Returns the stored cube business object.
                Return m_CubeBI
            End Get
        End Property

        Public Property InnerTable As Tools.Table
            Get
                Return m_Table
            End Get
            Set(ByVal Value As Tools.Table)
                ' Assigning Nothing is ignored and the current table is kept.
                If IsNothing(Value) Then Exit Property
                'Some settings are set in the table level, which you loose when assigning another table to this property.
                m_Table = Value
                ' Replacing the table invalidates the data so the grid reloads from the new table.
                Me.InvalidateData()
            End Set
        End Property

        Private Property SqlSelect As String Implements Infos.IUpdatableGridInfo.SqlSelect
            Get
                ' This property is private but implements IUpdatableGridInfo, so outside code
                ' reaches it only through that interface.
                Return m_SQL
            End Get
            Set(ByVal Value As String)
                m_SQL = Value
            End Set
        End Property

        Private Property SqlWhere As String Implements Infos.IUpdatableGridInfo.SqlWhere
            Get
                ' Interface-only access to the WHERE fragment.
                Return m_SQLWhere
            End Get
            Set(ByVal Value As String)
                m_SQLWhere = Value
            End Set
        End Property

        'This subroutine is only called by the tailormade code.
        Public Sub SetSQLWhere(ByVal value As String)
            ' This writes the same field as the private SqlWhere, without any refresh or data
            ' invalidation.
            m_SQLWhere = value
        End Sub

        Private Property SqlGroupBy As String Implements Infos.IUpdatableGridInfo.SqlGroupBy
            Get
                ' Interface-only access to the GROUP BY fragment.
                Return m_SQLGroupBy
            End Get
            Set(ByVal value As String)
                m_SQLGroupBy = value
            End Set
        End Property

        Private Property SqlHaving As String Implements Infos.IUpdatableGridInfo.SqlHaving
            Get
                ' Interface-only access to the HAVING fragment.
                Return m_SQLHaving
            End Get
            Set(ByVal value As String)
                m_SQLHaving = value
            End Set
        End Property

        Private Property SqlOrderBy As String Implements Infos.IUpdatableGridInfo.SqlOrderBy
            Get
                ' The ORDER BY fragment read here is also what the SortEnabled getter and setter
                ' consult.
                Return m_SQLOrderBy
            End Get
            Set(ByVal Value As String)
                m_SQLOrderBy = Value
            End Set
        End Property

        Friend Property MultiSelect As Boolean
            Get
                Return m_MultiSelect
            End Get
            Set(ByVal Value As Boolean)
                ' Only a real change resets the shift anchor.
                If m_MultiSelect <> Value Then
                    m_MultiSelect = Value
                    'Start with one item selected
                    If m_MultiSelect Then
                        ' The shift-range anchor starts at the current node, so the first
                        ' shift-selection extends from there. -1 marks that no anchor exists.
                        m_MultiSelectShiftNodeIndex = m_CurrentNodeIndex
                    Else
                        m_MultiSelectShiftNodeIndex = -1
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Zie ook m_DrawingStyle
        ''' </summary>
        Friend Property ShowLines As Integer
            Get
                ' The implicit return variable starts at 0, and the two flags add up as bits. For
                ' example, only vertical lines gives 2, and both give 3.
                If m_DrawLinesHorizontal Then ShowLines += 1
                If m_DrawLinesVertical Then ShowLines += 2
            End Get
            Set(ByVal Value As Integer)
                Dim HorLines As Boolean = False
                Dim VerLines As Boolean = False

                ' Values outside 0 to 3 match no case and turn both line kinds off.
                Select Case Value
                    Case 0
                        'Both are already false
                    Case 1
                        HorLines = True
                    Case 2
                        VerLines = True
                    Case 3
                        HorLines = True : VerLines = True
                End Select

                'This is the full version of the code that in the former version named ChangeDrawingStyle().
                If HorLines <> m_DrawLinesHorizontal OrElse VerLines <> m_DrawLinesVertical Then
                    m_DrawLinesHorizontal = HorLines
                    m_DrawLinesVertical = VerLines

                    ' Horizontal lines set both the lower border and the middle vertical border of
                    ' the default cell format to 1, or to 0 when off.
                    If m_DrawLinesHorizontal Then
                        m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize = 1
                        m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize = 1
                    Else
                        m_Formatting.DefaultFormat.Cell.Border.LowerBorderSize = 0
                        m_Formatting.DefaultFormat.Cell.Border.MiddleVerticalBorderSize = 0
                    End If

                    ' Vertical lines set both the right border and the middle horizontal border of
                    ' the default cell format to 1, or to 0 when off.
                    If m_DrawLinesVertical Then
                        m_Formatting.DefaultFormat.Cell.Border.RightBorderSize = 1
                        m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = 1
                    Else
                        m_Formatting.DefaultFormat.Cell.Border.RightBorderSize = 0
                        m_Formatting.DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = 0
                    End If
                    Me.Refresh()
                End If
            End Set
        End Property

        Private Property IndentRows As Boolean
            Get
                Return m_IndentRows
            End Get
            Set(ByVal Value As Boolean)
                ' Changing the indent reruns the layout and repaints.
                If m_IndentRows <> Value Then
                    m_IndentRows = Value
                    Me.OnResize(Me.Position, Me.Size)
                    Me.Refresh()
                End If
            End Set
        End Property

        Friend Property FixColumns As Integer
            Get
                Return m_FixColumns
            End Get
            Set(ByVal Value As Integer)
                ' Changing the number of fixed columns reruns the layout and repaints.
                If m_FixColumns <> Value Then
                    m_FixColumns = Value
                    Me.OnResize(Me.Position, Me.Size)
                    Me.Refresh()
                End If
            End Set
        End Property

        Friend ReadOnly Property DefaultValues As DefaultValues
            Get
                ' Returns the grid's own default-values object, which the
                ' DefaultBusinessObjectGUID setter also updates.
                Return m_DefaultValues
            End Get
        End Property

        Public Property InlineEditingMethod As EditingMethod
            Get
                Return m_EditingMethod
            End Get
            Set(ByVal Value As EditingMethod)
                ' The editing method is stored without any refresh.
                m_EditingMethod = Value
            End Set
        End Property

        Private ReadOnly Property EditEnabled As Boolean
            Get
                ' Editing is False whenever ROByParent holds. The getter falls through to False in
                ' every case not matched below.
                If Not ROByParent() Then
                    ' AndAlso binds tighter than OrElse, so this reads as "no SQL, or both ID
                    ' columns set". For example, an SQL grid with IDColumn set but an empty
                    ' BOIDColumn is not editable.
                    If m_SQL = "" OrElse m_IDColumn <> "" AndAlso m_BOIDColumn <> "" Then Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' The difference between "SelectedItemIDColumn" and "IDColumn" appears when you work with OLAP.
        ''' While an SQL grid normally only holds one type of key-fields, the OLAP grid normally holds 
        ''' two different key-fields in its generated rows: the key in the grid differs from that in the table.
        ''' In real BW2, the difference is most evident because two different views on the same data are mapped
        ''' in one grid, where the IDColumn is used for links and the SelectedItemIDColumn for "getrow" events.
        ''' </summary>
        Private Property SelectedItemIDColumn As String
            Get
                Return m_SelectedItemIDColumn
            End Get
            Set(ByVal Value As String)
                ' The value is stored only when it changes.
                If m_SelectedItemIDColumn <> Value Then
                    m_SelectedItemIDColumn = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set with the property SQLGridSettings.KeyField which is updated by ROSQL.aspx in the Page "Formules".
        ''' </summary>
        Public ReadOnly Property IDColumn As String
            Get
                ' Concatenating with "" turns a Nothing field into an empty string, so callers can
                ' compare the result with "" directly.
                Return m_IDColumn & ""
            End Get
        End Property

        Public ReadOnly Property BOIDColumn As String
            Get
                ' Nothing becomes an empty string, as with IDColumn.
                Return m_BOIDColumn & ""
            End Get
        End Property

        Public ReadOnly Property ParentColumn As String
            Get
                'Uh as the IDColumn
                Return m_HierarchicalParentColumn & ""
            End Get
        End Property

        Public ReadOnly Property ParentPathColumn As String
            Get
                'Uh as the IDColumn
                Return m_HierarchicalParentPathColumn & ""
            End Get
        End Property

        Public ReadOnly Property LocalOrderColumn As String
            Get
                'Uh as the IDColumn
                Return m_HierarchicalLocalOrderColumn & ""
            End Get
        End Property

        ''' <summary>
        ''' The result is never Nothing, as with IDColumn.
        ''' </summary>
        Public ReadOnly Property RowSelectableColumn As String
            Get
                'Uh as the IDColumn
                Return m_HierarchicalRowSelectableColumn & ""
            End Get
        End Property

        Public Property AutosizeColumns As Boolean
            Get
                Return m_AutosizeColumns
            End Get
            Set(value As Boolean)
                ' Toggling this recalculates both scroll ranges first, because the arrange steps
                ' that follow depend on them.
                If m_AutosizeColumns <> value Then
                    m_AutosizeColumns = value

                    Me.CalcScrollHorizontal()
                    Me.CalcScrollVertical()
                    Me.Arrange()
                    Me.ArrangeScrollBars()
                    Me.ArrangeColumns()
                    Me.Refresh()

                End If
            End Set
        End Property

        Public ReadOnly Property Columns As TreeGridColumns
            Get
                ' Returns the shared column wrapper.
                Return m_WrapperColumns
            End Get
        End Property

        Private Property StreamPropertyDefinitionSource As String
            Get
                Return m_StreamPropertyDefinitionSource
            End Get
            Set(ByVal Value As String)
                ' The value is stored only when it changes.
                If m_StreamPropertyDefinitionSource <> Value Then
                    m_StreamPropertyDefinitionSource = Value
                End If
            End Set
        End Property

        Friend ReadOnly Property DefaultBusinessObjectInfo As Infos.IBrowseable
            Get
                ' A pattern with ReplaceBOGUID and a BrowseLayoutItem business item overrides the
                ' stored info with the item's BrowseInfo. Every other case returns the info set
                ' through DefaultBusinessObjectGUID.
                If Not Me.Container.Pattern Is Nothing Then
                    If Me.Container.Pattern.ReplaceBOGUID Then
                        If TypeOf Me.Container.BusinessItem Is BrowseLayoutItem Then
                            Dim bi As BrowseLayoutItem = DirectCast(Me.Container.BusinessItem, BrowseLayoutItem)
                            Return bi.BrowseInfo
                        End If
                    End If
                End If
                Return m_DefaultBusinessObjectInfo
            End Get
        End Property

        Public Property DefaultBusinessObjectGUID As String
            Get
                ' The getter goes through DefaultBusinessObjectInfo, so it can return the
                ' pattern's GUID rather than the one last assigned.
                Dim Info As Infos.IBrowseable = Me.DefaultBusinessObjectInfo
                If Info Is Nothing Then Return ""
                Return Info.GUID
            End Get
            Set(ByVal value As String)
                Dim Info As Infos.IBrowseable = Nothing
                ' Business object infos are searched before group infos. A blank or unknown GUID
                ' leaves Info as Nothing, which clears the default.
                If value.Trim <> "" Then
                    If m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(value) Then
                        Info = m_Portal.ConfigurationInfo.BusinessObjectInfos(value)
                    ElseIf m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(value) Then
                        Info = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos(value)
                    End If
                End If
                m_DefaultBusinessObjectInfo = Info
                'Configure the type by setting the property. This covers both general situations and tailormade situations like SelectRecordontrol,
                'which cannot be setup through the Table.AddColumnlib.header.FillingMethod cq property "Type" and "AllowedType" is not present there.
                m_DefaultValues.Type = Me.DefaultBusinessObjectInfo

                'This is necessary to make the feature to handle on the fly changes of the dbobjects possible.
                m_CachedProperties = GetCachedProperties()

            End Set
        End Property

        Public ReadOnly Property BusinessObjectGUID As String
            Get
                ' The logic is the same as the DefaultBusinessObjectGUID getter, including the
                ' pattern override.
                Dim Info As Infos.IBrowseable = Me.DefaultBusinessObjectInfo
                If Info Is Nothing Then Return ""
                Return Info.GUID
            End Get
        End Property

        Private Property DefaultAsRestriction As Boolean
            Get
                Return m_DefaultAsRestriction
            End Get
            Set(ByVal Value As Boolean)
                ' The value is stored only when it changes, with no refresh.
                If m_DefaultAsRestriction <> Value Then
                    m_DefaultAsRestriction = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' This flag is used when you want to modify the standardprofile, which can only be done
        ''' when there is a resultset of the default dataset.
        ''' </summary>
        Friend Property WaitForFilter As Boolean
            Get
                Return m_WaitForFilter
            End Get
            Set(ByVal Value As Boolean)
                ' The value is stored only when it changes.
                If m_WaitForFilter <> Value Then
                    m_WaitForFilter = Value
                End If
            End Set
        End Property

        Public Property SearchText As String
            Get
                Return m_FilterLocal
            End Get
            Set(ByVal value As String)
                ' The value is trimmed before the comparison. For example, assigning "abc " after
                ' "abc" is a no-op.
                value = value.Trim
                If value <> m_FilterLocal.Trim Then
                    ' The changed flag is set before the refresh, so the refresh can tell that the
                    ' search text is new.
                    m_FilterLocal_Changed = True
                    m_FilterLocal = value
                    ' The search input in the menu is kept showing the same text when that item
                    ' exists.
                    If Me.MenuItem.KeyExists("SearchText") Then
                        DirectCast(Me.MenuItem("SearchText"), BW2Browser.Tools.InputMenuItem).Text = value
                    End If
                    ' Local filtering refreshes the data in place; otherwise InvalidateData
                    ' triggers a full reload.
                    If UseLocalFilter Then
                        Me.RefreshDataInner(True, True)
                    Else
                        Me.InvalidateData()
                    End If
                End If
            End Set
        End Property

        Public Function UseLocalFilter() As Boolean
            ' With no ID column the search is always filtered locally.
            If IDColumn = "" Then
                Return True
            Else
                Dim key As String = FilterKey
                ' FilterKey is preferred, and IDColumn is used when FilterKey is empty. The
                ' full-text search service then decides.
                If key = "" Then key = IDColumn
                Return Nortavex.ContainerFactory.GetItem(Of IFullTextSearch)(Nothing).UseLocalFilter(key)
            End If
        End Function

        Public Property TopCount As Integer
            Get
                ' Returns the selected top item's key only when a top filter is active; otherwise
                ' it falls through to 0.
                If HasTopFiltered() Then Return m_FilterTop_List.SelectedItem.Key
            End Get
            Set(ByVal value As Integer)
                Try
                    ' Only values present in the top list are applied, and only when the top item
                    ' is enabled. Any exception is swallowed, leaving the previous selection.
                    If Me.ShowTBTopEnabled AndAlso m_FilterTop_List.KeyExists(value) Then
                        SelectTopFilter(value)
                        Me.m_TopFilterSet = True
                    End If
                Catch
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Dit is een toggle die gebruikt kan worden om bepaalde selecties uit te voeren via een toggle.
        ''' Hoe de selectie wordt uitgevoerd is afhankelijk van de "Where" of de meegeleverde gewijzigde "Where".
        ''' </summary>
        Private Property UseInvisibleWhere As Boolean
            Get
                Return m_UseInvisibleWhere
            End Get
            Set(ByVal Value As Boolean)
                ' Assigning the current value is a no-op.
                If m_UseInvisibleWhere = Value Then Exit Property
                m_UseInvisibleWhere = Value
                ' The menu checkbox is kept matching the flag when that item exists.
                If Me.MenuItem.KeyExists("UseInvisibleWhere") Then Me.MenuItem("UseInvisibleWhere").Checked = m_UseInvisibleWhere
                ' Data is reloaded only when an invisible WHERE exists, because otherwise the
                ' toggle changes nothing.
                If m_SQLWhereInvisible <> "" Then RefreshData()
            End Set
        End Property

        Public Property SQLWhereInvisible As String
            Get
                Return m_SQLWhereInvisible
            End Get
            Set(ByVal Value As String)
                ' The token is replaced with the ID column at assignment time. For example,
                ' "[{IDFIELD}] > 10" with ID column "ID" is stored as "ID > 10", and a later
                ' change of the ID column does not update it.
                m_SQLWhereInvisible = Replace(Value, "[{IDFIELD}]", m_IDColumn)
                ' Writing the field directly switches the invisible WHERE on whenever text is
                ' present. This bypasses the UseInvisibleWhere setter, so there is no menu sync or
                ' data refresh here.
                m_UseInvisibleWhere = m_SQLWhereInvisible <> ""
                ' The standard toolbar is reconfigured to reflect the new invisible WHERE.
                Me.ConfigureStandardToolbar()
            End Set
        End Property

        Public Property SQLRestriction As String
            Get
                Return m_SQLRestriction
            End Get
            Set(ByVal Value As String)
                ' The ID token is replaced on assignment in the same way as in SQLWhereInvisible,
                ' with no refresh.
                m_SQLRestriction = Replace(Value, "[{IDFIELD}]", m_IDColumn)
            End Set
        End Property

        Public Property SQLDefaultOrderBy As String
            Get
                Return m_SQLDefaultOrderBy
            End Get
            Set(ByVal Value As String)
                ' The default ORDER BY is stored without any refresh.
                m_SQLDefaultOrderBy = Value
            End Set
        End Property

        Public ReadOnly Property FilterKey As String
            Get
                'Ophalen/Toevoegen/Verwijderen/Opgeven van filters.
                Return m_FilterKey
            End Get
        End Property

        Public ReadOnly Property AdvancedFilterKey As String
            Get
                ' Returns the advanced filter key as stored.
                Return m_AdvancedFilterKey
            End Get
        End Property

        Public Property RibbonMenuKeys As String Implements Infos.IUpdatableGridInfo.RibbonMenuKeys
            Get
                Return m_RibbonMenuKeys
            End Get
            Set(Value As String)
                ' This is the public setter for the interface member.
                m_RibbonMenuKeys = Value
            End Set
        End Property

        Public ReadOnly Property SQLAdditionalRestrictions As IDictionary(Of String, String)
            Get
                ' Returns the grid's own dictionary, so changes made by callers go straight into
                ' the restriction set.
                Return m_SQLAdditionalRestrictionsHT
            End Get
        End Property

        Public Property TableFilter As String
            Get
                ' The getter serializes the external filter through GetString.
                Return m_FilterExternal.GetString
            End Get
            Set(ByVal Value As String)
                ' The filter is parsed against the current table, so it should be assigned after
                ' InnerTable.
                m_FilterExternal.Parse(Value, m_Table)
            End Set
        End Property

        ''' <summary>
        ''' Dit property wordt gebruikt binnen voorlopig alleen de standaardprofiles van de Container.Objecten.
        ''' Het werd al ergens anders in de Agenda gebruikt, maar het was alleen voor de verduidelijking van het
        ''' verloop ervan dat ik er nu een Property van gemaakt heb.
        ''' In de Beslisboom wordt een booleaanse waarde toegevoegd aan opening/groep/pijl, hetgeen aangeeft dat
        ''' in die groep een live-object zit die gekoppeld moet worden met de ID in cellen waar deze groep in
        ''' voorkomt.
        ''' </summary>
        Public ReadOnly Property MovingItemID As Long
            Get
                Try
                    ' Without a mouse-down row the getter falls through to 0. A node key that does
                    ' not convert to Long is logged and also yields 0.
                    If Not m_RowMouseDownHierarchal Is Nothing Then Return CType(m_RowMouseDownHierarchal.m_Node.Key, Long)
                Catch ex As Exception
                    m_Portal.Trace.Log(ex, Me)
                    Return 0
                End Try
            End Get
        End Property

#End Region

    End Class

End Namespace
