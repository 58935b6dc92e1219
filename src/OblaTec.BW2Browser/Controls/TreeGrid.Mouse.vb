' Translates mouse input on the grid into header sizing and moving, sorting, expand and collapse,
' row selection, click-to-edit, link opening, context menus and drag and drop. OnMouseDown records
' what was hit and sets flags such as m_Sizing, m_OpenLink, m_SelectRowEnabled,
' m_RightClickRowEnabled and m_ShowHeaderContectMenu. OnMouseMove continues whichever gesture
' those flags describe, or otherwise updates the cursor and tooltips and may start a data drag.
' OnMouseUp completes the gesture, selecting the row and showing menus only then, and resets the
' flags. HeaderToColumns and HeaderToPool move a header between the pool and the active header
' lists, then rebuild the display while keeping the current row selected.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Forms
Imports System.ComponentModel
Imports System.Data
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms.Controls
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports BW2Global
Imports OblaTec.BW2Browser.Forms.MenuProvider
Imports OblaTec.BW2Browser.Controls.Controls
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements IScrollable, IFilterable, IUpdatableGridInfo

#Region "Grid Event"

    ''' <summary>
    ''' Acts only when the header comes from the pool; a header from any other source is ignored.
    ''' AfterHeader.Source names the target list, and AfterHeader.Header is the header to insert
    ''' after, or Nothing to append at the end.
    ''' </summary>
    Private Sub HeaderToColumns(ByVal Mhs As MoveHeaderStruct, ByVal AfterHeader As MoveHeaderStruct)
        Dim CurIDs As CurrentIDs
        If Mhs.Source = HeaderSources.Pool Then
            'remove it from the pool...
            m_PoolHeaders.Remove(Mhs.Header)
            'add it back to the column headers
            Select Case AfterHeader.Source
                Case HeaderSources.ColGC
                    If AfterHeader.Header Is Nothing Then
                        m_ColGCHeaders.Add(Mhs.Header)
                    Else
                        m_ColGCHeaders.InsertAfter(AfterHeader.Header, Mhs.Header)
                    End If
                Case HeaderSources.RowGC
                    If AfterHeader.Header Is Nothing Then
                        m_RowGCHeaders.Add(Mhs.Header)
                    Else
                        m_RowGCHeaders.InsertAfter(AfterHeader.Header, Mhs.Header)
                    End If
                ' The measures area holds at most one header. A new one takes the OLAP row group
                ' width, and any existing one is sent back to the pool at the default width.
                Case HeaderSources.Measures
                    Mhs.Header.SetWidth(m_OLAPRowGCWidth)
                    If m_MeasuresHeaders.Count <= 0 Then
                        m_MeasuresHeaders.Add(Mhs.Header)
                    Else
                        Dim TGH As TGHeader = m_MeasuresHeaders.Item(0)
                        TGH.SetWidth(TGHeader.m_DefaultWidth)
                        m_PoolHeaders.Add(TGH)
                        m_MeasuresHeaders.Remove(TGH)
                        m_MeasuresHeaders.Add(Mhs.Header)
                    End If
                Case HeaderSources.Columns
                    If AfterHeader.Header Is Nothing Then
                        m_ColumnHeaders.Add(Mhs.Header)
                    Else
                        m_ColumnHeaders.InsertAfter(AfterHeader.Header, Mhs.Header)
                    End If
                Case Else
            End Select
            ' m_AutosizeToDefault stays true only while the layout is rebuilt, and the Finally
            ' block clears it even if RefreshData or the rebuild throws.
            Try
                m_AutosizeToDefault = True
                If m_Style = StyleTypes.OLAP Then
                    'if cube then refresh data
                    RefreshData()
                Else
                    'if flat then don't do refresh data
                    'see if the column already exists
                    If m_Table.Columns(Mhs.Header.FieldName) Then
                        ' Flat style does not re-query. The current IDs are captured first, so
                        ' that SelectCurrentRow can restore the same row after SetNodes rebuilds
                        ' the row nodes.
                        CurIDs = GetCurrentIDs()
                        SetFieldIndices(False)
                        ' m_FilterLocal_Changed is cleared before ApplyTableFilters runs, so the
                        ' table filters are reapplied to the rebuilt field indices.
                        If HasTableFilters() Then
                            m_FilterLocal_Changed = False
                            ApplyTableFilters()
                        End If
                        SetNodes(True)
                        SelectCurrentRow(CurIDs)
                        ' The resize pass recomputes the header rectangles and scroll bars for the
                        ' new column set. ScrollToSelection then runs only when the restored row
                        ' would be off screen.
                        OnResize(Position, Size)
                        If Not SelectionVisible() Then ScrollToSelection()
                        InvalidateDisplay()
                    Else
                        'if the column does not exist then refresh data
                        RefreshData()
                    End If
                End If
            Finally
                m_AutosizeToDefault = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes the header from its current list and returns it to the pool. Sources with no list
    ''' here, such as Pool, Rows or None, exit without changing anything. Pass DoRefresh False to
    ''' move several headers and rebuild the display only once afterwards.
    ''' </summary>
    Private Sub HeaderToPool(ByVal Mhs As MoveHeaderStruct, Optional ByVal DoRefresh As Boolean = True)
        Dim CurIDs As CurrentIDs
        Select Case Mhs.Source
            Case HeaderSources.ColGC : m_ColGCHeaders.Remove(Mhs.Header)
            Case HeaderSources.RowGC : m_RowGCHeaders.Remove(Mhs.Header)
            Case HeaderSources.Measures : m_MeasuresHeaders.Remove(Mhs.Header)
            Case HeaderSources.Columns : m_ColumnHeaders.Remove(Mhs.Header)
            Case Else : Exit Sub
        End Select
        'add it to the pool
        Mhs.Header.SetWidth(TGHeader.m_DefaultWidth)
        Mhs.Header.m_SortIndex = 0
        Mhs.Header.m_SortDesc = False
        m_PoolHeaders.Add(Mhs.Header)
        Try
            m_AutosizeToDefault = True
            If DoRefresh Then
                If m_Style = StyleTypes.OLAP Then
                    'if cube then refresh data
                    RefreshData()
                Else
                    'if flat then don't do refresh data
                    CurIDs = GetCurrentIDs()
                    If HasTableFilters() Then
                        m_FilterLocal_Changed = False
                        ApplyTableFilters()
                    End If
                    SetNodes(True)
                    SelectCurrentRow(CurIDs)
                    OnResize(Position, Size)
                    If Not SelectionVisible() Then ScrollToSelection()
                    InvalidateDisplay()
                End If
            End If
        Finally
            m_AutosizeToDefault = False
        End Try
    End Sub

    ''' <summary>
    ''' Called from OnMouseMove while m_Sizing is set, with X being the mouse position. The new
    ''' width is X minus a left edge. That edge is normally the left side of the header being sized.
    ''' In OLAP, headers in the measures, visible rows or row group lists, or the whole row area
    ''' when m_SizeOLAPRows is set and no header is given, are instead measured from m_LeftBorder
    ''' and resize every OLAP row header together.
    ''' </summary>
    Private Sub SizingHeaders(ByVal X As Integer)
        Dim AutosizeColumn As Boolean = False
        Dim MinEdge As Integer, W As Integer, MW As Integer
        If m_Style = StyleTypes.OLAP Then
            AutosizeColumn = m_SizeOLAPRows
            If m_SizeHeader IsNot Nothing Then
                AutosizeColumn = (m_SizeHeader.m_Headers Is m_MeasuresHeaders)
                If Not AutosizeColumn Then AutosizeColumn = (m_SizeHeader.m_Headers Is m_VisibleRowsHeaders)
                If Not AutosizeColumn Then AutosizeColumn = (m_SizeHeader.m_Headers Is m_RowGCHeaders)
            End If
        End If
        MinEdge = m_LeftBorder
        If m_SizeHeader IsNot Nothing Then
            ' Example: a header whose left edge is 100, dragged to X = 150, gets w = 50. That
            ' value is then raised to TGHeader.m_DefaultMinimumWidth if it is below it.
            If m_Style <> StyleTypes.OLAP OrElse Not AutosizeColumn Then MinEdge = m_SizeHeader.m_Rect.Left
        End If
        w = X - MinEdge
        If w < TGHeader.m_DefaultMinimumWidth Then w = TGHeader.m_DefaultMinimumWidth
        If m_Style = StyleTypes.OLAP Then
            Dim Changed As Boolean = False
            ' Shared OLAP row header width is held between TGHeader.m_DefaultWidth and 10 pixels
            ' less than the control width. Any manual change switches the autosize button to its
            ' customized state.
            If AutosizeColumn Then
                If m_SizeHeader Is Nothing OrElse m_SizeHeader.GetWidth <> w Then
                    If w < TGHeader.m_DefaultWidth Then w = TGHeader.m_DefaultWidth
                    If w > Size.Width - 10 Then w = Size.Width - 10
                    UpdateOLAPRowsHeadersWidth(w)
                    UpdateAutosizeButton(AutosizeOLAPColumns.ToCustomized)
                    Changed = True
                End If
            ElseIf m_SizeHeader IsNot Nothing Then
                ' Other OLAP columns store their width on the column node, through
                ' m_ColNodes.SetSize on the header's node index.
                If m_SizeHeader.m_Node.Size <> w Then
                    m_ColNodes.SetSize(m_SizeHeader.m_Node.Index, w)
                    Changed = True
                End If
                UpdateOLAPColumnWidths()
                UpdateAutosizeButton(AutosizeOLAPColumns.ToCustomized)
            End If
            ' The full arrange cascade runs only when a width actually changed, which avoids a
            ' relayout on every mouse move that lands on the same width.
            If Changed Then
                Arrange()
                CalcScrollBars()
                ArrangeScrollBars()
                ArrangeRowGC()
                If m_Style = StyleTypes.OLAP Then
                    ArrangeColGC()
                    ArrangeMeasures()
                End If
                If ShowNormalGridContent() Then
                    ArrangeColumns()
                    ArrangeRows()
                End If
                MoveChildControls()
                InvalidateDisplay()
                UpdateDisplay()
            End If
        Else
            ' This branch reads m_SizeHeader without a null check, so a sizing drag outside OLAP
            ' depends on m_SizeHeader having been set when sizing began.
            Dim TotWidth As Integer = 0
            ' With AutosizeColumns on, the width is capped by GetMaxWidth(MinEdge) and compared
            ' against the relative width rather than the stored one.
            If AutosizeColumns Then
                MW = m_SizeHeader.GetMaxWidth(MinEdge)
                If w > MW Then w = MW
                TotWidth = m_SizeHeader.GetWidthRelative
            Else
                TotWidth = m_SizeHeader.GetWidth
            End If
            If w <> TotWidth Then
                m_SizeHeader.SetWidth(w)
                ' Resizing can show or hide the horizontal scroll bar. That changes the height
                ' available for rows, so the vertical scroll bar and the layout are recalculated
                ' only in that case.
                Dim MAsort As Boolean = m_ScrollH.Visible
                CalcScrollHorizontal()
                If MAsort <> m_ScrollH.Visible Then
                    CalcScrollVertical()
                    Arrange()
                    ArrangeScrollBars()
                End If
                If ShowNormalGridContent() Then ArrangeColumns()
                MoveChildControls()
                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the DataLink of the selectable data row under the point, or -1. The result is -1
    ''' outside m_DataRect, in OLAP style, on group band rows in non-hierarchical styles, on Outlook
    ''' level 1 rows, and on hierarchical rows that IsRowSelectable rejects.
    ''' </summary>
    Private Function GetRowIndexUnderMouse(ByVal x As Integer, _
                                         ByVal y As Integer) As Integer
        Dim Index As Integer = -1
        If m_DataRect.Contains(x, y) Then
            If m_Style = StyleTypes.OLAP Then
            Else
                Dim TGH As TGHeader
                For I As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                    If m_VisibleRowsHeaders.Item(i).m_Rect.Contains(x, y) Then
                        TGH = m_VisibleRowsHeaders.Item(i)
                        ' A non-empty node Key marks a group band row. In hierarchical style every
                        ' row is a real data row, so the Key is not checked there.
                        If TGH.m_Node.Key = "" OrElse m_Style = StyleTypes.Hierarchical Then
                            Dim CanSel As Boolean = True
                            Dim IsOutlookLevel1 As Boolean = IsOutlookStyle() AndAlso TGH.m_Node.Level = 1
                            If m_Style = StyleTypes.Hierarchical Then
                                CanSel = IsRowSelectable(TGH.m_Node.DataLink)
                            End If
                            If IsOutlookLevel1 OrElse Not CanSel Then Exit For
                            ' The row header's m_FieldIndex is used as the position in m_RowNodes,
                            ' and that node's DataLink is the row index returned.
                            Index = m_RowNodes.Item(TGH.m_FieldIndex).DataLink
                        Else
                            'Not selectable
                            '"In navigation rows, the row itself is not actually a row, but a paging indicator that should not be selectable"
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
        Return Index
    End Function

