' Turns mouse double-clicks and keystrokes on the tree grid into row selection, expand and
' collapse, cell editing, hotkey actions and the "OpenItem" menu action, and moves column headers
' between the grid's layout areas. Key handling is split into two phases: OnKeyDown resets
' m_HandledKeyDown, may stop early, and otherwise matches hotkeys; OnKeyUp returns True at once
' when that flag is set, and only otherwise performs the key's own action. Double-click and Enter
' run the same chain: a DoubleClickRow control event through the container, then RowDoubleClick,
' then the open action, with each step able to stop the rest. Data refreshes are bracketed by
' RefreshingData and AfterRefreshingData control events, which let the container supply the table.
Imports System.ComponentModel
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Components
Imports OblaTec.BW2Browser.Components.Administration
Imports OblaTec.BW2Browser.Controls.Grid.TGRows
Imports OblaTec.BW2Browser.Controls.ToolBar
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Templates
Imports OblaTec.BW2Global.Constants.BW2
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.DesignObjects
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser.Tools.Syntax
Imports OblaTec.BW2Browser.Components.DesignObjects
Imports OblaTec.BW2Browser.Windows


Namespace Controls

  Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements Forms.IScrollable, IFilterable
    Implements IUpdatableGridInfo


#Region "Events"

    ''' <summary>
    ''' Routes a double-click at x,y through the grid's own hit tests and guards, so the caller gets
    ''' the same behaviour as a click on the grid.
    ''' </summary>
    Friend Sub ChildDoubleClick(ByVal x As Int32, ByVal y As Int32)
      OnDoubleClick(x, y)
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal x As System.Int32, ByVal y As System.Int32)
      ' Only the normal grid content reacts to double-clicks. Each guard below exits silently:
      ' double-click disabled, grid inactive or not focusable, a hit on a visible scrollbar, a
      ' point outside the data area, or an active link under the mouse.
      If ShowNormalGridContent() Then
        If Not m_DblClickEnabled Then Exit Sub
        If Not Me.m_Active Then Exit Sub
        If Not Me.m_LastCanReceiveFocus Then Exit Sub
        If Me.m_ScrollVRect.Contains(x, y) AndAlso Me.m_ScrollV.Visible Then Exit Sub
        If Me.m_ScrollHRect.Contains(x, y) AndAlso Me.m_ScrollH.Visible Then Exit Sub
        If Not Me.m_DataRect.Contains(x, y) Then Exit Sub
        'Exit if there is a link
        If m_LinkEnabled AndAlso m_LinkValue <> "" Then Exit Sub
        Dim OnRowClicked As Boolean = False

        ' Finds the visible row whose header rectangle holds y strictly inside it, so a click
        ' exactly on a border matches no row and nothing happens.
        For RowVisibleIndex As Int32 = 0 To m_VisibleRowsHeaders.Count - 1
          Dim RowHeader As Grid.TGHeaders.TGHeader = m_VisibleRowsHeaders(RowVisibleIndex)

          If y > RowHeader.m_Rect.Top AndAlso y < RowHeader.m_Rect.Bottom Then
            OnRowClicked = True
            ' The click only counts as on a row when x lies strictly between the left edge of the
            ' first visible column and the right edge of the last one; with no visible columns
            ' this is False.
            OnRowClicked = m_VisibleColumnsHeaders.Count > 0 AndAlso x > m_VisibleColumnsHeaders(0).m_Rect.Left AndAlso x < m_VisibleColumnsHeaders(m_VisibleColumnsHeaders.Count - 1).m_Rect.Right

            ' In hierarchical style, a click in the indent band of the first column flagged
            ' m_Indent returns without selecting or opening. The band runs from the parent level's
            ' indentation to this node's. For example, if level 1 indents 20 and level 2 indents
            ' 40, a level-2 row ignores x between Left+20 and Left+40.
            If m_Style = StyleTypes.Hierarchical Then
              For C As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
                Dim columnHeader As Grid.TGHeaders.TGHeader = m_VisibleColumnsHeaders(C)

                If columnHeader.m_Indent Then
                  Dim indentNode As Integer = GetRowIndention(RowHeader.m_Node.Level)
                  Dim indentParent As Integer = GetRowIndention(RowHeader.m_Node.Level - 1)

                  If x > columnHeader.m_Rect.Left + indentParent AndAlso x < columnHeader.m_Rect.Left + indentNode Then
                    Return
                  End If

                  ' Only the first indented column is tested; the other columns are never checked
                  ' for an indent band.
                  Exit For
                End If
              Next
            End If

            ' A node with a negative DataLink, or one whose row is not selectable, ends the
            ' method. Otherwise the row is made current only if it is not current already, which
            ' avoids a redundant selection and repaint.
            If RowHeader.m_Node.DataLink >= 0 AndAlso IsRowSelectable(RowHeader.m_Node.DataLink) Then

              If m_Table.CurrentRowIndex <> RowHeader.m_Node.DataLink Then
                SelectCurrentRow(RowHeader.m_Node.DataLink, False, False, False, True)

                Refresh()
              End If
            Else
              Exit Sub
            End If

            ' The first row that matches y ends the search, because rows do not overlap
            ' vertically.
            Exit For
          End If
        Next

        If OnRowClicked Then
          Dim clickArgs As New DoubleClickRow
          clickArgs.IsBrowse = False
          Dim BusinessItems As BusinessItem = container.BusinessItem

          ' IsBrowse becomes True if the container's business item, or any of its ancestors, is a
          ' BrowseLayoutItem.
          Do While BusinessItems IsNot Nothing
            If TypeOf BusinessItems Is BrowseLayoutItem Then
              clickArgs.IsBrowse = True
              Exit Do
            End If

            BusinessItems = BusinessItems.Parent
          Loop

          ' Container handlers get the first chance to act; if they set Handled, RowDoubleClick
          ' and the open action are skipped.
          container.RaiseControlEvent(Me, clickArgs)

          If clickArgs.Handled Then Exit Sub
          RaiseEvent RowDoubleClick()
          ' A RowDoubleClick handler may dispose the grid, so the grid is checked before its menu
          ' items are touched.
          If Me.Disposed Then Exit Sub

          ' The open action runs when "OpenItem" is missing or enabled. An existing "OpenItem" is
          ' clicked. Without it, "defaultaction" runs only when the toolbar added "open" and an ID
          ' column is set.
          If Not Me.MenuItem.KeyExists("OpenItem") OrElse Me.MenuItem.Item("OpenItem").Enabled Then
            If Me.MenuItem.KeyExists("OpenItem") Then
              Me.OnMenuItemClickInternal(Me.MenuItem.Item("OpenItem"), MouseButtons.Left)
            ElseIf Me.m_TB_AddedItems.Contains("open") AndAlso Me.m_IDColumn <> "" AndAlso Me.m_Table.Columns(Me.m_IDColumn) Then
              Me.SelectedAction("defaultaction")
            End If
          End If
        End If
      End If
    End Sub

