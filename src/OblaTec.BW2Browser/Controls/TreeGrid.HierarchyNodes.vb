' Keeps a tree grid's hierarchy and its backing database in step when rows are moved, reparented
' or reordered, and derives per-node display values from the node tree. Changes are collected as
' UPDATE statements in a DBScript through UpdateNode, which also writes each value into the
' in-memory table. The script is then executed, and RefreshHierarchyAfterMoving recomputes
' indentation, WBS codes and parent aggregates. Full-tree walks start at the first child of node 0
' and follow NextHierarchal(False) until it returns zero or less, so node 0 serves as the root.
' Order values are either renumbered from 1 within each sibling group or, for decimal columns,
' placed halfway between neighbours.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.TableUtilities
Imports OblaTec.BW2Browser.Controls.Grid


Namespace Controls
    Partial Public Class TreeGrid
        Inherits Forms.Control

#Region "Declarations"

#Region "Columns"

#End Region

#End Region

#Region "Change Hierarchy Status"

#Region "Change Order"

        ''' <summary>
        ''' Moves the rows to the given local order without the parents. The parents are only mentionned so that user can know the current localization of the move
        ''' </summary>
        ''' <param name="Current">The current node</param>
        ''' <param name="Destination">The next node after the moved node</param>
        Private Sub MoveToNextLocalOrder(Current As TGNodes.Node, Destination As TGNodes.Node)
            ' The move is abandoned when DoActionsOnHierarchy(True) returns False, or when the
            ' destination lies under the moving node, because the node would then become its own
            ' ancestor.
            If Not DoActionsOnHierarchy(True) OrElse Destination.IsAncestor(Current.Key) Then
                DiscardMovingHierarchicalRow()
                Return
            ElseIf Destination.ParentIndex = Current.ParentIndex AndAlso Destination.ParentChildIndex = Current.ParentChildIndex - 1 Then
                ' When the destination is the sibling just before the current node under the same
                ' parent (for example destination child 2, current child 3), the move changes
                ' nothing, so it is discarded without touching the database.
                DiscardMovingHierarchicalRow()
                Return
            ElseIf LockBusinessItem() Then
                ' A True result from LockBusinessItem also cancels the move before any script is
                ' built.
                DiscardMovingHierarchicalRow()
                Return
            End If
            Try
                ' The hourglass is ended in the Finally block, so the cursor is restored even if
                ' building or running the script throws.
                m_App.Hourglass()
                Dim DBS As DBScript = MoveToNextLocalOrderInner(Current, Destination)
                Dim ErrMessage As String
                ' Execution errors are caught here so their message can be shown; a set ErrMessage
                ' sends control to the reload branch below.
                Try
                    DBS.Execute()
                Catch X As Exception
                    ErrMessage = X.Message
                End Try
                ' ErrMessage is never assigned on success, and VB treats Nothing as equal to "",
                ' so a successful run takes this branch.
                If ErrMessage = "" Then
                    ' After the database change, level and local order columns are recomputed in
                    ' the table from the parent column, and the grid is rebuilt from those values.
                    UpdateLevelOrder(m_Table, m_IDColumn, m_HierarchicalParentColumn, m_HierarchicalLevelColumn, m_HierarchicalLocalOrderColumn, True)
                    RefreshHierarchyAfterMoving()
                Else
                    ' On failure the data is reloaded so the grid does not keep showing a move the
                    ' database rejected.
                    MsgBox(ErrMessage)
                    RefreshDataInner(True, True)
                End If
            Finally
                m_App.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Writes the parent path to the table
        ''' </summary>
        Private Sub SetParentPath()
            ' Nothing is written when no parent path column is configured.
            If m_HierarchicalParentPathColumn = "" Then Return
            Dim PathColumn As String = m_HierarchicalParentPathColumn
            ' The table and ID column come from the path column, so each UPDATE targets the table
            ' that owns that column.
            Dim TableName As String = GetTableName(PathColumn)
            Dim IDColumnName As String = GetIDColumn(TableName)
            Dim DBS As DBScript = Container.ControlDataProvider.Portal.CreateDBScript
            ' All path updates go into one transaction that is committed when the script executes.
            DBS.AddBeginTransaction()
            Dim NodeIndex As Integer = m_RowNodes(0).Children(0)
            Do While NodeIndex > 0
                Dim N As Grid.TGNodes.Node = m_RowNodes(NodeIndex)
                ' Nodes with DataLink -1 have no table row and get no UPDATE, but the walk still
                ' continues through their descendants.
                If N.DataLink > -1 Then
                    Dim ParentPath As String = GetParents(m_RowNodes, N)
                    UpdateNode(DBS, N, DropUpdateType.ParentPath, TableName, PathColumn, IDColumnName, ParentPath)
                End If
                NodeIndex = N.NextHierarchal(False)
            Loop
            DBS.AddCommitAllTransactionsOnExecute()
            Try
                ' A failure is only traced; values already written to m_Table by UpdateNode remain
                ' in memory.
                DBS.Execute()
            Catch X As Exception
                Dim ErrMessage As String = X.Message
                TraceError(X)
            End Try
        End Sub

        ''' <summary>
        ''' Updates the parent path column for the given node recursively with its children
        ''' </summary>
        ''' <param name="DBS">The DB script</param>
        ''' <param name="Node">The starting node to update</param>
        ''' <param name="TableName">The table name to use</param>
        ''' <param name="ColumnName">The column path to be updated</param>
        ''' <param name="IDColumnName">The ID column name</param>
        Private Sub UpdateParentPathNode(DBS As DBScript, Node As TGNodes.Node, TableName As String, ColumnName As String, IDColumnName As String)
            ' Recursion is depth-first: each child's path is written before its own descendants,
            ' and a leaf ends the recursion.
            If Node.ChildCount <= 0 Then Return
            For I As Integer = 0 To Node.ChildCount - 1
                Dim C As TGNodes.Node = m_RowNodes(Node.Children(I))
                ' The path is read from the current tree, so this must run after the node has been
                ' attached to its new parent in m_RowNodes.
                Dim ParentPath As String = GetParents(m_RowNodes, C)
                UpdateNode(DBS, C, DropUpdateType.ParentPath, TableName, ColumnName, IDColumnName, ParentPath)
                UpdateParentPathNode(DBS, C, TableName, ColumnName, IDColumnName)
            Next
        End Sub

        ''' <summary>
        ''' Updates the parent path column for the given node recursively with its children
        ''' </summary>
        ''' <param name="DBS">The DB script</param>
        ''' <param name="Nodes">The nodes</param>
        ''' <param name="NodeIndex">The new node index</param>
        Private Sub UpdateParentItemsNode(DBS As DBScript, Nodes As TGNodes, NodeIndex As Integer)
            ' Writes the path of the node at NodeIndex and then of its whole subtree into DBS; the
            ' caller is responsible for executing the script.
            If m_HierarchicalParentPathColumn = "" Then Return
            Dim PathColumn As String = m_HierarchicalParentPathColumn
            Dim TableName As String = GetTableName(PathColumn)
            Dim IDColumnName As String = GetIDColumn(TableName)
            Dim N As TGNodes.Node = m_RowNodes(NodeIndex)
            Dim ParentPath As String = GetParents(m_RowNodes, N)
            UpdateNode(DBS, N, DropUpdateType.ParentPath, TableName, PathColumn, IDColumnName, ParentPath)
            UpdateParentPathNode(DBS, N, TableName, PathColumn, IDColumnName)
        End Sub

        ''' <summary>
        ''' Builds the parent path as the ancestor keys joined with ";", from the top level down,
        ''' excluding the node itself. Top-level nodes are level 1 and get "". Example: a level 3
        ''' node under key "10" (level 1) and key "25" (level 2) gets a two-slot array; "25" goes to
        ''' index 1, "10" to index 0, giving "10;25".
        ''' </summary>
        Private Function GetParents(Nodes As TGNodes, Node As TGNodes.Node) As String
            If Node.Level < 2 Then Return ""
            ' One slot per ancestor: a node at level L has L-1 ancestors, stored at indices 0 to
            ' L-2.
            Dim ParentList(Node.Level - 2) As String
            Dim ParentIndex As Integer
            ParentIndex = Node.ParentIndex
            ' Climbing stops at index 0, the root, which is never part of the path.
            Do While ParentIndex > 0
                Dim Parent As TGNodes.Node = Nodes(ParentIndex)

                ' A parent without a key keeps its slot as "", so the number of separators still
                ' matches the depth.
                ParentList(Parent.Level - 1) = If(Parent.Key, "")
                ParentIndex = Parent.ParentIndex
            Loop
            Return Join(ParentList, ";")
        End Function
        ''' <summary>
        ''' Gets the calculated hierarchical order for updating table
        ''' </summary>
        ''' <param name="Order">The current order</param>
        ''' <param name="NextOrder">The next order value after the new node to give new value to</param>
        ''' <param name="MinValue">The minimum value that hasn't to be reached to stop values recalculating</param>
        ''' <returns>The new order calculated value</returns>
        Private Function GetCalculatedOrder(Order As Double, NextOrder As Double, MinValue As Double) As Double
            ' When the two orders are within MinValue of each other, no midpoint is taken and
            ' MinValue itself is returned. The caller treats a result at or below MinValue as a
            ' signal to renumber. Example: 1.5 and 2 give 1.75, but 1.000001 and 1.000005 with
            ' MinValue 0.00001 give 0.00001.
            If Math.Abs(Order - NextOrder) <= MinValue Then
                Return MinValue
            End If
            Return (Order + NextOrder) / 2
        End Function

        ''' <summary>
        ''' Resets the node order starting from 1 recursively for this node and its children
        ''' </summary>
        ''' <param name="DBS">The DBScript to use</param>
        ''' <param name="Node">The node to starting from including the children</param>
        Private Sub ResetNodeOrder(DBS As DBScript, Node As TGNodes.Node)
            ' The custom order column, table and ID column take precedence; otherwise the order
            ' column is used, with its table and that table's ID column.
            If Not m_HierarchicalUpdateOrder OrElse Node.ChildCount <= 0 OrElse m_HierarchicalOrderColumn = "" Then Return
            Dim OrderColumn As String = m_HierarchicalCustomOrderColumn
            If OrderColumn = "" Then OrderColumn = m_HierarchicalOrderColumn
            Dim TableName As String = m_HierarchicalCustomOrderTableName
            If TableName = "" Then TableName = GetTableName(OrderColumn)
            Dim IDColumnName = m_HierarchicalCustomOrderIDColumn
            If IDColumnName = "" Then IDColumnName = GetIDColumn(TableName)
            For I As Integer = 0 To Node.ChildCount - 1
                Dim C As TGNodes.Node = m_RowNodes(Node.Children(I))
                ' Children are numbered 1, 2, 3 in their current tree order, and each nested
                ' sibling group restarts at 1.
                Dim Value As String = CStr(I + 1)
                UpdateNode(DBS, C, DropUpdateType.Order, TableName, OrderColumn, IDColumnName, Value)
                ResetNodeOrder(DBS, C)
            Next
        End Sub

        ''' <summary>
        ''' Updates the node ordering column
        ''' </summary>
        ''' <param name="MovingNode">The moving node</param>
        ''' <param name="DestinationNode">The node to set the new order of its new parent node by default if nothing found</param>
        ''' <param name="NodeIndexAfterDestination">The node index after the destination node</param>
        ''' <param name="AddAsParent">Gets/sets whether the node is added after its current parent or not</param>
        Private Sub UpdateNodeOrder(DBS As DBScript, MovingNode As TGNodes.Node, DestinationNode As TGNodes.Node, NodeIndexAfterDestination As Integer, Optional AddAsParent As Boolean = False)
            ' Without a custom order column, the local order column's type picks the style:
            ' integer types renumber, Double and Decimal compute an in-between value, and any
            ' other type writes nothing. A custom order column always uses renumbering.
            If Not m_HierarchicalUpdateOrder OrElse m_HierarchicalLocalOrderColumn = "" Then Return
            Dim OrderColumn As String = m_HierarchicalCustomOrderColumn
            Dim OrderStyle As LevelOrder.OrderStyle = TableUtilities.LevelOrder.OrderStyle.ResetOrder
            If OrderColumn = "" Then
                OrderColumn = m_HierarchicalLocalOrderColumn
                Select Case m_Table.Columns.Column(OrderColumn).DataType
                    Case DataTypeEnum.tInteger, DataTypeEnum.tLong, DataTypeEnum.tShort
                        OrderStyle = TableUtilities.LevelOrder.OrderStyle.ResetOrder
                    Case DataTypeEnum.tDouble, DataTypeEnum.tDecimal
                        OrderStyle = TableUtilities.LevelOrder.OrderStyle.CalculateOrder
                    Case Else
                        Return
                End Select
            End If
            Select Case OrderStyle
                Case TableUtilities.LevelOrder.OrderStyle.ResetOrder
                    ' Renumbers every sibling under the destination's parent from the tree, so the
                    ' moving node must already sit at its new position in m_RowNodes.
                    ResetNodeOrder(DBS, m_RowNodes(DestinationNode.ParentIndex))
                Case TableUtilities.LevelOrder.OrderStyle.CalculateOrder
                    Dim OrderTableName As String = m_HierarchicalCustomOrderTableName
                    If OrderTableName = "" Then OrderTableName = GetTableName(OrderColumn)
                    Dim OrderIDColumnName As String = m_HierarchicalCustomOrderIDColumn
                    If OrderIDColumnName = "" Then OrderIDColumnName = GetIDColumn(OrderTableName)
                    Dim CurrentOrder As Decimal = CDec(m_Table.GetValue(DestinationNode.DataLink, OrderColumn))
                    Dim MinValue As Double = 0.00001
                    Dim NewSortValue As Double
                    ' A following node exists only when the index falls inside m_RowNodes;
                    ' otherwise the node goes after the destination with no upper neighbour.
                    If NodeIndexAfterDestination >= 0 AndAlso NodeIndexAfterDestination < m_RowNodes.Count Then
                        Dim AfterParentOrder As Decimal = CDec(m_Table.GetValue(m_RowNodes(NodeIndexAfterDestination).DataLink, OrderColumn))
                        If AddAsParent Then
                            ' When added as parent, the new value is one above the following
                            ' node's order, for example 7 gives 8.
                            NewSortValue = CDbl(AfterParentOrder + Decimal.One)
                        Else
                            ' Otherwise the value is the midpoint between the destination and the
                            ' following node, for example 2 and 3 give 2.5.
                            NewSortValue = GetCalculatedOrder(CDbl(CurrentOrder), CDbl(AfterParentOrder), MinValue)
                        End If
                    Else
                        ' With no following node, the value is one above the destination, for
                        ' example 4 gives 5.
                        NewSortValue = CDbl(CurrentOrder + Decimal.One)
                    End If
                    ' A value at or below MinValue, from neighbours that are too close or from
                    ' non-positive orders, renumbers the whole sibling group instead.
                    If NewSortValue <= MinValue Then
                        ResetNodeOrder(DBS, m_RowNodes(DestinationNode.ParentIndex))
                        Return
                    End If
                    ' Only the moving node's row is updated; its siblings keep their values.
                    UpdateNode(DBS, MovingNode, DropUpdateType.Order, OrderTableName, OrderColumn, OrderIDColumnName, NewSortValue)
            End Select
        End Sub

        ''' <summary>
        ''' Updates the node ordering column
        ''' </summary>
        ''' <param name="Node">The new parent node</param>
        ''' <param name="AfterKey">the first new children key of the node</param>
        Private Sub UpdateNodeOrder(Node As TGNodes.Node, AfterKey As String)
            ' Unlike the overload above, this overload builds, commits and executes its own script
            ' instead of adding to a caller's script.
            If Not m_HierarchicalUpdateOrder OrElse (m_HierarchicalCustomOrderColumn = "" AndAlso m_HierarchicalLocalOrderColumn = "") Then Return
            Try
                If Node.ChildCount <= 0 Then Return
                Dim OrderColumn As String = m_HierarchicalCustomOrderColumn
                If OrderColumn = "" Then OrderColumn = m_HierarchicalOrderColumn
                Dim TableName As String = m_HierarchicalCustomOrderTableName
                If TableName = "" Then TableName = GetTableName(OrderColumn)
                Dim IDColumnName As String = m_HierarchicalCustomOrderIDColumn
                If IDColumnName = "" Then IDColumnName = GetIDColumn(TableName)
                Dim DBS As DBScript = Container.ControlDataProvider.Portal.CreateDBScript
                DBS.AddBeginTransaction()
                ' The commit is registered before any SQL is added; it takes effect when Execute
                ' runs.
                DBS.AddCommitAllTransactionsOnExecute()
                ' Add shifts every child after the AfterKey child by one, leaving a free slot
                ' right after it. Example: children A, B, C with AfterKey B become A=1, B=2, C=4,
                ' so 3 is left open.
                Dim Add As Integer = 0
                For I As Integer = 0 To Node.ChildCount - 1
                    Dim C As TGNodes.Node = m_RowNodes(Node.Children(I))
                    Dim Value As String = CStr(I + 1 + Add)
                    UpdateNode(DBS, C, DropUpdateType.Order, TableName, OrderColumn, IDColumnName, Value)
                    If C.Key = AfterKey Then
                        Add += 1
                    End If
                Next
                DBS.Execute()
            Catch Ex As Exception
                ' Errors are only traced, so a partial failure is not reported to the user.
                TraceError(Ex)
            End Try
        End Sub

