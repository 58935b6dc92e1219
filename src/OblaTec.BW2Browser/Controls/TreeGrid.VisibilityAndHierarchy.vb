' Works out whether a column or a cell lies inside the scrolled data area, and scrolls the grid by
' the missing distance. It also builds and maintains the parent/child node tree of the
' hierarchical grid from its order and level columns. New hierarchy items go through a fixed
' sequence: AddToHierarchicalCreatedItems registers the item and hooks its events, and
' GetHierarchicalNewScript builds the database statements that place it.
' HierarchicalNewItemSavedHandler then mirrors the new row into the table and node tree, and
' HierarchicalNewItemClosedHandler selects it and unhooks it. MoveEnabled and DoActionsOnHierarchy
' gate all hierarchy edits.
#Region " Imports "

Imports System.ComponentModel
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Actions
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos

#End Region ' Imports

Namespace Controls

    Partial Public Class TreeGrid
        Inherits Control
        Implements IScrollable, IFilterable, IUpdatableGridInfo

#Region " Declarations "

#Region " Move "

#End Region ' Move

#Region " Hierarchy "

#End Region ' Hierarchy

#End Region ' Declarations

#Region " Methods "

        ''' <summary>
        ''' Returns True when no horizontal scroll is needed, and puts the needed pixel offset in
        ''' ScrollValue. A positive value scrolls right and a negative one scrolls left. Example:
        ''' the data area spans 100 to 600, the vertical bar is 17 wide and the column spans 550 to
        ''' 620, so the usable right edge is 583 and ScrollValue becomes 37. Without a horizontal
        ''' bar the result is always 0.
        ''' </summary>
        Private Function IsColumnVisible(Column As TGHeaders.TGHeader, ByRef ScrollValue As Integer) As Boolean
            ScrollValue = 0

            If m_ScrollH.Visible Then

                Dim iScrollWidth As Integer = Me.m_DataRect.Right
                Dim iDrawingWidth As Integer = Me.m_DataRect.Left

                If m_ScrollV.Visible Then
                    ' The vertical scrollbar covers the right edge of the data area, so the usable
                    ' width ends before it.
                    iScrollWidth -= Me.m_ScrollV.Size.Width
                End If

                If Column.m_Rect.Right > iScrollWidth Then
                    ScrollValue += Column.m_Rect.Right - iScrollWidth
                End If
                If Column.m_Rect.Left < iDrawingWidth Then
                    ScrollValue -= iDrawingWidth - Column.m_Rect.Left
                End If

            End If

            Return (ScrollValue = 0)
        End Function

        ''' <summary>
        ''' Like IsColumnVisible, but for a cell. It returns separate horizontal and vertical
        ''' offsets, and it treats fixed columns and row indentation as covering the left side of
        ''' the data area.
        ''' </summary>
        Private Function IsCellVisible(Row As TGHeaders.TGHeader, Col As TGHeaders.TGHeader, ByRef ScrollRight As Integer, ByRef ScrollDown As Integer) As Boolean
            ScrollRight = 0
            ScrollDown = 0

            Dim iDrawingWidth As Integer = m_DataRect.Left
            Dim iScrollWidth As Integer = Me.m_DataRect.Right
            Dim iScrollHeight As Integer = Me.m_DataRect.Bottom

            Dim bFixedColumn As Boolean = False
            ' Fixed columns are drawn over the left part of the data area, so the scrollable
            ' region starts after their summed widths. A fixed target column is never scrolled
            ' left.
            For Column As Integer = 0 To Math.Min(Me.m_FixColumns, Me.m_ColumnHeaders.Count) - 1
                If Me.m_ColumnHeaders(Column) Is Col Then
                    bFixedColumn = True
                End If
                iDrawingWidth += Me.m_ColumnHeaders(Column).m_Rect.Width
            Next Column

            If Me.m_Style = StyleTypes.Normal Then
                ' In Normal style the row indentation for the row grouping headers also occupies
                ' the left side.
                iDrawingWidth += Me.GetRowIndention(m_RowGCHeaders.Count)
            End If

            ' Horizontal scrolling is skipped for rows whose node has no data row (DataLink -1),
            ' such as group rows.
            If (Row.m_Node.DataLink <> -1) AndAlso m_ScrollH.Visible Then

                If m_ScrollV.Visible Then
                    iScrollWidth -= Me.m_ScrollV.Size.Width
                End If

                ' Do not take care of invisble columns
                Dim bColumnVisible As Boolean = False
                For iColumn As Integer = 0 To Me.m_VisibleColumnsHeaders.Count - 1
                    If Me.m_VisibleColumnsHeaders(iColumn) Is Col Then
                        bColumnVisible = True
                        Exit For
                    End If
                Next
                If bColumnVisible Then
                    If Col.m_Rect.Right > iScrollWidth Then
                        ScrollRight += Col.m_Rect.Right - iScrollWidth
                    End If

                    If (Not bFixedColumn) AndAlso Col.m_Rect.Left < iDrawingWidth Then
                        ScrollRight -= iDrawingWidth - Col.m_Rect.Left
                    End If

                Else
                    'Outside the visible area -We calculate here a scrollvalue.
                    Dim bVisibleColumnsReached As Boolean = False
                    Dim iSize As Integer = 0
                    Dim autosizing As Boolean = Me.AutosizeColumns AndAlso Not (Me.m_Style = StyleTypes.OLAP)
                    Dim columnWidthDifference As Integer = 0
                    ' In autosize mode (except OLAP style) the widths are stretched, so the
                    ' difference from GetDifference is passed to GetWidthRelative to get the drawn
                    ' width.
                    If autosizing Then columnWidthDifference = Me.m_ColumnHeaders.GetDifference(0)

                    For iColumn As Integer = 0 To Me.m_ColumnHeaders.Count - 1
                        If bVisibleColumnsReached Then
                            If autosizing Then
                                ' In autosizing mode, use the relative width of the columns.
                                iSize += Me.m_ColumnHeaders(iColumn).GetWidthRelative(0, columnWidthDifference)
                            Else
                                iSize += Me.m_ColumnHeaders(iColumn).GetWidth()
                            End If
                        End If
                        If Me.m_ColumnHeaders(iColumn) Is Me.m_VisibleColumnsHeaders(Me.m_VisibleColumnsHeaders.Count - 1) Then
                            iSize = Me.m_ColumnHeaders(iColumn).m_Rect.Right - iScrollWidth
                            bVisibleColumnsReached = True
                        End If
                        If Me.m_ColumnHeaders(iColumn) Is Col Then
                            Exit For
                        End If
                    Next iColumn
                    If iSize > 0 Then
                        ScrollRight += iSize
                    End If

                End If

            End If

            If m_ScrollV.Visible Then

                ' A row above the data area gives a negative (upward) offset. A row below the
                ' usable bottom, which excludes the horizontal bar, gives a positive one.
                If Row.m_Rect.Top < Me.m_DataRect.Top Then
                    ScrollDown += Row.m_Rect.Top - Me.m_DataRect.Top
                End If

                If m_ScrollH.Visible Then
                    iScrollHeight -= m_ScrollH.Size.Height
                End If

                If Row.m_Rect.Bottom > iScrollHeight Then
                    ScrollDown += Row.m_Rect.Bottom - iScrollHeight
                End If

            End If

            Return (ScrollRight = 0 AndAlso ScrollDown = 0)
        End Function

        ''' <summary>
        ''' Scrolls horizontally so the column comes into view. CheckScrollHorizontal always runs
        ''' afterwards, so the scrollbar state is re-evaluated after the value change.
        ''' </summary>
        Private Sub AssertColumnVisible(Column As TGHeaders.TGHeader)
            Dim scrollValue As Integer = 0

            If Not Me.IsColumnVisible(Column, scrollValue) Then
                Me.m_ScrollH.Value += scrollValue
            End If


            Me.CheckScrollHorizontal()
        End Sub

        ''' <summary>
        ''' Applies both offsets from IsCellVisible to the scrollbars, then re-evaluates both bars
        ''' in horizontal-then-vertical order.
        ''' </summary>
        Private Sub AssertCellVisible(Row As TGHeaders.TGHeader, Column As TGHeaders.TGHeader)
            Dim scrollRight As Integer = 0
            Dim scrollDown As Integer = 0

            If Not Me.IsCellVisible(Row, Column, scrollRight, scrollDown) Then
                Me.m_ScrollH.Value += scrollRight
                Me.m_ScrollV.Value += scrollDown
            End If

            Me.CheckScrollHorizontal()
            Me.CheckScrollVertical()
        End Sub

        ''' <summary>
        ''' Only in Hierarchical style can a row be an aggregation row. It is one when its node has
        ''' children, or when the is-parent column exists and holds True for its data row. Rows
        ''' outside the table range, and every other style, give False.
        ''' </summary>
        Private Function IsAggregationRow(Node As TGNodes.Node) As Boolean
            Dim Result As Boolean
            If Me.m_Style = StyleTypes.Hierarchical Then
                If Node.ChildCount > 0 Then
                    Return True
                End If

                If Me.m_Table.Columns(Me.m_HierarchicalIsParentColumn) Then
                    If Node.DataLink >= 0 AndAlso Node.DataLink < Me.m_Table.RowCount Then
                        Result = CBool(Me.m_Table.GetValue(Node.DataLink, Me.m_HierarchicalIsParentColumn))
                    End If
                End If
            End If
            Return Result
        End Function

        Private Function GetColumnWidth(Column As TGHeaders.TGHeader, RowHeader As TGHeaders.TGHeader) As Integer
            '
            ' If we are at the aggregation level of the hierarchical grid, we have to take into account
            ' the over-cell columns that are leave-empty in the non aggregated rows
            '
            Dim Result As Integer = Column.m_Rect.Width

            ' Example: an OverCells column 80 wide, followed by two LeaveEmpty columns 40 and 50
            ' wide, is drawn 170 wide on an aggregation row. The walk stops at the first column
            ' that is not LeaveEmpty, or at the end of the visible columns. Column.Index is used
            ' as a position in the visible column list.
            If Column.m_CellType = TGHeaders.TGHeader.CellType.OverCells AndAlso Me.IsAggregationRow(RowHeader.m_Node) Then
                Dim Column2 As Integer = Column.Index + 1
                If Column2 < m_VisibleColumnsHeaders.Count Then
                    While m_VisibleColumnsHeaders(Column2).m_CellType = TGHeaders.TGHeader.CellType.LeaveEmpty
                        Result += Me.m_VisibleColumnsHeaders(Column2).m_Rect.Width

                        Column2 += 1
                        If Column2 >= Me.m_VisibleColumnsHeaders.Count Then
                            Exit While
                        End If
                    End While
                End If
            End If

            Return Result
        End Function


        ''' <summary>
        ''' Checks that the order column is a gap-free sequence, where each row's order is the
        ''' previous row's order plus one. It runs only for savable Hierarchical grids that have no
        ''' parent column and where hierarchy actions are allowed. Every break is reported in a
        ''' balloon and logged.
        ''' </summary>
        Private Sub CheckHierarchicalGrid()
            If Me.m_Style <> StyleTypes.Hierarchical OrElse Not Me.m_HierarchicalAllowSave OrElse Me.m_HierarchicalParentColumn <> "" Then
                Return
            End If
            If Not DoActionsOnHierarchy(True) Then Return

            Dim OrderValues() As Integer
            ReDim OrderValues(20)
            Dim OrderValueUB As Integer

            ' Each break records the order value of the row before it. Example: orders 1,2,3,5,6
            ' record 3. The array grows in steps of 20 as breaks are found.
            For iRow = 1 To Me.m_Table.RowCount - 1
                If CInt(Me.m_Table.GetValue(iRow, Me.m_HierarchicalOrderColumn)) <> CInt(Me.m_Table.GetValue(iRow - 1, Me.m_HierarchicalOrderColumn)) + 1 Then
                    If OrderValues.GetUpperBound(0) < OrderValueUB Then
                        ReDim Preserve OrderValues(OrderValues.GetUpperBound(0) + 20)
                    End If
                    OrderValues(OrderValueUB) = CInt(Me.m_Table.GetValue(iRow - 1, Me.m_HierarchicalOrderColumn))
                    OrderValueUB += 1
                End If
            Next iRow
            If OrderValueUB > 0 Then
                Dim strError As String = ""
                If OrderValueUB = 1 Then
                    strError = Me.GetCaptionByKey("GridErrorHierarchical") & ": at order-value " & OrderValues(0)
                Else
                    strError = Me.GetCaptionByKey("GridSeveralErrorsHierarchical") & ": " & ControlChars.Lf & ControlChars.Cr
                    For iRow = 0 To OrderValueUB - 1
                        strError &= "at order-value " & OrderValues(iRow) & ControlChars.Lf & ControlChars.Cr
                    Next
                End If
                Dim strCaption As String = Me.GetCaptionByKey("GridFoundError")
                Me.BalloonBox(strError, strCaption, "msgbox2", Nothing, Nothing)
                Me.m_Portal.Trace.Log(New Exception(strError), Me)

            End If

        End Sub

        ''' <summary>
        ''' Returns True when the hierarchical table name appears, ignoring case, in the
        ''' semicolon-separated table list of the business object. Otherwise it falls through and
        ''' returns the default False.
        ''' </summary>
        Private Function IsTreeStructureNodesHierarchy(BInfo As BusinessObjectInfo) As Boolean
            '
            ' Test if table is in the BusinessObject
            '
            For Each strTableName As String In Split(BInfo.Tables, ";")
                If String.Equals(strTableName, Me.m_HierarchicalTableName, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next strTableName
        End Function

        ''' <summary>
        ''' Hierarchy edits need an ID column, a control that is not read-only through its parent,
        ''' and saving allowed. Grids with a parent column are then allowed. Grids without one also
        ''' need a hierarchical table name. If the container's business object includes the
        ''' tree-structure table, that business item must not be locked; otherwise the grid must
        ''' have no SQL of its own.
        ''' </summary>
        Private Function MoveEnabled() As Boolean
            If Me.m_IDColumn = "" Then
                Return False
            ElseIf Me.ROByParent Then
                Return False
            ElseIf Not Me.m_HierarchicalAllowSave Then
                Return False
            ElseIf Me.m_HierarchicalParentColumn = "" Then
                If Me.m_HierarchicalTableName = "" Then
                    Return False
                End If
                If InStr(Me.Container.BusinessItem.BusinessObject.Tables.ToLower(Globalization.CultureInfo.InvariantCulture), "tbw2treestructures") > 0 Then
                    If Me.Container.BusinessItem.Locked Then
                        Return False
                    End If
                Else
                    If Me.m_SQL <> "" Then Return False
                End If
            End If
            Return True
        End Function


        ''' <summary>
        ''' Adds to MoveEnabled that the grid is not filtered. When HierarchyColumnsMustBeSet is
        ''' True it also needs either a parent column or both the order and level columns in the
        ''' table.
        ''' </summary>
        Private Function DoActionsOnHierarchy(Optional HierarchyColumnsMustBeSet As Boolean = False) As Boolean

            Return Me.MoveEnabled _
                AndAlso (Not Me.IsFiltered) _
                        AndAlso (Not HierarchyColumnsMustBeSet OrElse Me.m_HierarchicalParentColumn <> "" _
                            OrElse (Me.m_Table.Columns(Me.m_HierarchicalOrderColumn) AndAlso Me.m_Table.Columns(Me.m_HierarchicalLevelColumn)))

        End Function

        ''' <summary>
        ''' The tree-structure ID is set only when the container's item is not new. Any failure
        ''' setting the property is ignored. The item and its placement info stay in
        ''' m_HierarchicalCreatedItems until HierarchicalNewItemClosedHandler removes them, which
        ''' also detaches both handlers added here.
        ''' </summary>
        Private Sub AddToHierarchicalCreatedItems(BItem As BusinessItem, AHII As AddHierarchicalItemInfo)
            Try
                If Not Me.Container.ControlDataProvider.IsNew Then
                    BItem.Properties("TreeStructureNode_TreeStructure_ID").Value = Me.Container.BusinessItem.ID
                End If
            Catch
            End Try
            Me.m_HierarchicalCreatedItems.Add(BItem, AHII)

            AddHandler BItem.AfterSave, AddressOf Me.HierarchicalNewItemSavedHandler
            AddHandler BItem.Closed, AddressOf Me.HierarchicalNewItemClosedHandler
        End Sub

        ''' <summary>
        ''' Fills AHII with where the new node goes and returns a script of up to two statements.
        ''' The first shifts the following orders up by one and the second sets the level, order and
        ''' parents of the new row. The new node follows the current row, or else the last child of
        ''' the root node (index 0). With neither, it is appended after the highest order.
        ''' </summary>
        Private Function GetHierarchicalNewScript(ByRef AHII As AddHierarchicalItemInfo) As OblaTec.BW2Browser.Database.DBScript
            Dim Node As TGNodes.Node
            If (Me.m_Table.CurrentRowIndex >= 0) AndAlso (Me.m_Table.CurrentRowIndex < Me.m_Table.RowCount) Then
                AHII.AfterKey = CStr(Me.m_Table.GetValue(Me.m_Table.CurrentRowIndex, Me.m_IDColumn))
            Else
                Node = Me.m_RowNodes.Item(0)
                If Node.ChildCount > 0 Then
                    AHII.AfterKey = Me.m_RowNodes.Item(Node.Children(Node.ChildCount - 1)).Key
                Else
                    AHII.AfterKey = ""
                End If
            End If

            Dim DBScript As Database.DBScript = Me.Container.ControlDataProvider.Portal.CreateDBScript()

            If AHII.AfterKey <> "" Then
                Node = Me.m_RowNodes.Item(AHII.AfterKey)
                AHII.AfterOrder = CInt(Me.m_Table.GetValue(Node.DataLink, Me.m_HierarchicalOrderColumn))
                ' AfterOrder is advanced over every following node deeper than the anchor, so the
                ' new node lands after the anchor's whole subtree. Example: anchor order 4 with
                ' descendants at 5 and 6 gives AfterOrder 6 and a new order of 7.
                Dim afterNextIndex As Integer = Node.NextHierarchal(False)
                While afterNextIndex > 0
                    If Me.m_RowNodes.Item(afterNextIndex).Level > Node.Level Then
                        AHII.AfterOrder += 1
                        afterNextIndex = Me.m_RowNodes.Item(afterNextIndex).NextHierarchal(False)
                    Else
                        afterNextIndex = 0
                    End If
                End While
                DBScript.AddSQL("UPDATE tbw2TreeStructuresNodes SET TreeStructureNode_Order = TreeStructureNode_Order + 1 WHERE TreeStructureNode_Order > " & CStr(AHII.AfterOrder) & " AND TreeStructureNode_TreeStructure_ID = " & CStr(Me.Container.BusinessItem.ID))
            Else
                ' With no anchor, AfterOrder becomes the maximum of its incoming value and all
                ' order values in the table. No shift statement is needed because nothing follows.
                Dim ColumnOrderIndex As Integer = Me.m_Table.Columns.Column(Me.m_HierarchicalOrderColumn).Index
                For i As Integer = 0 To Me.m_Table.RowCount - 1
                    AHII.AfterOrder = Math.Max(AHII.AfterOrder, CInt(Me.m_Table.GetValue(i, ColumnOrderIndex)))
                Next
            End If

            Dim strSQL As String

            strSQL = "UPDATE tbw2TreeStructuresNodes SET "
            strSQL &= "TreeStructureNode_TreeStructure_ID = " & Me.Container.BusinessItem.ID & ", "
            If AHII.AfterKey <> "" Then
                ' A new node takes the anchor's level, so it becomes a sibling of the anchor, or
                ' level 1 at the root.
                strSQL &= "TreeStructureNode_Level = " & Node.Level & ", "
                AHII.Level = Node.Level
            Else
                strSQL &= "TreeStructureNode_Level = 1, "
                AHII.Level = 1
            End If
            strSQL &= "TreeStructureNode_Order = " & (AHII.AfterOrder + 1) & ", "
            strSQL &= "TreeStructureNode_HasChildren = 0, "

            If AHII.AfterKey <> "" Then
                strSQL &= "TreeStructureNode_ParentItems = '" & Me.GetParents(Me.m_RowNodes, Node) & "' "
            Else
                strSQL &= "TreeStructureNode_ParentItems = '' "
            End If
            ' Unlike the other statements, the target row is named by this script token rather
            ' than by a literal ID.
            strSQL &= " WHERE TreeStructureNode_ID = [{ResultSet.Items.Item_ID}]"

            DBScript.AddSQL(strSQL)

            Return DBScript
        End Function

        ''' <summary>
        ''' Runs after a tracked new item is saved. Without a parent column, it rebuilds locally
        ''' what the database script did: it adds a table row and a root node, relinks the node
        ''' after the anchor, and shifts table orders above AfterOrder. It then fills level, order,
        ''' children flag and parents, and selects the row. With a parent column it only reorders
        ''' under the stored parent node. The Finally ends the hourglass even on the early Returns.
        ''' </summary>
        Private Sub HierarchicalNewItemSavedHandler(sender As BusinessItem)
            Try
                Me.m_App.Hourglass()
                If Me.m_HierarchicalParentColumn = "" Then

                    If Not Me.DoActionsOnHierarchy(True) Then Return

                    Dim AHII = CType(Me.m_HierarchicalCreatedItems(sender), AddHierarchicalItemInfo)

                    Me.m_Table.Rows.Add(1)
                    Dim Datalink As Integer = Me.m_Table.RowCount - 1

                    ' Only properties whose name matches a table column are copied. The ID column
                    ' is then set explicitly from the saved item.
                    For Each dict As DictionaryEntry In sender.Properties
                        Dim objProperty As BusinessProperty = CType(dict.Value, BusinessProperty)
                        If Me.m_Table.Columns(objProperty.Name) Then
                            Me.m_Table.SetValue(Datalink, objProperty.Name, objProperty.Value)
                        End If
                    Next dict

                    'Add the itemid
                    Me.m_Table.SetValue(Datalink, Me.m_IDColumn, sender.ID)

                    'Add the node
                    Me.m_RowNodes.Add(0, CStr(sender.ID), Datalink, "", "")

                    If AHII.AfterKey <> "" Then
                        'Change the links so that this node and the following nodes are changed
                        Me.m_RowNodes.SetNewNext(AHII.AfterKey, CStr(sender.ID))

                        ' Mirrors the first statement of GetHierarchicalNewScript, so table orders
                        ' stay in step with the database.
                        Dim currentOrderIndex As Integer = Me.m_Table.Columns.Column(Me.m_HierarchicalOrderColumn).Index
                        Dim currentOrder As Integer
                        For currentRowIndex As Integer = 0 To Me.m_Table.RowCount - 1
                            currentOrder = CInt(Me.m_Table.GetValue(currentRowIndex, currentOrderIndex))
                            If currentOrder > AHII.AfterOrder Then
                                Me.m_Table.SetValue(currentRowIndex, currentOrderIndex, currentOrder + 1)
                            End If
                        Next
                    End If

                    'And link
                    Dim Node As TGNodes.Node = Me.m_RowNodes.Item(CStr(sender.ID))
                    Me.m_Table.SetValue(Datalink, Me.m_HierarchicalLevelColumn, Node.Level)
                    Me.m_Table.SetValue(Datalink, Me.m_HierarchicalOrderColumn, AHII.AfterOrder + 1)
                    If Me.m_Table.Columns("TreeStructureNode_HasChildren") Then
                        Me.m_Table.SetValue(Datalink, "TreeStructureNode_HasChildren", Node.ChildCount > 0)
                    End If
                    If Me.m_Table.Columns("TreeStructureNode_ParentItems") Then
                        Me.m_Table.SetValue(Datalink, "TreeStructureNode_ParentItems", Me.GetParents(Me.m_RowNodes, Node))
                    End If

                    Me.SelectCurrentRow(Datalink, False, False, False, True)

                    ' Scroll range, layout and painting are updated after the row count changed.
                    Me.CalcScrollVertical()
                    Me.OnResize(Me.Position, Me.Size)
                    Me.Refresh()

                Else
                    If Not DoActionsOnHierarchy() Then Return
                    Dim AHII = CType(Me.m_HierarchicalCreatedItems(sender), AddHierarchicalItemInfo)
                    Me.UpdateNodeOrder(Me.m_RowNodes.Item(AHII.ParentNodeIndex), AHII.AfterKey)
                End If
            Finally
                Me.m_App.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Ignores items it is not tracking. A saved item (ID not 0) is selected directly in a flat
        ''' hierarchy, or stored in m_NewItemID when a parent column is used. In every tracked case
        ''' the handlers are detached and the entry is removed.
        ''' </summary>
        Private Sub HierarchicalNewItemClosedHandler(sender As BusinessItem)

            If Not Me.m_HierarchicalCreatedItems.ContainsKey(sender) Then Return

            If sender.ID <> 0 Then

                If Me.m_HierarchicalParentColumn = "" Then
                    For iRow = 0 To Me.m_Table.RowCount - 1
                        If CLng(Me.m_Table.GetValue(iRow, Me.m_IDColumn)) = sender.ID Then
                            Me.SelectCurrentRow(iRow, False, False, False, True)
                            Exit For
                        End If
                    Next iRow
                Else
                    Me.m_NewItemID = sender.ID
                End If

            End If

            RemoveHandler sender.AfterSave, AddressOf Me.HierarchicalNewItemSavedHandler
            RemoveHandler sender.Closed, AddressOf Me.HierarchicalNewItemClosedHandler

            Me.m_HierarchicalCreatedItems.Remove(sender)

        End Sub

        ''' <summary>
        ''' Builds one UPDATE statement that writes a node's current level, the given order, its
        ''' children flag and its parents string. A missing node collection or a negative index
        ''' gives an empty string.
        ''' </summary>
        Private Function GetUpdateCurrentNodeStatement(Nodes As TGNodes, NodeIndex As Integer, Order As Integer) As String
            If Nodes Is Nothing Then
                Return ""
            End If
            If NodeIndex < 0 OrElse NodeIndex > Nodes.Count Then
                Return ""
            End If

            Dim Node As TGNodes.Node = Nodes.Item(NodeIndex)

            Dim strSQL As String

            strSQL = "UPDATE tbw2TreeStructuresNodes SET "
            strSQL &= "TreeStructureNode_TreeStructure_ID = " & Me.Container.BusinessItem.ID & ", "
            strSQL &= "TreeStructureNode_Level = " & Node.Level & ", "
            strSQL &= "TreeStructureNode_Order = " & Order & ", "
            ' HasChildren
            If Node.ChildCount > 0 Then
                strSQL &= "TreeStructureNode_HasChildren = 1, "
            Else
                strSQL &= "TreeStructureNode_HasChildren = 0, "
            End If
            ' ParentItems
            strSQL &= "TreeStructureNode_ParentItems = '" & Me.GetParents(Nodes, Node) & "' "
            strSQL &= " WHERE TreeStructureNode_ID = " & Node.Key

            Return strSQL
        End Function


#End Region '' Methods

        ''' <summary>
        ''' Builds m_RowNodes from the table rows in table order, using the level column to find
        ''' each row's parent. Returns Nothing when the order, level or ID column is missing.
        ''' Otherwise it returns the rows whose parent could not be found; each of these is added as
        ''' a root node keyed by its data row index.
        ''' </summary>
        Private Function CreateNodesStructure() As Hashtable
            If Not Me.m_Table.Columns(Me.m_HierarchicalOrderColumn) Then Exit Function
            If Not Me.m_Table.Columns(Me.m_HierarchicalLevelColumn) Then Exit Function
            If Not Me.m_Table.Columns(Me.m_IDColumn) Then Exit Function

            Dim ColumnOrderIndex As Integer = Me.m_Table.Columns.Column(Me.m_HierarchicalOrderColumn).Index
            Dim ColumnLevelIndex As Integer = Me.m_Table.Columns.Column(Me.m_HierarchicalLevelColumn).Index
            Dim ColumnParentItemsIndex As Integer = Me.m_Table.Columns.Column(Me.m_IDColumn).Index

            ' LevelsArray(n) holds the node index of the last node added at level n. Unset entries
            ' are 0, so level 1 rows attach to the node at index 0. A level below 1 or above 500
            ' throws on the array access, which marks the row as an error.
            Dim LevelsArray() As Integer
            ReDim LevelsArray(500)

            Dim ParentNodeIndex As Integer
            Dim PreviousLevel As Integer = 0
            Dim CurrentLevel As Integer
            Dim CurrentDatalink As Integer
            Dim CurrentKey As Long
            Dim Hashtab As New Hashtable
            Dim RowError As Boolean

            Me.m_RowNodes.Clear()

            For CurrentDatalink = 0 To Me.m_Table.RowCount - 1

                Dim CurrentOrder As Integer = CInt(Me.m_Table.GetValue(CurrentDatalink, ColumnOrderIndex))
                CurrentLevel = CInt(Me.m_Table.GetValue(CurrentDatalink, ColumnLevelIndex))
                ' The node key is read from the ID column, despite the index variable's name.
                CurrentKey = CLng(Me.m_Table.GetValue(CurrentDatalink, ColumnParentItemsIndex))
                RowError = False

                'Determine the parent
                If CurrentLevel <> PreviousLevel Then
                    If CurrentLevel > PreviousLevel Then
                        Try
                            ParentNodeIndex = LevelsArray(PreviousLevel)
                        Catch
                            RowError = True
                            Hashtab.Add(CurrentDatalink, CurrentDatalink)
                        End Try
                    Else
                        Try
                            ParentNodeIndex = LevelsArray(CurrentLevel - 1)
                        Catch
                            RowError = True
                            Hashtab.Add(CurrentDatalink, CurrentDatalink)
                        End Try
                    End If

                End If

                If Not RowError Then
                    Dim strKey As String = ""

                    strKey = CStr(CurrentKey)

                    ' Insert the node
                    Me.m_RowNodes.Add(ParentNodeIndex, strKey, CurrentDatalink, "", "")

                    LevelsArray(CurrentLevel) = Me.m_RowNodes.Item(strKey).Index

                    PreviousLevel = CurrentLevel

                End If

            Next

            If Hashtab.Count > 0 Then
                For Each ObjHashtab As DictionaryEntry In Hashtab
                    Me.m_RowNodes.Add(0, CStr(ObjHashtab.Key), CInt(ObjHashtab.Key), "", "") 'Add a root

                Next
            End If
            Return Hashtab
        End Function

        ''' <summary>
        ''' Adds the node for LevelOrders(Index) under its parent key, then recurses into each
        ''' child. The child's Datalink is used as its position in LevelOrders. The updated entry,
        ''' with Added set, is written back into the array after its children are added.
        ''' </summary>
        Private Sub SetNode(ByRef LevelOrders() As Tools.TableUtilities.LevelOrder, Index As Integer)
            Dim LevelOrder As OblaTec.BW2Browser.Tools.TableUtilities.LevelOrder = LevelOrders(Index)
            Me.m_RowNodes.Add(LevelOrder.ParentKey, LevelOrder.Key, LevelOrder.Datalink, "", "")
            LevelOrder.Added = True
            If LevelOrder.Children.Count > 0 Then
                For i As Integer = 0 To LevelOrder.Children.Count - 1
                    Me.SetNode(LevelOrders, LevelOrders(CInt(LevelOrder.Children(i))).Datalink)
                Next i
            End If
            LevelOrders(Index) = LevelOrder
        End Sub

    End Class

End Namespace
