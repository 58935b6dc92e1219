Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Comparators
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.TableUtilities
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls.Grid.TreeGridPrint
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global

Namespace Controls
Partial Public Class TreeGrid
  Inherits Control
  Implements IScrollable, IFilterable, IUpdatableGridInfo

#Region "Get Only Props"

#Region "m_Table"
#End Region

#End Region

#Region "Hierarchical Grid"

#Region "Build Hierarchical Structure"

  Private Function CreateNodesStructureLocalOrder() As Hashtable
    '************************************************************************************
    '** Description:	It creates the Hierarchical structure of codes to be displayed
    '**              and assigns it to the grid. 
    '**              This function is meant for extreme cases when using stored Order columns
    '**              cannot be done. Since it is less efficient than the other function that reorders
    '**              the whole table, this function will not reorder the table. This makes the cost
    '**              of executing this function much higher though (in comparison to the cost of reordering
    '**              the table and calling the simpler function.
    '** Retuns:	    a hashtable containing the keys of the graph cycles and of the orphan nodes
    '**              added as roots, so that the caller can filter on nodes not affected by cycles.
    '**              Empty hashtable if none.
    '************************************************************************************
    Dim cycleElements As Hashtable

    ' Clear all nodes
    m_RowNodes.Clear()

    ' Result keys are IDs as strings: duplicate IDs first, then orphan roots.
    cycleElements = New Hashtable
    Try
      Dim tableElements As Hashtable = New Hashtable
      ' With no rows the array is empty, no loop runs and an empty hashtable is returned.
      Dim levelOrderList(m_Table.RowCount - 1) As TableUtilities.LevelOrder
      Dim i As Integer
      For i = 0 To m_Table.RowCount - 1
        Dim key As Long = CLng(m_Table.GetValue(i, m_IDColumn))
        Dim parentKey As Long = CLng(m_Table.GetValue(i, m_HierarchicalParentColumn))

        levelOrderList(i) = New TableUtilities.LevelOrder(CStr(key), CStr(parentKey), i)
        ' The first row with a given ID owns it. The next row with the same ID is recorded only in
        ' cycleElements.
        If Not tableElements.ContainsKey(key) Then
          tableElements.Add(key, i)
        ElseIf Not cycleElements.ContainsKey(CStr(key)) Then
          cycleElements.Add(CStr(key), i)
        End If
      Next i

      'Set children
      Dim index, parentElemIndex As Integer
      For i = 0 To m_Table.RowCount - 1
        Dim key As Long = CLng(m_Table.GetValue(i, m_IDColumn))
        Dim parentKey As Long = CLng(m_Table.GetValue(i, m_HierarchicalParentColumn))
        ' A link is made only to an existing parent that is not the row itself. Parent 0 marks a
        ' root; rows with a missing parent or a self parent stay unlinked.
        If parentKey <> 0 AndAlso parentKey <> key AndAlso tableElements.ContainsKey(parentKey) Then
          parentElemIndex = CInt(tableElements(parentKey))
          levelOrderList(parentElemIndex).Children.Add(tableElements(key))
        End If
      Next i

      'Level Order the codes
      For index = 0 To levelOrderList.GetUpperBound(0)
        Dim elem As TableUtilities.LevelOrder = levelOrderList(index)

        Dim elemParentkey As String = elem.ParentKey
        ' Only rows whose parent is 0 start a traversal here; every other row is reached through
        ' its ancestors.
        If CLng(elemParentkey) = 0 Then
          ' Add the parent root node first
          m_RowNodes.Add(elem.ParentKey, elem.Key, elem.Datalink, "", "")
          elem.Added = True

          If elem.Children.Count > 0 Then
            ' Add all children of this node recursively
            For j As Integer = 0 To elem.Children.Count - 1
              Dim childIndex As Integer = CInt(elem.Children(j))
              SetNode(levelOrderList, levelOrderList(childIndex).Datalink)
            Next
          End If
        End If
        ' elem is written back so the Added flag is kept in the array even if LevelOrder is copied
        ' on assignment.
        levelOrderList(index) = elem
      Next index

      ' Add all root cycle items as children of root key 0
      If cycleElements.Count > 0 Then
        Dim hashtableEnumerator As IDictionaryEnumerator = cycleElements.GetEnumerator()
        While hashtableEnumerator.MoveNext()
          Dim currEntry As DictionaryEntry = CType(hashtableEnumerator.Current, DictionaryEntry)
          ' Rows with duplicate IDs are shown at the top level, under key 0.
          m_RowNodes.Add(0, CStr(currEntry.Key), CInt(currEntry.Value), "", "")
        End While
      End If

      'Loop on all nodes - check if not added and if orphan, then add
      For index = 0 To levelOrderList.GetUpperBound(0)
        Dim elem As TableUtilities.LevelOrder = levelOrderList(index)
        ' Rows not reached from any root end up here: a missing parent, a self parent, or a chain
        ' of parents that never reaches 0.
        If elem.Added = False Then
          'Orphan
          If cycleElements.ContainsKey(elem.Key) = False Then
            m_RowNodes.Add(elem.ParentKey, elem.Key, elem.Datalink, "", "")
            elem.Added = True
            If elem.Children.Count > 0 Then
              'Add all children of this node recursively
              For j As Integer = 0 To elem.Children.Count - 1
                Dim childIndex As Integer = CInt(elem.Children(j))
                SetNode(levelOrderList, levelOrderList(childIndex).Datalink)
              Next
            End If

            ' Orphans are recorded in the result so the caller knows the tree was not built
            ' cleanly.
            cycleElements.Add(elem.Key, elem.Datalink) 'Add to the list of already added root elements
          End If
        End If
        levelOrderList(index) = elem
      Next index
    Catch ex As Exception
      ' On an exception the nodes and entries collected so far are kept and returned.
      TraceError(ex)
    End Try

    Return cycleElements
  End Function