#End Region

#Region "Move Column"

    ''' <summary>
    ''' Moves the header with this GUID from its current area to ToArea and returns it. Returns
    ''' Nothing when the GUID is unknown (Source None) or the header already sits in ToArea. Any
    ''' move into or out of RowGC, ColGC or Measures sets GCAreaChanged.
    ''' </summary>
    Private Function MoveColumn(ByVal GUID As String, ByVal ToArea As HeaderSources, Optional ByVal DoRefresh As Boolean = True) As Grid.TGHeaders.TGHeader
      Dim MoveHeader As MoveHeaderStruct = GetHeaderStructByGUID(GUID)

      If MoveHeader.Source = HeaderSources.None Then
        Return Nothing
      End If

      If MoveHeader.Source = ToArea Then
        Return Nothing
      End If

      Dim GCAreaChanged As Boolean = False
      Dim Header As Grid.TGHeaders.TGHeader = MoveHeader.Header

      Select Case MoveHeader.Source
        Case HeaderSources.Pool
          m_PoolHeaders.Remove(Header)

        Case HeaderSources.RowGC
          m_RowGCHeaders.Remove(Header)
          GCAreaChanged = True

        Case HeaderSources.ColGC
          m_ColGCHeaders.Remove(Header)
          GCAreaChanged = True

        Case HeaderSources.Measures
          m_MeasuresHeaders.Remove(Header)
          GCAreaChanged = True

        Case HeaderSources.Columns
          m_ColumnHeaders.Remove(Header)
      End Select

      ' Every target area resets the sort index and direction. Widths depend on the target: Pool
      ' and ColGC get the default width, RowGC gets the OLAP row width in OLAP style, Measures
      ' always gets it, and Columns keeps the current width.
      Select Case ToArea
        Case HeaderSources.Pool
          Header.m_SortIndex = 0
          Header.m_SortDesc = False
          Header.SetWidth(Grid.TGHeaders.TGHeader.m_DefaultWidth)
          m_PoolHeaders.Add(Header)

        Case HeaderSources.RowGC
          Header.m_SortIndex = 0
          Header.m_SortDesc = False

          If Me.m_Style = StyleTypes.OLAP Then
            Header.SetWidth(Me.m_OLAPRowGCWidth)
          Else
            Header.SetWidth(Grid.TGHeaders.TGHeader.m_DefaultWidth)
          End If

          m_RowGCHeaders.Add(Header)
          GCAreaChanged = True

        Case HeaderSources.ColGC
          Header.m_SortIndex = 0
          Header.m_SortDesc = False
          Header.SetWidth(Grid.TGHeaders.TGHeader.m_DefaultWidth)
          m_ColGCHeaders.Add(Header)
          GCAreaChanged = True

        Case HeaderSources.Measures
          Header.m_SortIndex = 0
          Header.m_SortDesc = False
          Header.SetWidth(Me.m_OLAPRowGCWidth)

          ' Measures holds at most one header. With Measures [A], moving B in sends A back to the
          ' Pool at default width and leaves Measures [B].
          If m_MeasuresHeaders.Count <= 0 Then
            m_MeasuresHeaders.Add(Header)
          Else
            Dim previousHeader As Grid.TGHeaders.TGHeader = m_MeasuresHeaders(0)
            previousHeader.SetWidth(Grid.TGHeaders.TGHeader.m_DefaultWidth)
            m_PoolHeaders.Add(previousHeader)
            m_MeasuresHeaders.Remove(previousHeader)
            m_MeasuresHeaders.Add(Header)
          End If

          GCAreaChanged = True

        Case HeaderSources.Columns
          Header.m_SortIndex = 0
          Header.m_SortDesc = False
          m_ColumnHeaders.Add(Header)
      End Select

      Try
        ' Autosizing to default is on only while the refresh runs; Finally clears it even if the
        ' refresh throws.
        m_AutosizeToDefault = True

        ' With DoRefresh False only the header lists change; nothing is reloaded or redrawn.
        If DoRefresh Then
          'In the OLAP Style, a column that is moved to the measures or to the RowGC or removed from the measures or RowGC
          'affects in the outline and other columns. Therefore, we need to reload the data
          If GCAreaChanged AndAlso Me.m_Style = StyleTypes.OLAP Then
            RefreshData()
          Else
            ' The current IDs are captured before SetNodes rebuilds the nodes, so the same rows
            ' can be reselected afterwards. Table filters are reapplied first with the
            ' local-change flag cleared, then the layout is recalculated and the selection is
            ' scrolled into view if it is hidden.
            Dim CurrentNodes As CurrentIDs = GetCurrentIDs()
            If Me.HasTableFilters() Then
              Me.m_FilterLocal_Changed = False
              Me.ApplyTableFilters()
            End If
            SetNodes(True)
            SelectCurrentRow(CurrentNodes)
            OnResize(Position, Size)

            If Not SelectionVisible() Then
              ScrollToSelection()
            End If

            Refresh()
          End If
        End If
      Finally
        m_AutosizeToDefault = False
      End Try

      Return Header
    End Function

#End Region

#Region "Find Childs"

    ''' <summary>
    ''' The external selected control wins when it is visible and hit. Its Rect is tested against y
    ''' minus PageRowsAreaHeight, so that rectangle is measured from below the page rows area. Every
    ''' other point resolves to the grid itself.
    ''' </summary>
    Public Overrides Function FindMouseOver(ByVal x As System.Int32, ByVal y As System.Int32) As Forms.Control
      If IsExternalControlVisible() AndAlso ExternalSelectedControl.Rect.Contains(x, y - Container.PageRowsAreaHeight) Then
        Return ExternalSelectedControl
      End If

      Return Me
    End Function