#End Region

#Region "Change Parent"

        ''' <summary>
        ''' Updates node parent hierarchal column by giving it the new parent ID
        ''' </summary>
        ''' <param name="MovingNode">The moving node</param>
        ''' <param name="ParentNodeID">The parent node ID</param>
        Private Sub UpdateNodeParent(DBS As DBScript, MovingNode As TGNodes.Node, ParentNodeID As String)
            ' The custom parent column, table and ID column override the defaults, which are the
            ' hierarchical parent column, its table and that table's ID column.
            If Not m_HierarchicalUpdateParent Then Return
            Dim ParentLinkColumn As String = m_HierarchicalCustomParentColumn
            If ParentLinkColumn = "" Then ParentLinkColumn = m_HierarchicalParentColumn
            Dim TableName As String = m_HierarchicalCustomParentTableName
            If TableName = "" Then TableName = GetTableName(ParentLinkColumn)
            Dim IDColumnName As String = m_HierarchicalCustomParentIDColumn
            If IDColumnName = "" Then IDColumnName = GetIDColumn(TableName)
            ' An empty parent ID writes NULL, which makes the node top-level; any other ID is
            ' converted to Long, so a non-numeric ID throws.
            If ParentNodeID = "" Then
                UpdateNode(DBS, MovingNode, DropUpdateType.Parent, TableName, ParentLinkColumn, IDColumnName, Nothing)
            Else
                UpdateNode(DBS, MovingNode, DropUpdateType.Parent, TableName, ParentLinkColumn, IDColumnName, CLng(ParentNodeID))
            End If
            ' Expanded hierarchy maintenance applies only to numeric keys. The business object
            ' GUID comes from DefaultBusinessObjectGUID, or from a cache lookup for the moving
            ' item when that is empty.
            If IsNumeric(MovingNode.Key) Then
                Dim BOGUID As String = DefaultBusinessObjectGUID
                If BOGUID = "" Then BOGUID = DBS.Portal.Cache.GetItemBOGUID(CLng(MovingNode.Key))
                If HierarchicalTableTool.HasExpandedHierarchy(DBS.Portal, BOGUID) Then
                    ' The expanded hierarchy changes go into the same script, so they commit or
                    ' fail together with the parent update.
                    HierarchicalTableTool.ChangeExpandedHierarchyParents(DBS, CLng(ParentNodeID), CLng(MovingNode.Key))
                End If
            End If
        End Sub

#End Region

#Region "WBS Code"

#Region "Translation"

#Region "HasChildren"

        ''' <summary>
        ''' Sets whether a column that tells if the data row has children or not
        ''' </summary>
        Private Sub SetHasChildrenColumn()
            ' m_Table.Columns(name) is used as a test for whether the column exists. The flags are
            ' written only to the in-memory table; no SQL is produced.
            If Not m_Table.Columns(m_HierarchicalBW2HasChildrenColumn) Then Return
            Dim NodeIndex As Integer = m_RowNodes(0).Children(0)
            Do While NodeIndex > 0
                Dim N As TGNodes.Node = m_RowNodes(NodeIndex)
                ' Each row gets True when its node has at least one child; rows without a DataLink
                ' are skipped.
                If N.DataLink > -1 Then m_Table.SetValue(N.DataLink, m_HierarchicalBW2HasChildrenColumn, N.ChildCount > 0)
                NodeIndex = N.NextHierarchal(False)
            Loop
        End Sub

        ''' <summary>
        ''' Updates whether the node column that tells if the data row has children or not
        ''' </summary>
        ''' <param name="Nodes">The nodes collection</param>
        ''' <param name="NodeIndex">The node index</param>
        Private Sub UpdateHasChildrenNode(Nodes As TGNodes, NodeIndex As Integer)
            ' Single-node form of SetHasChildrenColumn, used after one node's child count has
            ' changed.
            If m_Table.Columns(m_HierarchicalBW2HasChildrenColumn) Then
                Dim N As TGNodes.Node = m_RowNodes(NodeIndex)
                If N.DataLink > -1 Then m_Table.SetValue(N.DataLink, m_HierarchicalBW2HasChildrenColumn, N.ChildCount > 0)
            End If
        End Sub

        ''' <summary>
        ''' Looks up the node by the row's ID value as a string key. The function returns False for
        ''' a leaf, and also when the lookup or conversion throws, since the exception is traced and
        ''' the default False is returned.
        ''' </summary>
        Public Function HasChildren(RowIndex As Integer) As Boolean
            Try
                If m_RowNodes(CStr(m_Table.GetValue(RowIndex, m_IDColumn))).ChildCount > 0 Then
                    Return True
                End If
            Catch X As Exception
                m_Portal.Trace.BW2Trace(X, Me)
            End Try
        End Function

        ''' <summary>
        ''' Returns the child keys as Int64 in child order. The result is Nothing for a leaf, or
        ''' when an error occurs, including a non-numeric key.
        ''' </summary>
        Public Function GetChildren(RowIndex As Integer) As Int64()
            Try

                Dim N As TGNodes.Node = m_RowNodes(CStr(m_Table.GetValue(RowIndex, m_IDColumn)))
                If N.ChildCount > 0 Then
                    Dim K(N.ChildCount - 1) As Int64
                    For I As Integer = 0 To N.ChildCount - 1
                        Dim Key As String = m_RowNodes(N.Children(I)).Key
                        ' An empty key is returned as 0 instead of failing the conversion.
                        If Key = "" Then Key = "0"
                        K(I) = CLng(Key)
                    Next
                    Return K
                End If
            Catch X As Exception
                m_Portal.Trace.BW2Trace(X, Me)
            End Try
        End Function