#End Region

#Region "Grouping"

  Private Sub GroupHierarchalLevelOrder()
    ' Columns(name) is used as a presence test. The order, level and ID columns must all exist, or
    ' the nodes are left as they are.
    If m_Table.Columns(m_HierarchicalOrderColumn & "") Then
      If m_Table.Columns(m_HierarchicalLevelColumn & "") Then
        If m_Table.Columns(m_IDColumn & "") Then
          If m_DrawingStyle = DrawingStyleTypes.OutlookBigIcons Then
            m_RowNodes.SetHeight(m_OutlookStyleBIG_RowHeight)
          Else
            m_RowNodes.SetHeight(m_RowHeight)
          End If
          ' Clear all nodes
          m_RowNodes.Clear()

          ' Add Order column sorting starting from 0 stored in the table
          m_Table.SortIndexes.Clear()
          ' Rows are sorted on the order column before the nodes are built, so siblings come out
          ' in their stored order.
          m_Table.SortIndexes.Add(m_Table.Columns.Column(m_HierarchicalOrderColumn).Index, False, SortAsDataTypes.asNormal)

          ' Do the sort
          m_Table.SortIndexes.Sort()

          Dim cycleElements As Hashtable
          ' Build the Hierarchical structure
          If m_HierarchicalLocalOrderColumn = "" Then
            'Use the global order to set the children.
            cycleElements = CreateNodesStructure()
          Else
            'Use the local order column to set the children.
            'Increases processing time.
            'Use it only when there are eventual cycles in the table.
            cycleElements = CreateNodesStructureLocalOrder()
          End If

          ' This step is needed to setup code column values
          SetCodeColumn()

          ' This step is needed to setup the .HasChildren column for all the nodes in the Grid
          SetHasChildrenColumn()

          If cycleElements Is Nothing OrElse cycleElements.Count <= 0 Then
            ' Update Local values only if the nodes were not updated in either one of the two routines
            ' above
            SetLocalValues(m_RowNodes.Item(0))
          End If
        End If
      End If
    End If
  End Sub

  ' Adds an item to a hierarchical structure
  Public Sub AddToHierarchy(ByVal BItem As BusinessObjects.BusinessItem)
    If m_Style = StyleTypes.Hierarchical AndAlso _
        m_HierarchicalParentColumn <> "" Then

      Dim AddInfo As AddHierarchicalItemInfo

      ' A local order column takes precedence over the global one.
      Dim orderColumn As String = m_HierarchicalLocalOrderColumn
      If orderColumn = "" Then
        orderColumn = m_HierarchicalOrderColumn
      End If
      ' parentKey stays "" when no node is current, which leaves the new item without a parent.
      Dim parentKey As String = ""

      ' Find the node that was set as current when this add was started
      Dim currNode As Integer = m_CurrentNodeIndex

      AddInfo.AfterKey = ""
      AddInfo.Order = 1
      If currNode <> -1 Then
        ' The new item becomes a sibling placed after the current node and takes that node's
        ' parent.
        AddInfo.AfterKey = m_RowNodes.Item(currNode).Key

        ' Get the parent this node belongs to
        Dim parentIndex As Integer = m_RowNodes.Item(currNode).ParentIndex

        ' Get the key
        parentKey = m_RowNodes.Item(parentIndex).Key
      End If

      If AddInfo.AfterKey <> "" Then
        ' It was requested to be added after an item

        ' Get the order of the item that is currently selected
        Dim afterNode As Grid.TGNodes.Node = m_RowNodes.Item(AddInfo.AfterKey)
        Dim afterOrder As Double = CDbl(m_Table.GetValue(afterNode.DataLink, orderColumn))
        AddInfo.Order = afterOrder

        ' Determine the type of management for the Node Order:
        ' either automatically calculated (because the column containing it and the previous row
        'contain timestamp values)
        ' or by increasing by one the node of the current one
        Dim orderType As LevelOrder.OrderStyle = LevelOrder.OrderStyle.ResetOrder
        Select Case m_Table.Columns.Column(orderColumn).DataType
          Case DataTypeEnum.tDate, DataTypeEnum.tDate
            orderType = LevelOrder.OrderStyle.CalculateOrder
        End Select

        ' Get all its children recursively to find if there is a node 
        ' directly attached to this one.
        Dim currIndex As Integer = afterNode.NextHierarchal(False)

        ' Walks on past the after node's descendants. It stops at the first node at the same level
        ' (the next sibling) or at a node with a lower level (the end of the sibling group).
        While (currIndex > 0 AndAlso m_RowNodes.Item(currIndex).Level >= afterNode.Level)

          If m_RowNodes.Item(currIndex).Level = afterNode.Level Then

            ' intOrder is the next sibling's order.
            Dim intOrder As Double = CDbl(m_Table.GetValue(m_RowNodes.Item(currIndex).DataLink, orderColumn))
            Select Case orderType
              Case LevelOrder.OrderStyle.ResetOrder
                ' In this case, the increment will depend on an estimation of the
                ' largest order value
                AddInfo.Order += 1
                AddInfo.ParentNodeIndex = afterNode.ParentIndex
                AddHandler BItem.AfterSave, AddressOf HierarchicalNewItemSavedHandler
                Exit While

              Case LevelOrder.OrderStyle.CalculateOrder
                Dim maxOrder As Double
                ' In this case, the next value will be calculated using the general 
                ' code generation rule (since using the date, we are assuming
                ' that the gap between calculated values is bigger than 1 sec)
                maxOrder = 0.00001
                ' The order is computed between the after node's order and the next sibling's.
                AddInfo.Order = GetCalculatedOrder(AddInfo.Order, intOrder, maxOrder)
                ' A result equal to maxOrder means there is no room between the two orders; no
                ' AfterSave handler is attached in that case.
                If AddInfo.Order = maxOrder Then
                  'Max difference has been reached: need to reset order
                  Exit While
                Else
                  AddInfo.ParentNodeIndex = afterNode.ParentIndex
                  AddHandler BItem.AfterSave, AddressOf HierarchicalNewItemSavedHandler
                  Exit While
                End If
              Case Else

            End Select
          End If

          currIndex = m_RowNodes.Item(currIndex).NextHierarchal(False)

        End While

        ' No next sibling was found, so the item goes one step after the selected node. Example: 7
        ' becomes 8.
        If AddInfo.Order = afterOrder Then
          ' This is the case in which the next node in the level hierarchy was not
          ' found. Therefore it will be enough to add a safe increase to 
          ' the order of the current node
          AddInfo.Order += 1
        End If

        ' Hashtable.Add throws if this BItem is already registered.
        m_HierarchicalCreatedItems.Add(BItem, AddInfo)

        AddHandler BItem.Closed, AddressOf HierarchicalNewItemClosedHandler

      End If

      ' Set the columns defining the hierarchical order of the new item.
      For Each de As DictionaryEntry In BItem.Properties
        Dim BProp As BusinessProperty = CType(de.Value, BusinessProperty)
        ' A property is overridden only when its column exists in the table.
        If BProp.Name = m_HierarchicalParentColumn AndAlso Me.m_Table.Columns(BProp.Name) Then
          Try
            BProp.OverrideReadOnly(parentKey)
          Catch ex As Exception
            TraceError(ex)
          End Try
        End If

        If BProp.Name = orderColumn AndAlso Me.m_Table.Columns(BProp.Name) Then
          Try
            BProp.OverrideReadOnly(AddInfo.Order)
          Catch ex As Exception
            TraceError(ex)
          End Try
        End If

        If BProp.Name = m_HierarchicalParentPathColumn AndAlso Me.m_Table.Columns(BProp.Name) Then
          Try
            ' The new item is a sibling of the after node, so it shares that node's parents.
            ' Failures are traced and leave the property as it was.
            Dim parentItems As String = Me.GetParents(m_RowNodes, m_RowNodes.Item(AddInfo.AfterKey))
            BProp.OverrideReadOnly(parentItems)
          Catch ex As Exception
            TraceError(ex)
          End Try
        End If
      Next

    End If

  End Sub

  ''' <summary>Calculates Order and Level for hierarchical grids</summary>
  Public Sub SetTableLevelOrder(Optional DoRefresh As Boolean = True)
    ' All three columns must exist or nothing is written.
    If m_Table.Columns(m_IDColumn) AndAlso _
        m_Table.Columns(m_HierarchicalOrderColumn) AndAlso _
        m_Table.Columns(m_HierarchicalLevelColumn) Then

      Dim keyIndex As Integer = m_Table.Columns.Column(m_IDColumn).Index
      Dim orderIndex As Integer = m_Table.Columns.Column(m_HierarchicalOrderColumn).Index
      Dim levelIndex As Integer = m_Table.Columns.Column(m_HierarchicalLevelColumn).Index
      Dim hasChildrenIndex As Integer = -1
      ' HasChildren and ParentItems are filled only when those columns exist.
      If m_Table.Columns("TreeStructureNode_HasChildren") Then
        hasChildrenIndex = m_Table.Columns.Column("TreeStructureNode_HasChildren").Index
      End If
      Dim parentItemsIndex As Integer = -1
      If m_Table.Columns("TreeStructureNode_ParentItems") Then
        parentItemsIndex = m_Table.Columns.Column("TreeStructureNode_ParentItems").Index
      End If

      ' Node 0 is the root and gets no row. Numbering starts from the first node NextHierarchal
      ' returns after it.
      Dim currNode As Grid.TGNodes.Node = m_RowNodes.Item(0)
      Dim nextNodeIndex As Integer = currNode.NextHierarchal(False)

      Dim i As Integer
      Dim rowIndex As Integer
      Dim dictionaryHash As Hashtable = New Hashtable
      ' Create an optimized search structure to scan faster and therefore more efficiently the table
      For i = 0 To m_Table.RowCount - 1
        ' Hashtable.Add throws on a duplicate ID, so IDs must be unique in the table.
        dictionaryHash.Add(CLng(m_Table.GetValue(i, keyIndex)), i)
      Next i

      ' Orders run 1, 2, 3 in the sequence NextHierarchal visits the nodes.
      Dim currOrder As Integer = 1
      While (nextNodeIndex > 0)
        currNode = m_RowNodes.Item(nextNodeIndex)
        Dim key As Long = CLng(currNode.Key)
        ' Find the row in the table
        If dictionaryHash.ContainsKey(key) Then
          rowIndex = CInt(dictionaryHash(key))
          m_Table.SetValue(rowIndex, levelIndex, currNode.Level)
          m_Table.SetValue(rowIndex, orderIndex, currOrder)
          If hasChildrenIndex > -1 Then
            m_Table.SetValue(rowIndex, hasChildrenIndex, (currNode.ChildCount > 0))
          End If
          If parentItemsIndex > -1 Then
            Dim parentItems As String = GetParents(m_RowNodes, currNode)
            m_Table.SetValue(rowIndex, parentItemsIndex, parentItems)
          End If
        End If
        ' The counter advances even when a node has no row in the table, which leaves a gap in the
        ' numbering.
        currOrder += 1
        nextNodeIndex = currNode.NextHierarchal(False)
      End While

      If DoRefresh Then
        Refresh()
      End If

    End If

  End Sub

  Private Sub MoveToParent(ByVal Current As Grid.TGNodes.Node, _
              ByVal Destination As Grid.TGNodes.Node)
    ' Check if this operation can be performed 

    If Not DoActionsOnHierarchy(True) OrElse Destination.IsAncestor(Current.Key) OrElse LockBusinessItem() Then
      ' The move is refused when the hierarchy cannot be changed, when Current.Key is an ancestor
      ' of Destination (this would create a cycle), or when LockBusinessItem returns True.
      DiscardMovingHierarchicalRow()
      Return
    End If

    Try

      ' The early returns above happen before Hourglass, so EndHourglass in Finally runs only when
      ' Hourglass did.
      m_App.Hourglass()

      Dim updateOldNodeParent As String = ""

      Dim updateNodesToMove As ArrayList = New ArrayList
      updateNodesToMove.Add(Current.Index)
      ' If Current is its parent's only child, the move leaves that parent with no children.
      If m_RowNodes.Item(Current.ParentIndex).ChildCount = 1 Then
        ' The HasChildren field must be updated for the old parent node
        updateOldNodeParent = "UPDATE tbw2TreeStructuresNodes SET "
        updateOldNodeParent = updateOldNodeParent & "TreeStructureNode_HasChildren = 0 "
        updateOldNodeParent = updateOldNodeParent & "WHERE TreeStructureNode_ID = " & m_RowNodes.Item(Current.ParentIndex).Key
      End If


      ' Get the number of children to move 
      Dim childrenCount As Integer = 1
      ' childrenCount counts Current itself plus every following node at a deeper level. The walk
      ' stops at the first node at Current's level or above, so nextIndex is the node after the
      ' branch, or 0 or less when the branch ends the list.
      Dim nextIndex As Integer = Current.NextHierarchal(False)
      While nextIndex > 0 AndAlso m_RowNodes.Item(nextIndex).Level > Current.Level
        updateNodesToMove.Add(nextIndex)
        childrenCount = childrenCount + 1
        nextIndex = m_RowNodes.Item(nextIndex).NextHierarchal(False)
      End While

      ' Find the last child of the destination node
      Dim destinationChildIndex As Integer = Destination.NextHierarchal(False)
      ' updateFromIndex ends as the order of Destination's last descendant, assuming orders are
      ' contiguous. Example: Destination at 10 with 3 descendants gives 13.
      Dim updateFromIndex As Integer = CInt(m_Table.GetValue(Destination.DataLink, m_HierarchicalOrderColumn))

      While (destinationChildIndex > 0 AndAlso m_RowNodes.Item(destinationChildIndex).Level > Destination.Level)
        updateFromIndex += 1
        destinationChildIndex = m_RowNodes.Item(destinationChildIndex).NextHierarchal(False)
      End While

      ' The statements run in this order inside one transaction: close the gap left by the branch,
      ' open a gap of childrenCount after updateFromIndex, write each moved row, then fix the old
      ' parent. Each statement expects the orders that the previous one left behind.
      Dim NodeOrderUpdate As Database.DBScript = Container.ControlDataProvider.Portal.CreateDBScript

      NodeOrderUpdate.AddBeginTransaction()

      If nextIndex > 0 Then
        ' This is case in which there is not only a parent to move
        ' but also at least one next to it.

        ' It is necessary to create an empty space in the order column 
        ' for the shift that we are doing. Moreover, we must make sure that
        ' the order of the items moved and their children will be consistent
        ' with the new order

        Dim intNodeToMoveOrder As Integer = CInt(m_Table.GetValue(Current.DataLink, m_HierarchicalOrderColumn))
        ' initUpdateNextNodes is the first order of the moved branch, taken from the node after
        ' it. Example: a branch of 3 at orders 5, 6, 7 with the next node at 8 gives 8 - 3 = 5.
        ' Rows from 5 on move down by 3, which closes the gap; the moved rows shift as well, but
        ' they are rewritten one by one further down.
        Dim initUpdateNextNodes As Integer = CInt(m_Table.GetValue(m_RowNodes.Item(nextIndex).DataLink, m_HierarchicalOrderColumn)) - childrenCount

        ' This update will shift all the nodes that follow to create enough 
        ' space for the move in terms of order.

        NodeOrderUpdate.AddSQL("UPDATE tbw2TreeStructuresNodes " & _
            "SET TreeStructureNode_Order = TreeStructureNode_Order - " & childrenCount & " " & _
            "WHERE TreeStructureNode_Order >= " & initUpdateNextNodes & " AND " & _
            "TreeStructureNode_TreeStructure_ID = " & Container.BusinessItem.ID)

        ' If Destination's last descendant lies after the closed gap, it has just moved down by
        ' childrenCount. Example: 13 becomes 10.
        If updateFromIndex > initUpdateNextNodes Then
          ' If the next node is after the destination we must compensate the previous update
          updateFromIndex -= childrenCount
        End If
      End If

      ' This update will shift all the nodes that follow the destination 
      ' to create enough space for the moved node's children.

      NodeOrderUpdate.AddSQL("UPDATE tbw2TreeStructuresNodes " & _
          "SET TreeStructureNode_Order = TreeStructureNode_Order + " & childrenCount & " " & _
          "WHERE TreeStructureNode_Order > " & updateFromIndex & " AND " & _
          "TreeStructureNode_TreeStructure_ID = " & Container.BusinessItem.ID)

      ' Optimized way to update a whole branch (for the given node)
      m_RowNodes.SetNewParent(Current.Index, Destination.Index)
      ' SetNewParent has already re-linked the nodes in memory, so these statements carry the new
      ' parent and levels. The moved rows take updateFromIndex + 1 onward in their current
      ' sequence, e.g. 14, 15, 16 after a last descendant at 13.
      Dim i As Integer
      For i = 0 To updateNodesToMove.Count - 1
        NodeOrderUpdate.AddSQL(Me.GetUpdateCurrentNodeStatement(m_RowNodes, CInt(updateNodesToMove(i)), updateFromIndex + i + 1))
      Next i

      If Destination.ChildCount = 0 Then
        ' When Destination had no descendants, updateFromIndex is still Destination's own order,
        ' so its row is rewritten in place with its new state.
        NodeOrderUpdate.AddSQL(Me.GetUpdateCurrentNodeStatement(m_RowNodes, Destination.Index, updateFromIndex))
      End If


      If updateOldNodeParent <> "" Then
        NodeOrderUpdate.AddSQL(updateOldNodeParent)
      End If

      NodeOrderUpdate.AddCommitAllTransactionsOnExecute()
      ' A String that is never assigned compares equal to "" in VB, so strMessage stays "" only
      ' when Execute raised nothing.
      Dim strMessage As String
      Try
        NodeOrderUpdate.Execute()
      Catch ex As Exception
        strMessage = ex.Message
      End Try

      ' The table's Order and Level columns are recomputed from the new node order without a
      ' repaint; RefreshHierarchyAfterMoving follows.
      If strMessage = "" Then
        ' Refresh the Level and Order columns
        SetTableLevelOrder(False)

        ' Refresh the Label, Code and HasChildren columns and
        ' the Row nodes starting from the one following the top one.
        RefreshHierarchyAfterMoving()
      Else
        ' The nodes in memory were re-linked before Execute, so after a failure the data is
        ' reloaded to match the database again.
        MsgBox(strMessage)

        ' Refresh the data since something went wrong
        RefreshDataInner(True, True)
      End If
    Finally
      'Restore the cursor
      m_App.EndHourglass()
    End Try

  End Sub

  Private Sub MoveToNext(ByVal Current As Grid.TGNodes.Node, _
                ByVal Destination As Grid.TGNodes.Node)
    ' Check if this operation can be performed 
    If Not DoActionsOnHierarchy(True) OrElse Destination.IsAncestor(Current.Key) Then
      DiscardMovingHierarchicalRow()
      Return
    End If

    ' Same parent, with Destination directly before Current: the move would change nothing.
    If Current.ParentIndex = Destination.ParentIndex AndAlso _
        Destination.ParentChildIndex = Current.ParentChildIndex - 1 Then
      ' Already in place.
      DiscardMovingHierarchicalRow()
      Return
    End If

    ' The lock is tried only after the no-op checks, so a move that changes nothing never calls
    ' LockBusinessItem.
    If LockBusinessItem() Then
      DiscardMovingHierarchicalRow()
      Return
    End If

    Try

      m_App.Hourglass()

      Dim updateOldNodeParent As String = ""

      Dim updateNodesToMove As ArrayList = New ArrayList
      updateNodesToMove.Add(Current.Index)
      If m_RowNodes.Item(Current.ParentIndex).ChildCount = 1 Then
        ' The HasChildren field must be updated for the old parent node
        updateOldNodeParent = "UPDATE tbw2TreeStructuresNodes SET "
        updateOldNodeParent = updateOldNodeParent & "TreeStructureNode_HasChildren = 0 "
        updateOldNodeParent = updateOldNodeParent & "WHERE TreeStructureNode_ID = " & m_RowNodes.Item(Current.ParentIndex).Key
      End If

      ' Get the number of children to move 
      Dim childrenCount As Integer = 1
      Dim nextIndex As Integer = Current.NextHierarchal(False)
      While nextIndex > 0 AndAlso m_RowNodes.Item(nextIndex).Level > Current.Level
        updateNodesToMove.Add(nextIndex)
        childrenCount = childrenCount + 1
        nextIndex = m_RowNodes.Item(nextIndex).NextHierarchal(False)
      End While

      Dim intDestinationChild As Integer
      ' Find the destination node sibling to move
      intDestinationChild = Destination.NextHierarchal(False)

      ' Find the last child of the destination node
      Dim updateFromIndex As Integer = CInt(m_Table.GetValue(Destination.DataLink, m_HierarchicalOrderColumn))
      ' This counts Destination's descendants so the moved branch lands after all of them.
      While (intDestinationChild > 0 AndAlso m_RowNodes.Item(intDestinationChild).Level > Destination.Level)
        updateFromIndex += 1
        ' Current can sit inside Destination's subtree. The walk then counts Current and its
        ' descendants too, and subtracting childrenCount here cancels them, because those rows
        ' leave Destination's branch. Example: a moved branch of 3 nodes adds 1, subtracts 3, then
        ' adds 1 and 1, a net change of 0.
        If intDestinationChild = Current.Index Then
          ' I need to compensate the movement out of the node 
          updateFromIndex -= childrenCount
        End If
        intDestinationChild = m_RowNodes.Item(intDestinationChild).NextHierarchal(False)
      End While

      Dim NodeOrderUpdate As Database.DBScript = Container.ControlDataProvider.Portal.CreateDBScript

      NodeOrderUpdate.AddBeginTransaction()

      If nextIndex > 0 Then
        ' This is case in which there is not only a parent to move
        ' but also at least one next to it.

        ' It is necessary to create an empty space in the order column 
        ' for the shift that we are doing. Moreover, we must make sure that
        ' the order of the items moved and their children will be consistent
        ' with the new order

        Dim intNodeToMoveOrder As Integer = CInt(m_Table.GetValue(Current.DataLink, m_HierarchicalOrderColumn))
        Dim initUpdateNextNodes As Integer = CInt(m_Table.GetValue(m_RowNodes.Item(nextIndex).DataLink, m_HierarchicalOrderColumn)) - childrenCount

        ' This update will shift all the nodes that follow to create enough 
        ' space for the move in terms of order.
        NodeOrderUpdate.AddSQL("UPDATE tbw2TreeStructuresNodes " & _
            "SET TreeStructureNode_Order = TreeStructureNode_Order - " & childrenCount & " " & _
            "WHERE TreeStructureNode_Order >= " & initUpdateNextNodes & " AND " & _
            "TreeStructureNode_TreeStructure_ID = " & Container.BusinessItem.ID)

        If updateFromIndex > initUpdateNextNodes Then
          ' If the next node is after the destination we must compensate the previous update
          updateFromIndex -= childrenCount
        End If
      End If

      ' This update will shift all the nodes that follow the destination 
      ' to create enough space for the moved node's children.
      NodeOrderUpdate.AddSQL("UPDATE tbw2TreeStructuresNodes " & _
          "SET TreeStructureNode_Order = TreeStructureNode_Order + " & childrenCount & " " & _
          "WHERE TreeStructureNode_Order > " & updateFromIndex & " AND " & _
          "TreeStructureNode_TreeStructure_ID = " & Container.BusinessItem.ID)

      ' Optimized way to update a whole branch (for the given node)
      m_RowNodes.SetNewNext(Destination.Index, Current.Index)

      ' SetNewNext puts Current straight after Destination as a sibling, so Destination gains no
      ' children and, unlike MoveToParent, its row is not rewritten.
      Dim i As Integer
      For i = 0 To updateNodesToMove.Count - 1
        NodeOrderUpdate.AddSQL(Me.GetUpdateCurrentNodeStatement(m_RowNodes, CInt(updateNodesToMove(i)), updateFromIndex + i + 1))
      Next i

      If updateOldNodeParent <> "" Then
        NodeOrderUpdate.AddSQL(updateOldNodeParent)
      End If

      NodeOrderUpdate.AddCommitAllTransactionsOnExecute()
      Dim strMessage As String
      Try
        NodeOrderUpdate.Execute()
      Catch ex As Exception
        strMessage = ex.Message
      End Try


      If strMessage = "" Then
        ' Refresh the Level and Order columns
        SetTableLevelOrder(False)

        ' Refresh the Label, Code and HasChildren columns and
        ' the Row nodes starting from the one following the top one.
        RefreshHierarchyAfterMoving()
      Else
        ' The nodes were re-linked in memory before Execute; reloading brings them back in line
        ' with the database.
        MsgBox(strMessage)

        ' Refresh the data since something went wrong
        RefreshDataInner(True, True)
      End If
    Finally
      'Restore the cursor
      m_App.EndHourglass()
    End Try

  End Sub


  ''' <summary>Adds a child to the first level at the end of the list.
  ''' The new item is added before the first item that has a level LOWER than
  ''' the level of the scheduled parent node.</summary>
  Private Function MoveToParentLocalOrderInner(ByVal Current As Grid.TGNodes.Node, _
              ByVal Destination As Grid.TGNodes.Node) As Database.DBScript
    ' Stays -1 when Destination has no children. It is read before SetNewParent re-links the
    ' nodes.
    Dim PreviousLastChildIndex As Integer = -1

    ' Add Case: get the last child index of the destination node
    If Destination.ChildCount > 0 Then
      PreviousLastChildIndex = Destination.Children(Destination.ChildCount - 1)
    End If

    m_RowNodes.SetNewParent(Current.Index, Destination.Index)

    Dim NodeOrderUpdate As Database.DBScript = Container.ControlDataProvider.Portal.CreateDBScript

    NodeOrderUpdate.AddBeginTransaction()
    ' Update only the children that need to be moved.
    UpdateNodeOrder(NodeOrderUpdate, Current, Destination, PreviousLastChildIndex, True)

    ' Update all the children's parent in the database
    UpdateNodeParent(NodeOrderUpdate, Current, Destination.Key)

    ' Update the HasChildren field for the new parent
    UpdateHasChildrenNode(m_RowNodes, Destination.Index)

    ' Update the ParentItems node for Current and its children recursively
    UpdateParentItemsNode(NodeOrderUpdate, m_RowNodes, Current.Index)

    ' If the parent is opened, it needs to recalculate its _HASCHILDREN property automatically on save
    m_CollectSavedIDs = SetCollectIDExplicit(m_CollectSavedIDs, CLng(Current.Key))

    'Send EPM server event
    Dim childBOID As Long = GetBOID(CLng(Current.Key))
    m_Portal.PostServerEvent(NodeOrderUpdate, ServerEventEnum.UpdateEvent, CLng(Current.Key), childBOID, m_Portal.User.ID, Long.MaxValue, "", "")

    Dim objInfo As BusinessObjectInfo
    Try
      objInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(childBOID)
      If objInfo.CachedProperties <> "" Then
        If objInfo.IsPropertyCached(m_HierarchicalParentColumn) OrElse _
            objInfo.IsPropertyCached(m_HierarchicalOrderColumn) OrElse _
            objInfo.IsPropertyCached(m_HierarchicalParentPathColumn) OrElse _
            objInfo.IsPropertyCached(m_HierarchicalLocalOrderColumn) Then
          ' The write mutation is added only when a hierarchy column is among the object's cached
          ' properties.
          NodeOrderUpdate.AddWriteMutation(Current.Key, childBOID)
        End If
      End If
    Catch
      ' To avoid any exception if the BOID does not have an objInfo
    End Try

    NodeOrderUpdate.AddCommitAllTransactionsOnExecute()

    ' The script is returned without being executed; the caller runs it and reloads the data on
    ' failure.
    Return NodeOrderUpdate

  End Function


  Private Sub MoveToParentLocalOrder(ByVal Current As Grid.TGNodes.Node, _
              ByVal Destination As Grid.TGNodes.Node)

    ' Check if this operation can be performed 
    If Not DoActionsOnHierarchy(True) OrElse Destination.IsAncestor(Current.Key) OrElse _
      LockBusinessItem() Then
      DiscardMovingHierarchicalRow()
      Return
    End If

    Try

      m_App.Hourglass()

      Dim updateNodeOrder As Database.DBScript = MoveToParentLocalOrderInner(Current, Destination)

      'Execute all the update statements at once.
      Dim strMessage As String
      Try
        updateNodeOrder.Execute()
      Catch ex As Exception
        strMessage = ex.Message
      End Try


      ' Level and order are recomputed from the parent links and the local order column, not by
      ' renumbering the global order as SetTableLevelOrder does.
      If strMessage = "" Then
        ' Refresh the Level and Order columns
        TableUtilities.UpdateLevelOrder(m_Table, m_IDColumn, m_HierarchicalParentColumn, _
              m_HierarchicalLevelColumn, m_HierarchicalLocalOrderColumn, True)

        RefreshHierarchyAfterMoving()
      Else
        MsgBox(strMessage)

        ' Refresh the data since something went wrong
        RefreshDataInner(True, True)
      End If

    Finally
      m_App.EndHourglass()
    End Try

  End Sub

  ''' <summary>Insert a node just below a destination node.
  ''' The parent of the moved node is update as well. The hierarchy is not updated so
  ''' that the node and its children are not affected.</summary>
  Private Function MoveToNextLocalOrderInner(ByVal Current As Grid.TGNodes.Node, _
              ByVal Destination As Grid.TGNodes.Node) As Database.DBScript
    ' Assign the order of the child as last Parent's child, i.e. just above the first 
    ' node that has a level equal to or lower than the scheduled parent, and a smaller Order value.
    ' (where by Order I mean the current node index in the table as row nodes 
    ' are reordered according to the Order field stored in the grid)

    Dim currentElemIndex As Integer = Destination.GetNextIndex()

    ' Change Parent for the node and all of its children 
    m_RowNodes.SetNewNext(Destination.Index, Current.Index)

    ' Save (Changes to) the Last Child order for the new parent
    Dim NodeOrderUpdate As Database.DBScript = Container.ControlDataProvider.Portal.CreateDBScript

    ' This only collects statements; nothing reaches the database until the caller executes the
    ' script. currentElemIndex was read before SetNewNext, so it still names the node that
    ' followed Destination.
    NodeOrderUpdate.AddBeginTransaction()

    ' Update only the children that need to be moved.
    UpdateNodeOrder(NodeOrderUpdate, Current, Destination, currentElemIndex, False)

    ' Update the parent node
    UpdateNodeParent(NodeOrderUpdate, Current, m_RowNodes.Item(Destination.ParentIndex).Key)

    ' Update the HasChildren flag of the destination node
    UpdateHasChildrenNode(m_RowNodes, Destination.Index)

    ' Update the ParentItems node for Current and its children recursively
    UpdateParentItemsNode(NodeOrderUpdate, m_RowNodes, Current.Index)

    ' If the target node is opened, it needs to recalculate its _HASCHILDREN property automatically on save
    ' so it must be considered as saved
    m_CollectSavedIDs = SetCollectIDExplicit(m_CollectSavedIDs, CLng(Current.Key))

    'Send EPM server event
    Dim childBOID As Long = GetBOID(CLng(Current.Key))
    m_Portal.PostServerEvent(NodeOrderUpdate, ServerEventEnum.UpdateEvent, CLng(Current.Key), childBOID, m_Portal.User.ID, Long.MaxValue, "", "")

    Dim objInfo As BusinessObjectInfo
    Try
      objInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(childBOID)
      If objInfo.CachedProperties <> "" Then
        If objInfo.IsPropertyCached(m_HierarchicalParentColumn) OrElse _
            objInfo.IsPropertyCached(m_HierarchicalOrderColumn) OrElse _
            objInfo.IsPropertyCached(m_HierarchicalParentPathColumn) OrElse _
            objInfo.IsPropertyCached(m_HierarchicalLocalOrderColumn) Then
          NodeOrderUpdate.AddWriteMutation(Current.Key, childBOID)
        End If
      End If
    Catch
      ' To avoid any exception if the BOID does not have an objInfo
    End Try

    NodeOrderUpdate.AddCommitAllTransactionsOnExecute()

    Return NodeOrderUpdate

  End Function

#End Region

#End Region

End Class
End Namespace