#End Region

#Region "KeyDown"

    Protected Overrides Sub OnKeyDown(ByVal KeyCode As System.Int32, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean)
      ' Reset first, because OnKeyUp treats a True flag as "already handled" and does nothing
      ' else.
      m_HandledKeyDown = False

      If Not Me.m_LastCanReceiveFocus Then Exit Sub
      If Not Me.m_Active Then Exit Sub
      If Not ShowNormalGridContent() Then Exit Sub

      Dim currentKey As System.Windows.Forms.Keys = CType(KeyCode, System.Windows.Forms.Keys)

      ' This Select mostly decides whether to stop early. Exit Sub leaves the key to OnKeyUp, and
      ' keys that fall through go on to hotkey matching. Up and Down move the selection here,
      ' passing False as the third argument in hierarchical style and True otherwise.
      Select Case currentKey
        Case System.Windows.Forms.Keys.Delete
          Exit Sub

        Case System.Windows.Forms.Keys.Up
          If AltPressed Then Exit Sub
          m_KeyPressed = KeyPressed.Up
          Dim Order As Boolean = True

          If Me.m_Style = StyleTypes.Hierarchical Then
            Order = False
          End If

          Me.ToPreviousRow(ShiftPressed, ControlPressed, Order)

        Case System.Windows.Forms.Keys.Down
          If AltPressed Then Exit Sub
          m_KeyPressed = KeyPressed.Down
          Dim Order As Boolean = True

          If Me.m_Style = StyleTypes.Hierarchical Then
            Order = False
          End If

          Me.ToNextRow(ShiftPressed, ControlPressed, Order)

        Case System.Windows.Forms.Keys.PageUp
          Me.PageUp()

        Case System.Windows.Forms.Keys.PageDown
          Me.PageDown()

        Case System.Windows.Forms.Keys.Enter,
             System.Windows.Forms.Keys.Left,
             System.Windows.Forms.Keys.Right,
             System.Windows.Forms.Keys.Add, System.Windows.Forms.Keys.Subtract,
             System.Windows.Forms.Keys.F2
          ' Unmodified Enter, arrows, +, - and F2 are left to OnKeyUp; modified combinations
          ' continue so they can match hotkeys.
          If Not ControlPressed AndAlso Not ShiftPressed AndAlso Not AltPressed Then Exit Sub

        Case System.Windows.Forms.Keys.A
          ' Ctrl+A on a multi-select grid is left to OnKeyUp, which selects all rows.
          If Me.MultiSelect Then
            If ControlPressed Then
              Exit Sub
            End If
          End If

        Case System.Windows.Forms.Keys.End, System.Windows.Forms.Keys.Home
          ' Ctrl+Home and Ctrl+End are left to OnKeyUp, which jumps to the first or last node.
          If ControlPressed Then
            Exit Sub
          End If

        Case System.Windows.Forms.Keys.Escape
          ' When the container's business object has this GUID and a parent, or a hierarchical row
          ' move is in progress, Escape is left to OnKeyUp, which performs the cancel.
          If container.BusinessItem.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" AndAlso container.BusinessItem.Parent IsNot Nothing Then
            'If the portal is in a UserControl, ESC may cancel the UserControl
            Exit Sub
          ElseIf m_Style = StyleTypes.Hierarchical AndAlso m_MoveRowHierarchal Then
            Exit Sub
          End If

        Case System.Windows.Forms.Keys.ControlKey
          ' During a hierarchical row move, pressing Ctrl updates the move here and again in
          ' OnKeyUp, then continues to hotkey matching.
          If m_Style = StyleTypes.Hierarchical AndAlso m_MoveRowHierarchal Then
            MovingHierarchicalRow()
          End If
      End Select

      ' Hotkeys are only considered when both the BOID and ID columns are set. A hotkey for the
      ' selected row's business object, matched with False as the third argument, runs the action
      ' named by its HotKey_ActionKey property and marks the key as handled.
      Dim currentPortal As BW2Browser.Portal = m_Portal

      'Process HotKeys
      If Me.BOIDColumn <> "" AndAlso Me.IDColumn <> "" Then
        Dim HotKey As New Forms.HotKey(currentKey, ControlPressed, ShiftPressed, AltPressed)
        Dim HotKeyID As Int64 = 0

        'Execute the selected Action
        If Me.InnerTable.CurrentRowIndex >= 0 Then
          HotKeyID = currentPortal.HotKeyCache.GetMatchingHotKeyID(HotKey, Me.GetBOID(Me.SelectedItemID), False)

          If HotKeyID <> 0 Then
            Me.SelectedAction(currentPortal.HotKeyCache.GetHotKeyProperty(HotKeyID, "HotKey_ActionKey"))
            m_HandledKeyDown = True
            Exit Sub
          End If
        End If

        'Open a New Item
        If Me.DefaultBusinessObjectInfo IsNot Nothing Then

          If TypeOf Me.DefaultBusinessObjectInfo Is Infos.BusinessObjectGroupInfo Then

            ' For a business object group, MembersID is a comma-separated ID list; an empty first
            ' entry means there is nothing to match.
            Dim Members() As String = Split(CType(Me.DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersID, ",")

            If Members(0) = "" Then Exit Sub

            ' Each member is matched with True as the third argument. The first match picks the
            ' "NewItem" dropdown entry whose key equals that member's GUID, shows it as the
            ' selected button, and clicks it.
            For i As Int32 = 0 To Members.GetUpperBound(0)
              HotKeyID = m_Portal.HotKeyCache.GetMatchingHotKeyID(HotKey, CType(Members(i), Int64), True)

              If HotKeyID <> 0 Then
                Dim GUID As String = m_Portal.GetItemGUIDbyID(CType(Members(i), Int64))
                Try
                  Dim DropDownButton As Tools.DropDownButtonMenuItem = CType(Me.MenuItem.Item("NewItem"), Tools.DropDownButtonMenuItem)
                  For Index As Int32 = 0 To DropDownButton.DropDownItems.GetUpperBound(0)
                    If DropDownButton.DropDownItems(Index).Key = GUID Then
                      m_HandledKeyDown = True
                      DropDownButton.SelectedItem = DropDownButton.DropDownItems(Index)
                      DropDownButton.ButtonItem = DropDownButton.DropDownItems(Index)
                      ToolBar.Refresh()
                      DropDownButton.Click()
                      Exit For
                    End If
                  Next

                Catch NRE As NullReferenceException

                End Try

                ' The method ends after the first member whose hotkey matches, whether or not a
                ' dropdown entry with its GUID was found.
                Exit Sub
              End If
            Next

          ElseIf Me.SelectedItemID <> 0 Then

            ' Without a group, a new-item hotkey for the selected item's business object clicks
            ' "NewItem" directly.
            HotKeyID = m_Portal.HotKeyCache.GetMatchingHotKeyID(HotKey, Me.GetBOID(Me.SelectedItemID), True)

            If HotKeyID <> 0 Then
              m_HandledKeyDown = True
              Me.MenuItem.Item("NewItem").Click()
              Exit Sub
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Returns True when the key is consumed. A key already consumed by a hotkey in OnKeyDown
    ''' returns True with no further action.
    ''' </summary>
    Protected Overrides Function OnKeyUp(ByVal KeyCode As System.Int32, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean
      If m_HandledKeyDown Then
        Return True
      End If

      If Not Me.m_LastCanReceiveFocus Then Return False
      If Not Me.m_Active Then Return False

      ' With Alt held, only Ctrl+Alt+C for a solution developer does anything: it copies the last
      ' SQL statement to the clipboard. That path reaches the end of the function and returns the
      ' default False.
      If AltPressed Then
        If Me.IsUserSolutionDeveloper AndAlso KeyCode = System.Windows.Forms.Keys.C Then
          If ControlPressed Then
            Dim pattern As String = LastSQLStatement
            ' Inserts a line break before major SQL keywords, keeping the preceding space or ")"
            ' ($1) and the following character ($3). For example, "SELECT a FROM t WHERE x=1"
            ' becomes "SELECT a ", newline, "FROM t ", newline, "WHERE x=1".
            pattern = Regex.Replace(pattern, "([\s)])(FROM|INNER\s+JOIN|OUTER\s+JOIN|RIGHT\s+JOIN|LEFT\s+JOIN|LEFT\s+OUTER\s+JOIN|RIGHT\s+OUTER\s+JOIN|GROUP|ORDER|HAVING|WHERE)([\s(])", "$1" & vbNewLine & "$2$3", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            My.Computer.Clipboard.SetText(pattern)
          End If
        End If
      Else
        If Not ShowNormalGridContent() Then Return False

        Try
          ' m_KeyPressed describes the key only while it is being processed; Finally resets it to
          ' None even on exceptions.
          m_KeyPressed = KeyPressed.Other

          Dim currentKey As System.Windows.Forms.Keys = CType(KeyCode, System.Windows.Forms.Keys)

          ' Every GoTo to the label lands in the empty PageUp/PageDown/Up/Down case and reaches
          ' Return True, so it means "consumed with no further action". Exit Select also returns
          ' True, while Exit Function returns the default False.
          Select Case currentKey
            Case System.Windows.Forms.Keys.Space
              m_KeyPressed = KeyPressed.Space
              ' Ctrl+Space updates the row at m_KeyPressedNodeIndex with the current modifiers; a
              ' plain Space is only consumed.
              If ControlPressed Then
                UpdateCurrentRow(m_KeyPressedNodeIndex, ShiftPressed, ControlPressed, 0, True)
                Exit Select
              Else
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              End If

            Case System.Windows.Forms.Keys.Right, Keys.Add
              ' In hierarchical style, Right and + expand the current node, then vertical
              ' scrolling, layout and painting are recalculated; other styles only consume the
              ' key. With Ctrl or Alt the key is not consumed.
              If ControlPressed OrElse AltPressed Then
                Exit Function
              ElseIf m_Style <> StyleTypes.Hierarchical Then
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              Else
                ExpandIndex(m_RowNodes, m_CurrentNodeIndex)
                CalcScrollVertical()
                OnResize(Position, Size)
                Refresh()
              End If

            Case System.Windows.Forms.Keys.Left, Keys.Subtract
              ' Mirrors the expand case: Left and - collapse the current node in hierarchical
              ' style.
              If ControlPressed OrElse AltPressed Then
                Exit Function
              ElseIf m_Style <> StyleTypes.Hierarchical Then
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              Else
                CollapseIndex(m_RowNodes, m_CurrentNodeIndex)
                CalcScrollVertical()
                OnResize(Position, Size)
                Refresh()
              End If

            Case System.Windows.Forms.Keys.Delete
              ' Delete clicks "Remove" in hierarchical style and "DeleteItem" otherwise. It does
              ' so only when a remove item was added to the context menu or toolbar and the menu
              ' item exists and is enabled; in every other case the key is only consumed.
              If Not m_ContextMenu_AddedItems.Contains("remove") AndAlso Not m_TB_AddedItems.Contains("remove") Then
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              ElseIf m_Style = StyleTypes.Hierarchical Then
                If MenuItem.KeyExists("Remove") AndAlso MenuItem.Item("Remove").Enabled Then
                  MenuItem.Item("Remove").Click()
                  Exit Select
                Else
                  GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
                End If
              Else
                If MenuItem.KeyExists("DeleteItem") AndAlso MenuItem.Item("DeleteItem").Enabled Then
                  MenuItem.Item("DeleteItem").Click()
                  Exit Select
                Else
                  GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
                End If
              End If

            Case System.Windows.Forms.Keys.A
              ' Sets each row's selection to whether it is selectable and raises SelectRow for
              ' every row whose state changed. One round of selection-changed notifications
              ' follows, and exceptions from those handlers are ignored so the repaint still
              ' happens.
              If Not MultiSelect OrElse Not ControlPressed Then
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              Else
                For RowIndex As Int32 = 0 To m_Table.RowCount - 1
                  Dim rowSelected As Boolean = m_Table.Rows.Selected(RowIndex)

                  m_Table.Rows.Selected(RowIndex) = IsRowSelectable(RowIndex)

                  If rowSelected <> m_Table.Rows.Selected(RowIndex) Then
                    Container.RaiseControlEvent(Me, New ControlEventArg("SelectRow", Nothing))
                  End If
                Next

                Try
                  RaiseSelectionChangedEvent()
                  Me.RefreshSelectionMenuItemEnabled()
                  Container.RaiseControlEvent(Me, New ControlEventArg("SelectionChanged", Nothing))
                Catch
                End Try

                Refresh()
              End If

            Case System.Windows.Forms.Keys.F2
              'Start the edition
              If Not Me.m_Active Then Exit Function
              If Not Me.m_LastCanReceiveFocus Then Exit Function
              If ControlPressed OrElse AltPressed Then Exit Function
              ' F2 starts editing only in ClickEdit style with editing enabled.
              If m_EditStyle = EditStyleTypes.ClickEdit AndAlso EditEnabled Then
                Me.m_EditColumnFound = False
                Dim NewRow As Grid.TGHeaders.TGHeader = Nothing

                ' The visible row showing the current data row wins. Otherwise the first visible
                ' row with data is used, or in hierarchical Outlook style the first row below
                ' level 1.
                For iRow As Int32 = 0 To m_VisibleRowsHeaders.Count - 1
                  If m_VisibleRowsHeaders(iRow).m_Node.DataLink = m_Table.CurrentRowIndex Then
                    If Me.m_Style = StyleTypes.Hierarchical AndAlso Me.IsOutlookStyle() Then
                      If Me.m_VisibleRowsHeaders(iRow).m_Node.Level > 1 Then
                        NewRow = m_VisibleRowsHeaders(iRow)
                      End If
                    Else
                      NewRow = m_VisibleRowsHeaders(iRow)
                    End If
                  End If

                  If Me.m_Style = StyleTypes.Hierarchical AndAlso Me.IsOutlookStyle() Then
                    If NewRow Is Nothing AndAlso Me.m_VisibleRowsHeaders(iRow).m_Node.Level > 1 Then
                      NewRow = Me.m_VisibleRowsHeaders(iRow)
                    End If
                  Else
                    If NewRow Is Nothing AndAlso Me.m_VisibleRowsHeaders(iRow).m_Node.DataLink <> -1 Then
                      NewRow = Me.m_VisibleRowsHeaders(iRow)
                    End If
                  End If
                Next

                If NewRow IsNot Nothing Then
                  ' Climbs through expanded ancestors. Reaching index 0 means every ancestor is
                  ' expanded; stopping at a collapsed one means the row is hidden, so no row is
                  ' edited.
                  Dim iParentIndex As Int32 = NewRow.m_Node.ParentIndex

                  While iParentIndex > 0 AndAlso m_RowNodes(iParentIndex).Expanded
                    iParentIndex = m_RowNodes(iParentIndex).ParentIndex
                  End While

                  If iParentIndex > 0 Then
                    ' Partent not found, don't select the row
                    NewRow = Nothing
                  End If
                End If

                m_CellRow = NewRow

                If m_CellRow Is Nothing Then
                  Exit Function
                End If

                ' Editing starts in the first column that is not read-only; if every column is
                ' read-only, nothing happens. A column whose Translation contains a backslash is
                ' not edited, and the cell target is cleared.
                Dim C As Int32 = 0
                While C < m_ColumnHeaders.Count AndAlso m_ColumnHeaders(C).[ReadOnly]
                  C += 1
                End While

                If C >= m_ColumnHeaders.Count Then
                  Exit Function
                End If

                m_CellHeader = m_ColumnHeaders(C)

                If Not m_CellHeader.[ReadOnly] AndAlso InStr(m_CellHeader.Translation, "\") <= 0 Then
                  StartEdit(False, False, Nothing, True)
                Else
                  m_CellRow = Nothing
                  m_CellHeader = Nothing
                End If
              End If

            Case System.Windows.Forms.Keys.F3
              Me.SetFocusToLocalSearch()

            ' In OLAP style Home and End are only consumed, and without Ctrl likewise. Ctrl+Home
            ' or Ctrl+End selects the first or last node (Shift extends the selection), scrolls to
            ' it and notifies listeners. When the root has no children the key is not consumed.
            Case System.Windows.Forms.Keys.End, System.Windows.Forms.Keys.Home
              If m_Style = StyleTypes.OLAP Then
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              ElseIf ControlPressed Then
                If m_RowNodes(0).ChildCount > 0 Then
                  Dim FirstOrLastNodeIndex As Int32

                  If currentKey = Keys.Home Then
                    FirstOrLastNodeIndex = Me.GetFirstNodeIndex(False, True)
                  Else
                    FirstOrLastNodeIndex = Me.GetLastNodeIndex(False, True)
                  End If

                  m_KeyPressedNodeIndex = m_RowNodes(FirstOrLastNodeIndex).Index
                  SelectCurrentRow(m_RowNodes(FirstOrLastNodeIndex).DataLink, ShiftPressed, False, False, True)
                  OnResize(Position, Size)
                  ScrollToSelection()

                  Try
                    RaiseSelectionChangedEvent()
                    Container.RaiseControlEvent(Me, New ControlEventArg("SelectionChanged", Nothing))
                  Catch
                  End Try

                  InvalidateDisplay()
                Else
                  Exit Function
                End If
              Else
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              End If

            Case System.Windows.Forms.Keys.Enter
              ' Enter repeats the double-click chain for the current selection, with no hit
              ' testing. A handled event or a disposed grid still counts as consumed.
              If Not m_DblClickEnabled Then Exit Function
              If Not Me.m_Active Then Exit Function
              If Not Me.m_LastCanReceiveFocus Then Exit Function
              If ShiftPressed OrElse ControlPressed OrElse AltPressed Then Exit Function

              Dim clickArgs As New DoubleClickRow
              clickArgs.IsBrowse = False
              Dim BusinessItems As BusinessItem = container.BusinessItem

              Do While BusinessItems IsNot Nothing
                If TypeOf BusinessItems Is BrowseLayoutItem Then
                  clickArgs.IsBrowse = True
                  Exit Do
                End If

                BusinessItems = BusinessItems.Parent
              Loop

              container.RaiseControlEvent(Me, clickArgs)

              If clickArgs.Handled Then GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              RaiseEvent RowDoubleClick()
              If Me.Disposed Then GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow

              ' For a container with this GUID and a parent, Enter stops after the events without
              ' opening the item.
              If container.BusinessItem.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" AndAlso container.BusinessItem.Parent IsNot Nothing Then
                'If the portal is in a UserControl, ENTER may dismiss the UserControl
                Exit Select
              ElseIf Me.MenuItem.KeyExists("OpenItem") AndAlso Me.MenuItem.Item("OpenItem").Enabled Then
                Me.OnMenuItemClickInternal(Me.MenuItem.Item("OpenItem"), MouseButtons.Left)
              Else
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              End If

            Case System.Windows.Forms.Keys.Escape
              ' Escape first cancels an in-progress hierarchical row move. Otherwise it cancels
              ' the parent BrowseItem when the container's business object has this GUID, or the
              ' grandparent when the parent's business object has it. If none of these applies,
              ' the key is only consumed.
              If m_Style = StyleTypes.Hierarchical AndAlso m_MoveRowHierarchal Then
                DiscardMovingHierarchicalRow()
              ElseIf container.BusinessItem.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" AndAlso container.BusinessItem.Parent IsNot Nothing Then
                'If the portal is in a UserControl, ESC may cancel the UserControl
                CType(container.BusinessItem.Parent, BrowseItem).Cancel()
              ElseIf container.BusinessItem.Parent IsNot Nothing AndAlso container.BusinessItem.Parent.Parent IsNot Nothing AndAlso container.BusinessItem.Parent.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" Then
                'The Grid is in a Browse that belongs to another UserControl
                CType(container.BusinessItem.Parent.Parent, BrowseItem).Cancel()
              Else
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              End If

            Case System.Windows.Forms.Keys.ControlKey
              If m_Style = StyleTypes.Hierarchical AndAlso m_MoveRowHierarchal Then
                MovingHierarchicalRow()
              Else
                GoTo case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow
              End If

            Case System.Windows.Forms.Keys.PageDown, System.Windows.Forms.Keys.PageUp, System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Down
' Shared landing point with an empty body, so control falls through to Return True.
case_ControlKeys_PgUp_PgDn_UpArrow_DownArrow:

            Case Else
              ' Keys not listed are reported as not consumed.
              Return False
          End Select
        Finally
          m_KeyPressed = KeyPressed.None
        End Try

        Return True
      End If
    End Function

#End Region

#Region "QueryMenuItemEnabled"

    ''' <summary>
    ''' Nothing is raised before the grid has first become visible. The container receives a
    ''' QueryMenuItemEnabled with Key "Custom" first, then AfterQueryMenuItemEnabled listeners run.
    ''' </summary>
    Private Sub RaiseQueryMenuItemEnabled()
      If NotYetVisible Then Exit Sub

      Dim qmie As New QueryMenuItemEnabled()
      qmie.Key = "Custom"
      container.RaiseControlEvent(Me, qmie)
      RaiseEvent AfterQueryMenuItemEnabled(Me)
    End Sub

#End Region

#Region "Refresh Data"

    ''' <summary>
    ''' Tells the container that a data refresh has finished.
    ''' </summary>
    Private Sub RaiseAfterRefreshingData()
      Dim refreshingData As New AfterRefreshingData
      container.RaiseControlEvent(Me, refreshingData)
    End Sub

    ''' <summary>
    ''' Lets the container supply or replace the table through ByRef and update whether more data
    ''' can be received. Returns whether the container handled the load.
    ''' </summary>
    Private Function RaiseRefreshingData(ByRef Table As Tools.Table, Optional ByVal WithGetSelection As Boolean = False) As Boolean
      Try
        Dim refreshArgs As New RefreshingData
        refreshArgs.Table = Table
        refreshArgs.IsAbleToReceiveMoreData = m_IsAbleToReceiveMoreData

        container.RaiseControlEvent(Me, refreshArgs)
        Table = refreshArgs.Table
        m_IsAbleToReceiveMoreData = refreshArgs.IsAbleToReceiveMoreData

        ' A container that returns no table yields an empty one, and no further data is expected.
        If Table Is Nothing Then
          Table = New Tools.Table
          m_IsAbleToReceiveMoreData = False
        End If

        ' The container's selected IDs are kept only when the caller asked for them and the
        ' container handled the load.
        If WithGetSelection AndAlso refreshArgs.Handled AndAlso refreshArgs.SelectedIDs IsNot Nothing Then
          m_NewSelectionIDs = refreshArgs.SelectedIDs
        End If

        Return refreshArgs.Handled

      Catch ex As Exception
        'If an error occurs here we want to terminate the grid to prevent a recursive StackOverflow
        Dim errorMessage As String = Me.GetCaptionByKey("GridCouldNotLoadData")
        ' The grid is reset to an empty table with no stream property definitions before the error
        ' is reported.
        m_Table = New Tools.Table
        m_StreamPropertyDefinitionTable = Nothing

        Try
          ' Solution developers also see the exception text; other users see only the caption.
          If Me.IsUserSolutionDeveloper Then
            Me.BalloonBox(errorMessage & ": " & ex.Message, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
          Else
            Me.BalloonBox(errorMessage, m_txtTitleBW2StatementError, "msgbox2", Nothing, Nothing)
          End If

          m_Portal.Trace.Log(ex, Me)
        Catch
          ' If showing or logging the error fails, the fallback trace records the original
          ' exception instead.
          m_Portal.Trace.BW2Trace(ex, Me)
        End Try

        ' The rethrown exception carries the caption and the original message.
        Throw New System.Exception(errorMessage & ": " & ex.Message)
      End Try
    End Function

#End Region


  End Class

End Namespace