#End Region

#Region "Calculation"

        ''' <summary>
        ''' Calculates local parent numeric values
        ''' </summary>
        ''' <param name="Column">The column to be calculated</param>
        ''' <param name="Node">The node to be calculated from</param>
        ''' <returns>The column value local node</returns>
        Private Function SetLocalNumericValues(Column As Grid.TGHeaders.TGHeader, Node As TGNodes.Node) As Object
            ' Min and max start at the extreme Decimal values so the first child value replaces
            ' them. A sentinel still in place at the end means no numeric value was found, and the
            ' result becomes 0.
            Dim MinValue As Decimal = Decimal.MaxValue
            Dim MaxValue As Decimal = Decimal.MinValue
            Dim Value As Object = Nothing
            ' Count starts at the number of direct children; a nested parent's computed value is
            ' added to it only in the count branch.
            Dim Count As Integer = Node.ChildCount
            If Column.m_CalculateSum OrElse Column.m_CalculateAverage OrElse Column.m_CalculateMax OrElse Column.m_CalculateMin Then
                For I As Integer = 0 To Node.ChildCount - 1
                    Dim ChildNode As Grid.TGNodes.Node = m_RowNodes(Node.Children(I))
                    ' A child that has children is computed recursively first and stores its own
                    ' local value; its aggregate is used here instead of its table value.
                    If ChildNode.ChildCount > 0 Then
                        Dim ChildValue As Decimal = CDec(SetLocalNumericValues(Column, ChildNode))
                        If Column.m_CalculateSum OrElse Column.m_CalculateAverage Then
                            ' CDec(Nothing) is 0, so the first addition starts the sum from zero.
                            Value = CDec(Value) + ChildValue
                        ElseIf Column.m_CalculateCount Then
                            Count += CInt(ChildValue)
                        ElseIf Column.m_CalculateMax Then
                            MaxValue = Math.Max(MaxValue, ChildValue)
                        ElseIf Column.m_CalculateMin Then
                            MinValue = Math.Min(MinValue, ChildValue)
                        End If
                    Else
                        Dim DataLink As Integer = ChildNode.DataLink
                        ' Leaf values are read only when the column exists and DataLink is a valid
                        ' row; non-numeric values are skipped.
                        If m_Table.Columns(Column.FieldName) AndAlso DataLink >= 0 AndAlso DataLink < m_Table.RowCount Then
                            Dim ChildValue As Object = m_Table.GetValue(DataLink, Column.FieldName)
                            If IsNumeric(ChildValue) Then
                                Dim D As Decimal = CDec(ChildValue)
                                If Column.m_CalculateSum OrElse Column.m_CalculateAverage Then
                                    Value = CDec(Value) + D
                                ElseIf Column.m_CalculateMax Then
                                    MaxValue = Math.Max(MaxValue, D)
                                ElseIf Column.m_CalculateMin Then
                                    MinValue = Math.Min(MinValue, D)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' For a sum, the accumulated Value is kept as it is.
            If Column.m_CalculateSum Then

            ElseIf Column.m_CalculateCount Then
                Value = Count
            ElseIf Column.m_CalculateAverage Then
                ' The average divides the total by the direct child count, for example children 2,
                ' 4, 6 give 12 / 3 = 4. A nested parent adds its own average to the total as a
                ' single value.
                Value = CDec(Value) / Count
            ElseIf Column.m_CalculateMax Then
                If MaxValue = Decimal.MinValue Then
                    Value = 0
                Else
                    Value = MaxValue
                End If
            ElseIf Column.m_CalculateMin Then
                If MinValue = Decimal.MaxValue Then
                    Value = 0
                Else
                    Value = MinValue
                End If
            End If
            ' The result is stored as this node's local value for the column's field index, then
            ' returned to the parent's level of recursion.
            m_RowNodes.SetLocalValue(Node.Index, Column.m_FieldIndex, Value)
            Return Value
        End Function

        ''' <summary>
        ''' Calculates local parent date values
        ''' </summary>
        ''' <param name="Column">The column to be calculated</param>
        ''' <param name="Node">The node to be calculated from</param>
        ''' <returns>The column value local node</returns>
        Private Function SetLocalDateValues(Column As Grid.TGHeaders.TGHeader, Node As TGNodes.Node) As Object
            ' Children are visited only for max and min, so a count reports just the direct child
            ' count. When no date is found, max stays Date.MinValue and min stays Date.MaxValue.
            Dim MinValue As Date = Date.MaxValue
            Dim MaxValue As Date = Date.MinValue
            Dim Value As Object = Nothing
            Dim Count As Integer = Node.ChildCount
            If Column.m_CalculateMax OrElse Column.m_CalculateMin Then
                For I As Integer = 0 To Node.ChildCount - 1
                    Dim ChildNode As Grid.TGNodes.Node = m_RowNodes(Node.Children(I))
                    If ChildNode.ChildCount > 0 Then
                        ' A nested parent is computed recursively first, and its max or min date
                        ' is then compared like a leaf value.
                        Dim ChildValue As Object = SetLocalDateValues(Column, ChildNode)
                        If Column.m_CalculateCount Then
                            Count += CInt(ChildValue)
                        ElseIf Column.m_CalculateMax Then
                            If MaxValue.CompareTo(CDate(ChildValue)) < 0 Then MaxValue = CDate(ChildValue)
                        ElseIf Column.m_CalculateMin Then
                            If MinValue.CompareTo(CDate(ChildValue)) > 0 Then MinValue = CDate(ChildValue)
                        End If
                    Else
                        Dim DataLink As Integer = ChildNode.DataLink
                        If m_Table.Columns(Column.FieldName) AndAlso DataLink >= 0 AndAlso DataLink < m_Table.RowCount Then
                            Dim ChildValue As Object = m_Table.GetValue(DataLink, Column.FieldName)
                            ' Only values that IsDate accepts take part; other values are ignored.
                            If IsDate(ChildValue) Then
                                Dim D As Date = CDate(ChildValue)
                                If Column.m_CalculateMax Then
                                    If MaxValue.CompareTo(D) < 0 Then MaxValue = D
                                ElseIf Column.m_CalculateMin Then
                                    If MinValue.CompareTo(D) > 0 Then MinValue = D
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            If Column.m_CalculateCount Then
                Value = Count
            ElseIf Column.m_CalculateMax Then
                Value = MaxValue
            ElseIf Column.m_CalculateMin Then
                Value = MinValue
            End If
            m_RowNodes.SetLocalValue(Node.Index, Column.m_FieldIndex, Value)
            Return Value
        End Function

        ''' <summary>
        ''' Calculates local parent fields values
        ''' </summary>
        ''' <param name="FromNode">Gets/sets the node to start from</param>
        Private Sub SetLocalValues(FromNode As TGNodes.Node)
            Try
                ' Leaves have nothing to aggregate. Called with node 0, the recursion inside the
                ' typed helpers reaches every parent in the tree.
                If FromNode.ChildCount <= 0 Then Return
                For I As Integer = 0 To m_ColumnHeaders.Count - 1
                    Dim Column As Grid.TGHeaders.TGHeader = m_ColumnHeaders(I)
                    ' Only columns flagged ToCalculate and not m_CalculateEmpty are computed.
                    ' Numeric and date types use their own helpers; other data types are ignored.
                    If Column.ToCalculate AndAlso Not Column.m_CalculateEmpty Then
                        Select Case m_Table.Columns.Column(Column.FieldName).DataType
                            Case DataTypeEnum.tInteger, DataTypeEnum.tLong, DataTypeEnum.tShort, DataTypeEnum.tDouble, DataTypeEnum.tDecimal
                                SetLocalNumericValues(Column, FromNode)
                            Case DataTypeEnum.tDate
                                SetLocalDateValues(Column, FromNode)
                        End Select
                    End If
                Next
            Catch X As Exception
                ' An exception stops the remaining columns and is only traced.
                TraceError(X)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Sets the code column values
        ''' </summary>
        ''' <remarks>The column contains the Work breakdown structure hierarchal code</remarks>
        Private Sub SetCodeColumn()
            ' The "RefreshingWBSCode" event is raised first; a handler that sets Handled takes
            ' over, and the built-in codes are not written.
            Dim E As New ControlEventArg("RefreshingWBSCode", Nothing)
            Container.RaiseControlEvent(Me, E)
            If E.Handled OrElse Not m_Table.Columns(m_HierarchicalBW2CodeColumn) Then Return
            Dim NodeIndex As Integer = m_RowNodes(0).Children(0)
            ' ParentIndexes holds the 1-based position at each level along the current path, with
            ' 51 slots. Because the walk is depth-first, the entries for shallower levels still
            ' belong to the current node's ancestors.
            Dim ParentIndexes(50) As String
            Do While NodeIndex > 0
                Dim N As TGNodes.Node = m_RowNodes(NodeIndex)
                Dim C As Integer = N.DataLink
                ' Each position is recorded even for nodes without a DataLink, so the codes of
                ' their descendants stay correct.
                ParentIndexes(N.Level - 1) = CStr(N.ParentChildIndex + 1)
                If C > -1 Then
                    Dim Code As String = ""
                    For I As Integer = 0 To N.Level - 1
                        ' Positions are joined with dots from the top level down, for example the
                        ' third child of the second child of the first top-level node gets
                        ' "1.2.3".
                        If I < N.Level - 1 Then Code &= ParentIndexes(I) & "." Else Code &= ParentIndexes(I)
                    Next
                    m_Table.SetValue(C, m_HierarchicalBW2CodeColumn, Code)
                End If
                NodeIndex = N.NextHierarchal(False)
            Loop
        End Sub