#End Region

#Region "Mouse Events"

    ''' <summary>
    ''' Mouse input is handled only while the control is active and able to take focus. Work here
    ''' mostly records state. Selection is completed and context menus are shown in OnMouseUp, and
    ''' drags are carried on in OnMouseMove.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As MouseButtons)
        Dim ClickedMHS As MoveHeaderStruct
        Dim ClickedHeader As TGHeader = Nothing
        Dim ClickedRowHeader As TGHeader = Nothing
        If m_Active AndAlso m_LastCanReceiveFocus Then
            m_MouseDownPosition = New Point(x, y)
            'clear DragStartAsked
            m_DragStartAsked = Not System.Windows.Forms.Control.MouseButtons = Windows.Forms.MouseButtons.Left
            m_KeyPressedNodeIndex = -1
            m_KeyPressedRowHeader = Nothing
            m_SelectedRowHeader = Nothing
            m_OpenLink = False
            ' The press time is kept in m_EditClickTime for the edit logic.
            m_EditClickTime = Microsoft.VisualBasic.DateAndTime.Timer

            Dim MHS As MoveHeaderStruct = GetHeaderStructAtCoord(x, y)
            Dim IsSizingHeader As Boolean = False
            If MHS.Header IsNot Nothing Then
                ' The zone is a 16 pixel strip ending m_SizeRegion pixels before the header's
                ' right edge. Example: Right = 200 and m_SizeRegion = 4 give 180 < x < 196. For a
                ' header starting at X = 170 with width 30, the left-half check below narrows this
                ' to 185 < x < 196.
                IsSizingHeader = (x > MHS.Header.m_Rect.Right - m_SizeRegion - 16 AndAlso x < MHS.Header.m_Rect.Right - m_SizeRegion)
                ' Here the sizing is more user-friendly: we want to reduce the size of the sizing area,
                ' mainly the one at the left of the header, because it blocks the sorting of the column.
                ' When left dragging on the left part of the header, it will move the header instead of
                ' resizing the header on its left.
                ' When in autosize mode, we don't allow dragging column's right side unless we effectively
                ' Drag on the right side. Then, the following code is taking care of that.
                If IsSizingHeader Then
                    Dim MWidth As Integer = 0
                    ' Autosized flat columns are judged by their relative width, because that is
                    ' the width they are actually drawn at.
                    If AutosizeColumns AndAlso m_Style <> StyleTypes.OLAP AndAlso MHS.Source = HeaderSources.Columns Then
                        MWidth = CInt(MHS.Header.GetWidthRelative / 2)
                    Else
                        MWidth = CInt(MHS.Header.GetWidth / 2)
                    End If
                    If x <= MHS.Header.m_Rect.X + MWidth Then
                        IsSizingHeader = False
                    End If
                End If
            End If

            ' m_SizeEnabled is cleared here because m_Sizing now carries the gesture until
            ' OnMouseUp.
            If m_SizeEnabled AndAlso Buttons = Windows.Forms.MouseButtons.Left Then
                m_Sizing = True
                m_SizeEnabled = False
            ElseIf MHS.Header IsNot Nothing Then
                ' The clicked header is made fully visible first, so that later rectangle tests
                ' and a header move start from its on-screen position.
                AssertColumnVisible(MHS.Header)
                If (MHS.Source = HeaderSources.RowGC OrElse MHS.Source = HeaderSources.ColGC OrElse MHS.Source = HeaderSources.Columns OrElse MHS.Source = HeaderSources.Rows) AndAlso SortEnabled Then
                    ' In sortable areas, a press inside the narrowed strip computed above goes to
                    ' SetSortHeader with the button and LocalSortEnabled. A right press elsewhere
                    ' records the header for the header context menu.
                    If IsSizingHeader Then
                        SetSortHeader(MHS, Buttons, LocalSortEnabled)
                    ElseIf Buttons = Windows.Forms.MouseButtons.Right Then
                        ClickedMHS = MHS
                    End If
                    ' In OLAP, a left click on a column or row header that has child nodes toggles
                    ' it and ends the handler, so the click never starts a header move.
                    If m_Style = StyleTypes.OLAP AndAlso Buttons = Windows.Forms.MouseButtons.Left Then
                        If MHS.Source = HeaderSources.Columns AndAlso MHS.Header.m_Node.ChildCount > 0 Then
                            SetExpandCollapse(m_ColNodes, MHS.Header.m_Node, False)
                            Refresh()
                            Exit Sub
                        ElseIf MHS.Source = HeaderSources.Rows AndAlso MHS.Header.m_Node.ChildCount > 0 Then
                            SetExpandCollapse(m_RowNodes, MHS.Header.m_Node, True)
                            Refresh()
                            Exit Sub
                        End If
                    End If
                ElseIf Buttons = Windows.Forms.MouseButtons.Right Then
                    ClickedMHS = MHS
                End If
                ' A left press on a header starts a header move, except on OLAP column and row
                ' headers and on internal columns. MovingHeaders and StopMoving then carry the
                ' move through.
                If Buttons = Windows.Forms.MouseButtons.Left AndAlso ((m_Style <> StyleTypes.OLAP) OrElse (MHS.Source <> HeaderSources.Columns AndAlso MHS.Source <> HeaderSources.Rows)) Then
                    If Not IsInternalColumn(MHS.Header.FieldName) Then
                        StartMoving(MHS, x, y)
                    End If
                End If
            ElseIf m_DataRect.Contains(x, y) AndAlso ShowNormalGridContent() Then
                ' A press that follows a rejected edit value is swallowed once, so the user's
                ' click does not also change the selection.
                If m_WasInvalidEditValue Then
                    m_WasInvalidEditValue = False
                    Exit Sub
                End If
                If m_Style <> StyleTypes.OLAP Then
                    Dim Refr As Boolean = False

                    For I As Integer = 0 To m_VisibleRowsHeaders.Count - 1
                        If m_VisibleRowsHeaders.Item(i).m_Rect.Contains(x, y) Then
                            ClickedRowHeader = m_VisibleRowsHeaders.Item(i)
                            ' Group band row: a left click toggles expand or collapse. A right
                            ' click selects the row group header for that level for the context
                            ' menu. Example: a level 2 band maps to m_RowGCHeaders.Item(1).
                            If ClickedRowHeader.m_Node.Key <> "" AndAlso m_Style <> StyleTypes.Hierarchical Then
                                'click is in Black band
                                If Buttons = Windows.Forms.MouseButtons.Left Then
                                    SetExpandCollapse(m_RowNodes, ClickedRowHeader.m_Node, True)
                                    Refr = True
                                ElseIf Buttons = Windows.Forms.MouseButtons.Right Then
                                    ClickedMHS.Source = HeaderSources.RowGC
                                    ClickedMHS.Header = m_RowGCHeaders.Item(ClickedRowHeader.m_Node.Level - 1)
                                    m_SelectedRowHeader = ClickedRowHeader

                                End If
                                Exit For
                            Else
                                Dim CanSel As Boolean = True
                                Dim IsOutlookLevel1 As Boolean = IsOutlookStyle() AndAlso ClickedRowHeader.m_Node.Level = 1
                                If m_Style = StyleTypes.Hierarchical Then
                                    If Buttons = Windows.Forms.MouseButtons.Right Then m_SelectedRowHeader = ClickedRowHeader
                                    ' The pressed row and the offset of the pointer inside it are
                                    ' remembered, so that OnMouseMove can start and draw a
                                    ' hierarchical row drag from the same grab point.
                                    m_RowMouseDownHierarchal = ClickedRowHeader
                                    m_MoveOffset = New Point(x - m_RowMouseDownHierarchal.m_Rect.Left, y - m_RowMouseDownHierarchal.m_Rect.Top)
                                    CanSel = IsRowSelectable(ClickedRowHeader.m_Node.DataLink)

                                    'see if the user clicked on a node
                                    Dim RowIndentWithSpace As Integer = GetRowIndention(ClickedRowHeader.m_Node.Level)
                                    Dim PrevRowIndentWithSpace As Integer = GetRowIndention(ClickedRowHeader.m_Node.Level - 1)
                                    Dim UsesSpace As Boolean = m_DrawingStyle = DrawingStyleTypes.OutlookAndHierarchy OrElse _
                                     m_DrawingStyle = DrawingStyleTypes.OutlookAndHierarchy
                                    For II As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                                        If x > m_VisibleColumnsHeaders.Item(II).m_Rect.Left AndAlso _
                                         x < m_VisibleColumnsHeaders.Item(II).m_Rect.Right OrElse _
                                         IsOutlookLevel1 Then
                                            Dim TGH As TGHeader = m_VisibleColumnsHeaders.Item(II)
                                            If IsOutlookLevel1 Then
                                                ClickedHeader = Nothing
                                            Else
                                                ClickedHeader = TGH
                                            End If
                                            ' if clicking the space
                                            If (x > TGH.m_Rect.Left + PrevRowIndentWithSpace AndAlso _
                                    x < TGH.m_Rect.Left + RowIndentWithSpace AndAlso _
                                    UsesSpace) OrElse IsOutlookLevel1 OrElse Not CanSel Then
                                                ' Only the indented column, or an Outlook level 1
                                                ' row, toggles expansion, and only on a left click
                                                ' on a node with children. The row is then not
                                                ' selected and no cell becomes current.
                                                If TGH.m_Indent OrElse IsOutlookLevel1 Then
                                                    'only expand/contract if clicked over row header column
                                                    If ClickedRowHeader.m_Node.ChildCount > 0 AndAlso _
                                                     Buttons = Windows.Forms.MouseButtons.Left Then
                                                        CanSel = False
                                                        ClickedHeader = Nothing
                                                        SetExpandCollapse(m_RowNodes, ClickedRowHeader.m_Node, True)
                                                    End If
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    Next
                                ElseIf m_Style = StyleTypes.Normal Then
                                    For II As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                                        If x > m_VisibleColumnsHeaders.Item(II).m_Rect.Left AndAlso x < m_VisibleColumnsHeaders.Item(II).m_Rect.Right Then
                                            ClickedHeader = m_VisibleColumnsHeaders.Item(II)
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not IsOutlookLevel1 Then
                                    If CanSel Then
                                        Dim ID As Integer = m_RowNodes.Item(ClickedRowHeader.m_FieldIndex).DataLink
                                        'multi-select
                                        If Not FormHost.ControlPressed AndAlso Not FormHost.ShiftPressed Then
                                            If Buttons <> Windows.Forms.MouseButtons.Right OrElse _
                                             Not m_Table.Rows.Selected(ID) Then
                                                m_RememberedSelectedIDs.Clear()
                                            End If
                                        End If
                                        SelectCurrentRow(ID, FormHost.ShiftPressed, FormHost.ControlPressed, Buttons = Windows.Forms.MouseButtons.Right, False)
                                        ' m_SelectRowEnabled defers the final SelectItem call to
                                        ' OnMouseUp, so that a press followed by a drag does not
                                        ' change the committed selection.
                                        m_SelectRowEnabled = True
                                    End If
                                End If
                                Refr = True
                                'handle clicking on a link
                                If m_LinkEnabled AndAlso Not m_LinkValue = "" AndAlso Buttons = Windows.Forms.MouseButtons.Left Then
                                    If Not (FormHost.ControlPressed OrElse FormHost.ShiftPressed) Then
                                        m_OpenLink = True
                                    End If
                                End If
                                Exit For
                            End If
                        End If
                    Next
                    ' Right presses in the data area let OnMouseUp show the row context menu,
                    ' provided no header was selected.
                    If Buttons = Windows.Forms.MouseButtons.Right Then m_RightClickRowEnabled = True
                    If Refr Then
                        Refresh()
                    End If
                End If
            End If
            If ShowNormalGridContent() Then
                ' Moving to a different row closes any open cell editor. When no Shift or Ctrl
                ' multi-selection is in progress, the current row is committed first.
                If m_EditBItem IsNot Nothing Then
                    If m_CellRow Is Nothing OrElse m_Table.CurrentRowIndex <> m_CellRow.m_Node.DataLink Then
                        If Not (MultiSelect AndAlso (FormHost.ShiftPressed OrElse FormHost.ControlPressed)) Then SelectItem(m_Table.CurrentRowIndex)
                        CloseEditBItem()
                    End If
                End If
                ' m_CellRow and m_CellHeader become the clicked cell, or Nothing when the press
                ' was outside the data rows, and they are what click-to-edit and OpenLink use.
                If ClickedRowHeader IsNot m_CellRow Then
                    m_CellRow = ClickedRowHeader
                End If
                If ClickedHeader IsNot m_CellHeader Then
                    m_CellHeader = ClickedHeader
                End If
            End If
            ' ClickedMHS stays at its default unless a header was right-clicked, so a left press
            ' or a data click clears m_SelectedHeader.
            If ClickedMHS.Header IsNot m_SelectedHeader.Header OrElse (ClickedMHS.Header Is Nothing AndAlso ClickedMHS.Source <> m_SelectedHeader.Source) Then
                m_SelectedHeader = ClickedMHS
            End If
            If Not IsSizingHeader Then
                ' The header menu flag is set here but the menu opens in OnMouseUp. In OLAP a
                ' right click on an empty group area still opens it, with the area set as the
                ' source.
                m_ShowHeaderContectMenu = (((m_Style <> StyleTypes.OLAP) AndAlso (m_SelectedHeader.Header IsNot Nothing)) AndAlso (m_SelectedHeader.Source <> HeaderSources.None))
                If Not m_ShowHeaderContectMenu Then
                    If (m_Style = StyleTypes.OLAP) AndAlso (Buttons = Windows.Forms.MouseButtons.Right) AndAlso m_ColGCRect.Contains(x, y) Then
                        m_SelectedHeader.Source = HeaderSources.ColGC
                        m_ShowHeaderContectMenu = True
                    ElseIf (m_Style = StyleTypes.OLAP) AndAlso (Buttons = Windows.Forms.MouseButtons.Right) AndAlso m_RowGCRect.Contains(x, y) Then
                        m_SelectedHeader.Source = HeaderSources.RowGC
                        m_ShowHeaderContectMenu = True
                    ElseIf (m_Style = StyleTypes.OLAP) AndAlso (Buttons = Windows.Forms.MouseButtons.Right) AndAlso m_MeasuresGCRect.Contains(x, y) Then
                        m_SelectedHeader.Source = HeaderSources.Measures
                        m_ShowHeaderContectMenu = True
                    ElseIf (m_Style <> StyleTypes.OLAP) AndAlso (Buttons = Windows.Forms.MouseButtons.Right) AndAlso m_ShowHeaders AndAlso m_HeadersRect.Contains(x, y) Then
                        m_SelectedHeader.Source = HeaderSources.Columns
                        m_ShowHeaderContectMenu = True
                    End If
                End If
            End If
            ' Click-to-edit runs only for a plain left click on a non-read-only cell with no open
            ' editor and no pending link. The column must be a plain field, meaning its
            ' Translation has no backslash, and not grid-specific, and the current row must be in
            ' range.
            If ShowNormalGridContent() AndAlso Not m_Editing AndAlso Buttons = Windows.Forms.MouseButtons.Left AndAlso Not m_OpenLink AndAlso Enabled Then
                'If editing is enabled, check the edit style
                'if by click then edit, else select
                Dim DoEditItem As Boolean = EditEnabled AndAlso (m_EditStyle = EditStyleTypes.ClickEdit)
                Dim EditbItemClickable As Boolean = (m_CellRow IsNot Nothing) AndAlso (m_CellHeader IsNot Nothing) AndAlso (Not m_CellHeader.ReadOnly)
                Dim EditbItemIsColumnField As Boolean = (m_CellHeader IsNot Nothing) AndAlso (InStr(m_CellHeader.Translation, "\") <= 0)
                Dim EditbItemIsGridSpecificColumn As Boolean = EditbItemClickable AndAlso IsGridSpecificColumn(m_CellHeader.FieldName)
                If DoEditItem Then
                    If EditbItemClickable Then
                        If EditbItemIsColumnField AndAlso (Not EditbItemIsGridSpecificColumn) Then
                            If m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount Then
                                Dim NewValue As Object = Nothing
                                Try
                                    NewValue = Nothing
                                Catch
                                    Exit Sub
                                End Try
                                ' m_ClickedX is stored before StartEdit so the editor can use the
                                ' click position.
                                m_ClickedX = X
                                StartEdit(False, False, NewValue, False)
                                If m_EditProp IsNot Nothing Then
                                    ' GetDirectClickNewValue may supply a value implied by where
                                    ' the cell was clicked. It is applied to the new editor at
                                    ' once, and a failure to assign it is ignored, leaving the
                                    ' editor open.
                                    Dim SetValue As Object = GetDirectClickNewValue(x, y)
                                    If SetValue IsNot Nothing Then
                                        Try
                                            m_EditProp.Value = SetValue
                                        Catch

                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only one gesture is handled per move, in priority order: header move, header sizing,
    ''' hierarchical row drag in progress, pending hierarchical drag, and otherwise hover feedback
    ''' and data drag start.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
        If m_LastCanReceiveFocus Then
            If m_Moving Then
                MovingHeaders(x, y)
            ElseIf m_Sizing Then
                SizingHeaders(x)
            ElseIf ShowNormalGridContent() AndAlso (m_Style = StyleTypes.Hierarchical) AndAlso m_MoveRowHierarchal Then
                Dim TopLeft As Point = New Point(x - m_MoveOffset.X, y - m_MoveOffset.Y)
                MovingHierarchicalRow(x, TopLeft)
                ' Auto-scrolling is considered only when the vertical scroll bar can move. Within
                ' one row height of the bottom of the control it scrolls down, within one row
                ' height below the top of the data area it scrolls up, and elsewhere the timer is
                ' stopped.
                If m_MoveRowDest IsNot Nothing AndAlso ((m_ScrollV.Value < m_ScrollV.Max) OrElse (m_ScrollV.Value > 0)) Then
                    Dim NodeHeight As Integer = m_MoveRowDest.m_Rect.Height
                    If y > Size.Height - NodeHeight Then
                        m_ToScrollDown = True
                        If Not m_AutoScrolling.Enabled Then m_AutoScrolling.Enabled = True
                    ElseIf y < m_DataRect.Y + NodeHeight Then
                        m_ToScrollDown = False
                        If Not m_AutoScrolling.Enabled Then m_AutoScrolling.Enabled = True
                    ElseIf m_AutoScrolling.Enabled Then
                        m_AutoScrolling.Enabled = False
                    End If
                End If
            ElseIf ShowNormalGridContent() AndAlso (m_Style = StyleTypes.Hierarchical) AndAlso m_RowMouseDownHierarchal IsNot Nothing AndAlso DoActionsOnHierarchy(False) Then
                ' A hierarchical row drag begins once the pointer leaves the row pressed in
                ' OnMouseDown, and only if DoActionsOnHierarchy allows it.
                If Not m_RowMouseDownHierarchal.m_Rect.Contains(x, y) Then StartMovingHierarchicalRow()
            Else
                ' Resetting the cursor also clears m_SizeEnabled, so a later press starts sizing
                ' only if the hover handlers below enable it again.
                If Not (Cursor Is Cursors.Default) Then
                    Cursor = Cursors.Default
                    m_SizeEnabled = False
                End If
                If m_PoolRect.Contains(x, y) Then
                    SetTooltip(GetHeaderAtCoord(m_PoolHeaders, x, y), False)
                ElseIf m_Style = StyleTypes.OLAP Then
                    If m_MeasuresGCRect.Contains(x, y) Then
                        SetCursorAndTooltip(m_MeasuresHeaders, x, y, True)
                    ElseIf m_RowGCRect.Contains(x, y) Then
                        SetCursorAndTooltip(m_RowGCHeaders, x, y, False)
                    ElseIf m_TreeColRect.Contains(x, y) Then
                        SetCursorAndTooltip(m_VisibleRowsHeaders, x, y, False)
                    ElseIf m_ColGCRect.Contains(x, y) Then
                        SetTooltip(GetHeaderAtCoord(m_ColGCHeaders, x, y), False)
                    ElseIf m_ShowHeaders AndAlso m_HeadersRect.Contains(x, y) AndAlso ShowNormalGridContent() Then
                        SetCursorAndTooltipOLAPColumn(x, y)
                    ElseIf ShowNormalGridContent() Then
                        SetCursorAndTooltipForData(x, y)
                    End If
                Else
                    If m_RowGCRect.Contains(x, y) Then
                        SetTooltip(GetHeaderAtCoord(m_RowGCHeaders, x, y), False)
                    ElseIf m_ShowHeaders AndAlso m_HeadersRect.Contains(x, y) Then
                        SetCursorAndTooltip(m_VisibleColumnsHeaders, x, y, False)
                    Else
                        ' A data drag is attempted at most once per press, after the pointer has
                        ' moved more than 2 pixels. Example: dx = 2 and dy = 0 give 4, which does
                        ' not start it, while dx = 2 and dy = 1 give 5, which does.
                        If Not m_DragStartAsked Then
                            If System.Windows.Forms.Control.MouseButtons = Windows.Forms.MouseButtons.Left Then
                                Dim DX As Integer = Math.Abs(m_MouseDownPosition.X - x)
                                Dim DY As Integer = Math.Abs(m_MouseDownPosition.Y - y)
                                If DX * DX + DY * DY > 4 Then
                                    m_DragStartAsked = True
                                    m_DragStarted = StartDragData(x, y)
                                End If
                            End If
                        ElseIf System.Windows.Forms.Control.MouseButtons <> Windows.Forms.MouseButtons.Left Then
                            m_DragStarted = False
                        End If
                        If Not m_DragStarted Then
                            SetCursorAndTooltipForData(x, y)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the drag payload from the selected IDs and their parent selection values, lets
    ''' container handlers adjust or cancel it through SystemQueryDragStart, and returns True only
    ''' when a drag was actually started.
    ''' </summary>
    Private Function StartDragData(ByVal x As Integer, ByVal y As Integer) As Boolean
        If IsWithinDataRectangle(x, y) Then
            Dim event_SystemQueryDragStart As New SystemQueryDragStart()
            event_SystemQueryDragStart.DragSourceControl = Me
            event_SystemQueryDragStart.DragSourcePosition = New Point(x, y)
            Dim customData As System.Windows.Forms.DataObject = Nothing
            Dim ParentFileSelectionBoids As Int64() = Nothing
            Dim value As Int64() = GetSelectedIDs(ParentFileSelectionBoids)
            Dim dragDropData As New DragDropData(value, ParentFileSelectionBoids)
            ' For document grids, each selected ID is looked up by Document_ID and described as a
            ' file, so the drop target receives file data. ParentFileSelectionBoids is indexed in
            ' parallel with the ID array.
            If IsGridShowingDocuments() Then
                Dim selItems(value.GetUpperBound(0)) As PortalDocumentDataObject.SelectedItem
                For idx As Integer = 0 To value.GetUpperBound(0)
                    Dim pfil As TreeGrid = Me
                    Dim document_index As Integer = pfil.InnerTable.GetRowIndex(value(idx), "Document_ID")
                    ' Archived documents and documents larger than 20 MB (20971520 bytes) cancel
                    ' the whole drag. The user is informed and a BW2CancelledException propagates
                    ' out of the mouse move. Since m_DragStartAsked is already set, no retry
                    ' happens until the next press.
                    If CBool(pfil.InnerTable.GetValue(document_index, "Document_IsArchived")) Then
                        Container.BusinessItem.ShowInformation(Of IInteractive)("DocumentDragDrop.Archived", "Prime", True, Nothing)
                        Throw New BW2CancelledException("Archived documents do not support drag & drop", Nothing)
                    End If
                    Dim fsize As Integer = CInt(pfil.InnerTable.GetValue(document_index, "Document_Size"))
                    If fsize > 20971520 Then
                        Container.BusinessItem.ShowInformation(Of IInteractive)("DocumentDragDrop.MaximumSize", "Prime", True, Nothing)
                        Throw New BW2CancelledException("Documents over 20 MB do not support drag & drop", Nothing)
                    End If
                    selItems(idx) = New PortalDocumentDataObject.SelectedItem()
                    selItems(idx).FileName = CStr(pfil.InnerTable.GetValue(document_index, "Document_DisplayName"))
                    selItems(idx).FileSize = fsize
                    selItems(idx).PortalFileId = value(idx)
                    selItems(idx).PortalFileBoid = ParentFileSelectionBoids(idx)
                    selItems(idx).WriteTime = CDate(pfil.InnerTable.GetValue(document_index, "Document_Modification_Date"))
                Next
                customData = New PortalDocumentDataObject(selItems, Portal.CurrentInstance.GUID)
                ' FileGroupDescriptorW, FileContents and Performed DropEffect are the standard
                ' Windows shell clipboard formats for dragging virtual files. They are registered
                ' here with no data.
                customData.SetData("FileGroupDescriptorW", Nothing)
                customData.SetData("FileContents", Nothing)
                customData.SetData("Performed DropEffect", Nothing)
            End If
            If customData Is Nothing Then
                customData = New System.Windows.Forms.DataObject()
            End If
            ' The selection and the source control are also stored under formats keyed by the
            ' current portal instance GUID, so a drop target can recognise drags from the same
            ' instance.
            customData.SetData("CYRIVO." & Portal.CurrentInstance.GUID & ".GridSelection", dragDropData)
            customData.SetData("CYRIVO." & Portal.CurrentInstance.GUID & ".Control", Me)
            event_SystemQueryDragStart.DragData = customData
            Container.RaiseControlEvent(Me, event_SystemQueryDragStart)
            ' A handler can cancel the drag by setting DragData to Nothing.
            If event_SystemQueryDragStart.DragData IsNot Nothing Then
                Container.StartDragDrop(Me, event_SystemQueryDragStart.DragData)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' m_DragStartAsked is set first on every release, so no drag attempt can carry over into moves
    ''' made without a new press.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
        'reset dragstartasked
        m_DragStartAsked = True
        If m_LastCanReceiveFocus Then
            ' Completes only the gesture that OnMouseDown or OnMouseMove started, in the same
            ' priority order as the flags were set.
            If m_Sizing Then
                m_Sizing = False
                Cursor = Cursors.Default
            ElseIf m_OpenLink Then
                m_OpenLink = False
                OpenLink(m_LinkValue, m_CellHeader)
            ElseIf m_Moving Then
                StopMoving()
            ElseIf (m_Style = StyleTypes.Hierarchical AndAlso m_MoveRowHierarchal) Then
                ' The drop is discarded if the row was dragged outside the control, or if Ctrl is
                ' held while the toolbar has no indent/outdent item.
                If m_HierarchicalRowMovedOutOfControl OrElse (Not m_TB_AddedItems.Contains("indent/outdent") AndAlso FormHost.ControlPressed) Then
                    DiscardMovingHierarchicalRow()
                Else
                    DropHierarchicalRow()
                End If
            End If
            m_HierarchicalRowMovedOutOfControl = False
            m_RowMouseDownHierarchal = Nothing
            'make sure we don't unselect when we drag
            If ShowNormalGridContent() Then
                ' The selection deferred from OnMouseDown is committed here, after any drag has
                ' had a chance to take over.
                If m_SelectRowEnabled AndAlso m_Active Then
                    SelectItem(m_Table.CurrentRowIndex)
                    m_SelectRowEnabled = False
                End If
                ' The row context menu appears only for a right press in the data area that left
                ' no header selected. The header menu comes next, from the flag set in
                ' OnMouseDown.
                If m_RightClickRowEnabled AndAlso m_SelectedHeader.Source = HeaderSources.None Then
                    ShowContextMenu()
                End If
            End If
            m_RightClickRowEnabled = False
            If m_ShowHeaderContectMenu Then
                m_ShowHeaderContectMenu = False
                ShowHeaderContextMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-entering clears the out-of-control flag, so a hierarchical row brought back over the grid
    ''' can be dropped normally.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter()
        m_HierarchicalRowMovedOutOfControl = False
    End Sub


    ''' <summary>
    ''' Leaving clears hover tooltip state and marks any hierarchical row drag as outside the
    ''' control, so OnMouseUp discards it.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave()
        Cursor = Cursors.Arrow
        m_TooltipColumn = Nothing
        m_TooltipRow = Nothing
        m_TooltipPart = TGHeader.Part.Normal
        m_HierarchicalRowMovedOutOfControl = True
    End Sub

#End Region


End Class
End Namespace