#End Region

        ''' <summary>
        ''' Updates a node in the table
        ''' </summary>
        ''' <param name="DBS">The script to use</param>
        ''' <param name="Node">The node to update</param>
        ''' <param name="Type">The update type</param>
        ''' <param name="TableName">The table name</param>
        ''' <param name="ColumnName">The column name</param>
        ''' <param name="IDColumnName">The ID column name</param>
        ''' <param name="Value">The new value</param>
        Private Sub UpdateNode(DBS As DBScript, Node As TGNodes.Node, Type As DropUpdateType, TableName As String, ColumnName As String, IDColumnName As String, Value As Object)
            ' Builds the UPDATE with the node key inserted as it is and the value formatted by
            ' CDBStr; a Nothing value writes NULL.
            Dim SQLString As String = "UPDATE " & TableName & " SET "
            If Value Is Nothing Then
                SQLString &= ColumnName & "=" & "NULL" & " WHERE " & IDColumnName & " = " & Node.Key
                DBS.AddSQL(SQLString)
            Else
                SQLString &= ColumnName & "=" & CDBStr(Value) & " WHERE " & IDColumnName & " = " & Node.Key
                DBS.AddSQL(SQLString)
            End If
            ' The same value is written into the matching table row so the grid shows the change
            ' before the script runs. ColumnName & "" turns a Nothing column name into "" for the
            ' existence check.
            If m_Table.Columns(ColumnName & "") AndAlso Node.DataLink >= 0 AndAlso Node.DataLink < m_Table.RowCount Then
                m_Table.SetValue(Node.DataLink, ColumnName, Value)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Refreshes the hierarchy and the class data after moving in grid
        ''' </summary>
        Private Sub RefreshHierarchyAfterMoving()
            ' With a parent column but no local order column, the nodes are rebuilt by
            ' SetNodes(True). Otherwise the existing tree is kept, and only WBS codes and parent
            ' aggregates are recomputed from the root.
            SetRowIndentions()
            If m_HierarchicalParentColumn <> "" AndAlso m_HierarchicalLocalOrderColumn = "" Then
                SetNodes(True)
            Else
                SetCodeColumn()
                SetLocalValues(m_RowNodes(0))
            End If
            ' The remaining steps refresh the current node, indent and outdent state, scrolling,
            ' layout and record count. The view scrolls only when the selection is out of sight,
            ' and Refresh repaints last.
            SetCurrentNodeIndex()
            SetIndentOutdentEnabled()
            CalcScrollVertical()
            OnResize(Position, Size)
            UpdateRecordCount()
            If Not SelectionVisible() Then
                ScrollToSelection()
            End If
            Refresh()
        End Sub

#End Region

    End Class

End Namespace
