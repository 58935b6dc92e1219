' Moves rows of the hierarchical grid by drag and drop or by Indent/Outdent menu commands, and
' builds per-level OLAP colour formats. A drop or indent reads the ID, business-object ID and
' parent ID of the moving row and the target row. It raises a DragDropEvent (or
' QueryDragStart/DragEnter when only checking) to the container, so the host can veto the move or
' handle it itself. When the host leaves it unhandled, one of four move routines runs, chosen by
' whether a parent or local-order column is configured and by the drop intention. The public
' DropRow overloads set temporary custom table and column fields around that inner move and reset
' them in a Finally block.
#Region "Imports"

Imports System.Web

Imports OblaTec.BW2Browser.Common
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Forms
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Data
Imports OblaTec.BW2Browser.Controls.Grid.Data.Objects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Forms.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.Common
Imports OblaTec.BW2Global

Imports Nortavex.Shared

Imports Nortavex.Shared.Export
Imports Nortavex.Shared.Forms
Imports Nortavex.Shared.XMLReports

Imports NCrontab.Signed

#End Region

Namespace Controls

  Partial Public Class [TreeGrid]
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements IScrollable
    Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo
    Implements IFilterable


#Region "Methods"


#Region "Drag & Drop"

    ''' <summary>
    ''' Completes a drag started on m_RowMouseDownHierarchal and hovering over m_MoveRowDest:
    ''' gathers IDs for both rows, applies the refusal rules, asks the host, then either moves the
    ''' row or discards the drag.
    ''' </summary>
    Private Sub DropHierarchicalRow()

      ' The drag mode and cursor are reset first, so they are cleared on every path out of this
      ' method, including the early Exit Sub.
      m_MoveRowHierarchal = False
      Cursor = Cursors.Arrow

      Dim lBOIDSource As Long = 0
      Dim lIDSource As Long = 0
      Dim lParentSource As Long = 0
      Dim lBOIDDest As Long = 0
      Dim lIDDest As Long = 0
      Dim lParentDest As Long = 0

      ' The Columns indexer is used as a test for whether the table has the column; when it has no
      ' parent column, parent IDs are read from the tree's parent node instead.
      Dim bIsParentColumn As Boolean = m_Table.Columns(m_HierarchicalParentColumn)
      Dim bOK As Boolean = True
      Dim bHasOrder As Boolean
      Dim rDropIntention As DropIntention

      If m_RowMouseDownHierarchal IsNot Nothing Then
        ' DataLink is the node's row index in m_Table; it is range-checked because GetValue is
        ' called with it directly.
        Dim iRDSource As Integer = m_RowMouseDownHierarchal.m_Node.DataLink
        If iRDSource >= 0 AndAlso iRDSource < m_Table.RowCount Then
          ' Get drag information
          If bIsParentColumn Then
            lParentSource = CLng(m_Table.GetValue(iRDSource, m_HierarchicalParentColumn))
          End If
          If m_Table.Columns(m_IDColumn) Then
            If Not bIsParentColumn Then
              ' Without a parent column, the parent ID is the ID column value of the row behind
              ' the node's ParentIndex node.
              lParentSource = CLng(m_Table.GetValue(m_RowNodes.Item(m_RowMouseDownHierarchal.m_Node.ParentIndex).DataLink, m_IDColumn))
            End If
            lIDSource = CLng(m_Table.GetValue(iRDSource, m_IDColumn))
          End If
          If m_Table.Columns(m_BOIDColumn) Then
            lBOIDSource = CLng(m_Table.GetValue(iRDSource, m_BOIDColumn))
          End If
        End If
      End If
      If m_MoveRowDest IsNot Nothing Then
        Dim iRDDest As Integer = m_MoveRowDest.m_Node.DataLink
        If iRDDest >= 0 AndAlso iRDDest < m_Table.RowCount Then
          If bIsParentColumn Then
            lParentDest = CLng(m_Table.GetValue(iRDDest, m_HierarchicalParentColumn))
          End If
          If m_Table.Columns(m_IDColumn) Then
            If Not bIsParentColumn Then
              lParentDest = CLng(m_Table.GetValue(m_RowNodes.Item(m_MoveRowDest.m_Node.ParentIndex).DataLink, m_IDColumn))
            End If
            lIDDest = CLng(m_Table.GetValue(iRDDest, m_IDColumn))
          End If
          If m_Table.Columns(m_BOIDColumn) Then
            lBOIDDest = CLng(m_Table.GetValue(iRDDest, m_BOIDColumn))
          End If
        Else ' The row is not displayed ...
          bOK = False
        End If
      Else
        bOK = False
      End If
      ' True when a parent column exists but no local-order column; in that case only the parent
      ' can change, so a plain drop under the same parent is refused below.
      bHasOrder = (m_HierarchicalLocalOrderColumn = "" AndAlso m_HierarchicalParentColumn <> "")
      rDropIntention = DropIntention.DropAfter
      ' Holding Ctrl turns the default "drop after target" into "drop as last child of target".
      If FormHost.ControlPressed Then
        rDropIntention = DropIntention.DropAsLastChild
      End If

      ' Rules are checked in order: dropping on itself; same parent with nothing to reorder and no
      ' Ctrl; no target, or a target inside the dragged row's own subtree, which would make the
      ' row its own ancestor.
      If lIDSource = lIDDest Then
        bOK = False
      ElseIf bHasOrder AndAlso lParentSource = lParentDest AndAlso Not FormHost.ControlPressed Then
        bOK = False
      ElseIf m_MoveRowDest Is Nothing OrElse m_MoveRowDest.m_Node.IsAncestor(CStr(lIDSource)) Then
        bOK = False
      ElseIf lIDSource <> lIDDest Then
        Dim oEvt As DragDropEvent = New DragDropEvent()
        oEvt.DragSource_ID = lIDSource
        oEvt.DragSource_BOID = lBOIDSource
        oEvt.DragSource_ParentID = lParentSource
        oEvt.DropTarget_ID = lIDDest
        oEvt.DropTarget_BOID = lBOIDDest
        oEvt.DropTarget_ParentID = lParentDest
        oEvt.ControlPressed = FormHost.ControlPressed
        oEvt.DropIntention = rDropIntention
        ' The handler may set Handled, DropAllowed and change DropIntention before control returns
        ' here.
        Container.RaiseControlEvent(Me, oEvt)
        If oEvt.Handled Then
          If oEvt.DropAllowed Then
            ' Handled and allowed means the host takes over: nothing is moved and the drag state
            ' is not discarded, so m_RowMouseDownHierarchal and m_MoveRowDest stay set for a later
            ' DropRow call.
            Exit Sub
          End If
          bOK = False
        End If
        ' The intention, possibly changed by the handler, is stored because DropRowInner reads it
        ' rather than a parameter.
        m_DropIntention = oEvt.DropIntention
      Else
        bOK = False
      End If

      If bOK Then
        DropRowInner()
      Else
        DiscardMovingHierarchicalRow()
      End If

    End Sub

    ''' <summary>
    ''' Moves the node under the mouse-down row relative to m_MoveRowDest according to
    ''' m_DropIntention; this state must already be set by the drag code.
    ''' </summary>
    Private Sub DropRowInner()
      If m_MoveRowDest IsNot Nothing Then
        If m_RowMouseDownHierarchal.m_Node.Index <> m_MoveRowDest.m_Node.Index Then
          ' With neither a parent nor a local-order column, MoveToParent/MoveToNext are used; if
          ' either column is set, the LocalOrder variants run instead.
          If m_HierarchicalParentColumn = "" AndAlso m_HierarchicalLocalOrderColumn = "" Then
            If m_DropIntention = DropIntention.DropAsLastChild Then
              MoveToParent(m_RowMouseDownHierarchal.m_Node, m_MoveRowDest.m_Node)
            Else
              MoveToNext(m_RowMouseDownHierarchal.m_Node, m_MoveRowDest.m_Node)
            End If
          Else
            If m_DropIntention = DropIntention.DropAsLastChild Then
              MoveToParentLocalOrder(m_RowMouseDownHierarchal.m_Node, m_MoveRowDest.m_Node)
            Else
              MoveToNextLocalOrder(m_RowMouseDownHierarchal.m_Node, m_MoveRowDest.m_Node)
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Same move dispatch as the parameterless overload, but both nodes are looked up by their ID
    ''' keys instead of taken from the drag state.
    ''' </summary>
    Private Sub DropRowInner(MovingID As Long, TargetID As Long)

      ' Node keys are the IDs as strings, so MovingID 42 is looked up as "42".
      Dim iRDMoving As Integer = m_RowNodes.GetIndexFromKey(CStr(MovingID))
      ' An index of 0 also exits here, so the node at index 0 is never moved by ID. A target
      ' without a node (index 0, the root) also exits.
      If iRDMoving <= 0 Then Exit Sub
      Dim iRDTarget As Integer = m_RowNodes.GetIndexFromKey(CStr(TargetID))
      If iRDTarget <= 0 Then Exit Sub

      If iRDMoving <> iRDTarget Then
        If m_HierarchicalParentColumn = "" AndAlso m_HierarchicalLocalOrderColumn = "" Then
          If m_DropIntention = DropIntention.DropAsLastChild Then
            MoveToParent(m_RowNodes.Item(iRDMoving), m_RowNodes.Item(iRDTarget))
          Else
            MoveToNext(m_RowNodes.Item(iRDMoving), m_RowNodes.Item(iRDTarget))
          End If
        Else
          If m_DropIntention = DropIntention.DropAsLastChild Then
            MoveToParentLocalOrder(m_RowNodes.Item(iRDMoving), m_RowNodes.Item(iRDTarget))
          Else
            MoveToNextLocalOrder(m_RowNodes.Item(iRDMoving), m_RowNodes.Item(iRDTarget))
          End If
        End If
      End If

    End Sub

    ''' <summary>
    ''' Performs the move for the current drag state, typically after a host handled the
    ''' DragDropEvent and kept the drag pending.
    ''' </summary>
    Public Sub DropRow()
      DropRowInner()
    End Sub

    ''' <summary>
    ''' Runs the pending drop with parent and order updates redirected to the given table and ID
    ''' columns for this call only.
    ''' </summary>
    Public Sub DropRow(ParentTableName As String, ParentIDColumn As String, OrderTableName As String, OrderIDColumn As String)

      Dim bOldUpdateOrder As Boolean = m_HierarchicalUpdateOrder
      Dim bOldUpdateParent As Boolean = m_HierarchicalUpdateParent

      Try
        m_HierarchicalCustomParentTableName = ParentTableName
        m_HierarchicalCustomParentIDColumn = ParentIDColumn
        ' An empty table name or ID column turns off the parent update for this call; a given pair
        ' never turns it on if it was off.
        If m_HierarchicalCustomParentTableName = "" OrElse m_HierarchicalCustomParentIDColumn = "" Then
          m_HierarchicalUpdateParent = False
        End If
        m_HierarchicalCustomOrderTableName = OrderTableName
        m_HierarchicalCustomOrderIDColumn = OrderIDColumn
        If m_HierarchicalCustomOrderTableName = "" OrElse m_HierarchicalCustomOrderIDColumn = "" Then
          m_HierarchicalUpdateOrder = False
        End If
        ' Moves the row while the custom table fields are set; they exist only for the duration of
        ' this call.
        DropRowInner()
      Finally
        ' Reset in Finally, so a failing move cannot leave custom table names or changed update
        ' flags behind for later drops.
        m_HierarchicalCustomParentTableName = ""
        m_HierarchicalCustomParentIDColumn = ""
        m_HierarchicalCustomOrderIDColumn = ""
        m_HierarchicalCustomOrderTableName = ""
        m_HierarchicalUpdateOrder = bOldUpdateOrder
        m_HierarchicalUpdateParent = bOldUpdateParent
      End Try

    End Sub

    ''' <summary>
    ''' Moves the row with key MovingID relative to TargetID, writing parent and order into a single
    ''' table whose ID column is IDColumn.
    ''' </summary>
    Public Sub DropRow(MovingID As Long, TargetID As Long, TableName As String, IDColumn As String, ParentColumn As String, OrderColumn As String)

      Dim bOldUpdateOrder As Boolean = m_HierarchicalUpdateOrder
      Dim bOldUpdateParent As Boolean = m_HierarchicalUpdateParent

      Try
        m_HierarchicalCustomParentTableName = TableName
        m_HierarchicalCustomParentIDColumn = IDColumn
        ' The same table and ID column serve both the parent and the order update.
        m_HierarchicalCustomOrderTableName = TableName
        m_HierarchicalCustomOrderIDColumn = IDColumn
        m_HierarchicalCustomOrderColumn = OrderColumn
        m_HierarchicalCustomParentColumn = ParentColumn
        ' Each update is switched on exactly when its column name is non-empty, e.g. ParentColumn
        ' "" with OrderColumn set updates only the order.
        m_HierarchicalUpdateParent = (m_HierarchicalCustomParentColumn <> "")
        m_HierarchicalUpdateOrder = (m_HierarchicalCustomOrderColumn <> "")
        DropRowInner(MovingID, TargetID)
      Finally
        ' All six custom fields are cleared and both flags restored even when the move throws.
        m_HierarchicalCustomParentTableName = ""
        m_HierarchicalCustomParentIDColumn = ""
        m_HierarchicalCustomOrderIDColumn = ""
        m_HierarchicalCustomOrderTableName = ""
        m_HierarchicalCustomOrderColumn = ""
        m_HierarchicalCustomParentColumn = ""
        m_HierarchicalUpdateOrder = bOldUpdateOrder
        m_HierarchicalUpdateParent = bOldUpdateParent
      End Try

    End Sub


#End Region

#Region "Indent & Outdent"

    ''' <summary>
    ''' Enables the Indent and Outdent menu items only if they exist, are enabled by
    ''' IsMenuItemEnabled, and the matching query passes.
    ''' </summary>
    Private Sub SetIndentOutdentEnabled()

      If MenuItem.KeyExists("Indent") Then
        Dim bIndent As Boolean = IsMenuItemEnabled("Indent")
        If bIndent Then
          ' Querying is skipped when the item is already disabled, which also avoids raising host
          ' events needlessly.
          bIndent = QueryIndent()
        End If
        MenuItem.Item("Indent").Enabled = bIndent
      End If
      If MenuItem.KeyExists("Outdent") Then
        Dim bOutdent As Boolean = IsMenuItemEnabled("Outdent")
        If bOutdent Then
          bOutdent = QueryOutdent()
        End If
        MenuItem.Item("Outdent").Enabled = bOutdent
      End If

    End Sub

    ''' <summary>
    ''' Checks, without moving anything, whether the current row can become a child of its preceding
    ''' sibling; the host can veto through QueryDragStart and DragEnter.
    ''' </summary>
    Private Function QueryIndent() As Boolean

      Dim bResult As Boolean = False

      ' Requires hierarchy actions, a current row inside the table, and an ID column.
      If DoActionsOnHierarchy(True) AndAlso m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex <= m_Table.RowCount - 1 AndAlso m_Table.Columns(m_IDColumn) Then
        Dim bOK As Boolean = True
        If bOK Then
          Dim oQuery As QueryDragStart = New QueryDragStart()
          oQuery.DragSource_ID = CLng(m_Table.GetValue(m_IDColumn))
          If m_BOIDColumn <> "" Then
            oQuery.DragSource_BOID = CLng(m_Table.GetValue(m_BOIDColumn))
          End If
          ' Defaults to allowed; only a handler that sets Handled can change the answer.
          oQuery.DragAllowed = True
          oQuery.ControlPressed = FormHost.ControlPressed
          Container.RaiseControlEvent(Me, oQuery)
          If oQuery.Handled Then
            bOK = oQuery.DragAllowed
          End If
        End If
        If bOK Then
          Dim oNode As TGNodes.Node = m_RowNodes.Item(CStr(m_Table.GetValue(m_IDColumn)))
          ' The root node (index 0) and a first child have no preceding sibling to become the new
          ' parent, so indenting is refused.
          If oNode.Index = 0 OrElse m_RowNodes.Item(oNode.ParentIndex).Children(0) = oNode.Index Then
            Return False
          End If
          Dim oEvt As DragEnter = New DragEnter()
          oEvt.DragSource_ID = CLng(m_Table.GetValue(m_IDColumn))
          If m_BOIDColumn <> "" Then
            oEvt.DragSource_BOID = CLng(m_Table.GetValue(m_BOIDColumn))
          End If
          If m_Table.Columns(m_HierarchicalParentColumn) Then
            oEvt.DragSource_ParentID = CLng(m_Table.GetValue(m_HierarchicalParentColumn))
          End If
          oEvt.ControlPressed = FormHost.ControlPressed
          oEvt.DropIntention = DropIntention.DropAfter
          Dim iTarget As Integer = oNode.Index
          ' If the node just before this one is on the same level, it is the preceding sibling and
          ' the row would become its last child.
          If m_RowNodes.Item(oNode.PrevHierarchal(False)).Level = oNode.Level Then
            ' Previous sibling becomes the new parent
            iTarget = oNode.PrevHierarchal(False)
            Dim iRDTarget As Integer = m_RowNodes.Item(iTarget).DataLink
            ' When the target's row index is outside the table, no event is raised and bOK stays
            ' True.
            If iRDTarget < m_Table.RowCount Then
              oEvt.DropTarget_ID = CLng(m_Table.GetValue(iRDTarget, m_IDColumn))
              If m_BOIDColumn <> "" Then
                oEvt.DropTarget_BOID = CLng(m_Table.GetValue(iRDTarget, m_BOIDColumn))
              End If
              If m_Table.Columns(m_HierarchicalParentColumn) Then
                oEvt.DropTarget_ParentID = CLng(m_Table.GetValue(iRDTarget, m_HierarchicalParentColumn))
              End If
              oEvt.DropIntention = DropIntention.DropAsLastChild
              Container.RaiseControlEvent(Me, oEvt)
              If oEvt.Handled Then
                bOK = oEvt.DropAllowed
              End If
            End If
          Else
            ' Find the last child one level deeper
            Do While m_RowNodes.Item(iTarget).Level <> oNode.Level + 1 AndAlso iTarget > 0
              ' Steps back through PrevHierarchal until reaching a node one level deeper than the
              ' row, or index 0.
              iTarget = m_RowNodes.Item(iTarget).PrevHierarchal(False)
            Loop
            ' E.g. a level-1 row preceded by a level-3 node: the loop stops at the nearest earlier
            ' level-2 node and the row is dropped after it, as the last child of its preceding
            ' sibling.
            Dim iRDTarget As Integer = m_RowNodes.Item(iTarget).DataLink
            If iRDTarget < m_Table.RowCount Then
              oEvt.DropTarget_ID = CLng(m_Table.GetValue(iRDTarget, m_IDColumn))
              If m_BOIDColumn <> "" Then
                oEvt.DropTarget_BOID = CLng(m_Table.GetValue(iRDTarget, m_BOIDColumn))
              End If
              If m_Table.Columns(m_HierarchicalParentColumn) Then
                oEvt.DropTarget_ParentID = CLng(m_Table.GetValue(iRDTarget, m_HierarchicalParentColumn))
              End If
              oEvt.DropIntention = DropIntention.DropAfter
              Container.RaiseControlEvent(Me, oEvt)
              If oEvt.Handled Then
                bOK = oEvt.DropAllowed
              End If
            End If
          End If
        End If
        ' The result is False only when a handler vetoed or when one of the early-return cases
        ' above hit.
        bResult = bOK
      End If

      Return bResult

    End Function

    ''' <summary>
    ''' Indents the current row for real: raises DragDropEvent with the same target choice as
    ''' QueryIndent and moves the row locally unless the host handles the event.
    ''' </summary>
    Private Sub Indent()

      ' LockBusinessItem must return False, otherwise nothing happens.
      If DoActionsOnHierarchy(True) AndAlso m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex <= m_Table.RowCount - 1 AndAlso m_Table.Columns(m_IDColumn) AndAlso Not LockBusinessItem() Then
        Dim oNode As TGNodes.Node = m_RowNodes.Item(CStr(m_Table.GetValue(m_IDColumn)))
        ' A first child has no preceding sibling to move under; this is the only structural check
        ' here, unlike QueryIndent.
        If m_RowNodes.Item(oNode.ParentIndex).Children(0) <> oNode.Index Then
          Dim oEvt As DragDropEvent = New DragDropEvent()
          oEvt.DragSource_ID = CLng(m_Table.GetValue(m_IDColumn))
          If m_BOIDColumn <> "" Then
            oEvt.DragSource_BOID = CLng(m_Table.GetValue(m_BOIDColumn))
          End If
          If m_Table.Columns(m_HierarchicalParentColumn) Then
            oEvt.DragSource_ParentID = CLng(m_Table.GetValue(m_HierarchicalParentColumn))
          End If
          oEvt.ControlPressed = FormHost.ControlPressed
          oEvt.DropIntention = DropIntention.DropAfter
          Dim iTarget As Integer = oNode.Index
          If m_RowNodes.Item(oNode.PrevHierarchal(False)).Level = oNode.Level Then
            ' Previous sibling becomes the new parent
            iTarget = oNode.PrevHierarchal(False)
            Dim iRDTarget As Integer = m_RowNodes.Item(iTarget).DataLink
            oEvt.DropTarget_ID = CLng(m_Table.GetValue(iRDTarget, m_IDColumn))
            If m_BOIDColumn <> "" Then
              oEvt.DropTarget_BOID = CLng(m_Table.GetValue(iRDTarget, m_BOIDColumn))
            End If
            If m_Table.Columns(m_HierarchicalParentColumn) Then
              oEvt.DropTarget_ParentID = CLng(m_Table.GetValue(iRDTarget, m_HierarchicalParentColumn))
            End If
            oEvt.DropIntention = DropIntention.DropAsLastChild
            Container.RaiseControlEvent(Me, oEvt)
            ' Any Handled event suppresses the local move, whatever DropAllowed says.
            If Not oEvt.Handled Then
              If m_HierarchicalParentColumn = "" AndAlso m_HierarchicalLocalOrderColumn = "" Then
                MoveToParent(oNode, m_RowNodes.Item(iTarget))
              Else
                MoveToParentLocalOrder(oNode, m_RowNodes.Item(iTarget))
              End If
            End If
          Else
            ' Find the last child one level deeper
            Do While m_RowNodes.Item(iTarget).Level <> oNode.Level + 1 AndAlso iTarget > 0
              iTarget = m_RowNodes.Item(iTarget).PrevHierarchal(False)
            Loop
            Dim iRDTarget As Integer = m_RowNodes.Item(iTarget).DataLink
            oEvt.DropTarget_ID = CLng(m_Table.GetValue(iRDTarget, m_IDColumn))
            If m_BOIDColumn <> "" Then
              oEvt.DropTarget_BOID = CLng(m_Table.GetValue(iRDTarget, m_BOIDColumn))
            End If
            If m_Table.Columns(m_HierarchicalParentColumn) Then
              oEvt.DropTarget_ParentID = CLng(m_Table.GetValue(iRDTarget, m_HierarchicalParentColumn))
            End If
            oEvt.DropIntention = DropIntention.DropAfter
            Container.RaiseControlEvent(Me, oEvt)
            ' The row is placed after the deepest-level child found, which makes it the last child
            ' of its preceding sibling.
            If Not oEvt.Handled Then
              If m_HierarchicalParentColumn = "" AndAlso m_HierarchicalLocalOrderColumn = "" Then
                MoveToNext(oNode, m_RowNodes.Item(iTarget))
              Else
                MoveToNextLocalOrder(oNode, m_RowNodes.Item(iTarget))
              End If
            End If
          End If
        End If
      End If

    End Sub

    ''' <summary>
    ''' Checks whether the current row can move out one level, to sit right after its parent; the
    ''' host can veto through QueryDragStart and DragEnter.
    ''' </summary>
    Private Function QueryOutdent() As Boolean

      Dim bResult As Boolean = False

      If DoActionsOnHierarchy(True) AndAlso m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex <= m_Table.RowCount - 1 AndAlso m_Table.Columns(m_IDColumn) Then
        Dim bOK As Boolean = True
        If bOK Then
          Dim oQuery As QueryDragStart = New QueryDragStart()
          oQuery.DragSource_ID = CLng(m_Table.GetValue(m_IDColumn))
          If m_BOIDColumn <> "" Then
            oQuery.DragSource_BOID = CLng(m_Table.GetValue(m_BOIDColumn))
          End If
          oQuery.DragAllowed = True
          oQuery.ControlPressed = FormHost.ControlPressed
          Container.RaiseControlEvent(Me, oQuery)
          If oQuery.Handled Then
            bOK = oQuery.DragAllowed
          End If
        End If
        If bOK Then
          Dim oNode As TGNodes.Node = m_RowNodes.Item(CStr(m_Table.GetValue(m_IDColumn)))
          ' Rows on level 1 or less are already top-level, so they cannot be outdented.
          If oNode.Level <= 1 Then
            Return False
          End If
          Dim oEvt As DragEnter = New DragEnter()
          oEvt.DragSource_ID = CLng(m_Table.GetValue(m_IDColumn))
          If m_BOIDColumn <> "" Then
            oEvt.DragSource_BOID = CLng(m_Table.GetValue(m_BOIDColumn))
          End If
          If m_Table.Columns(m_HierarchicalParentColumn) Then
            oEvt.DragSource_ParentID = CLng(m_Table.GetValue(m_HierarchicalParentColumn))
          End If
          oEvt.ControlPressed = FormHost.ControlPressed
          oEvt.DropIntention = DropIntention.DropAfter
          Dim iTarget As Integer = oNode.Index
          ' Only when the parent sits exactly one level above is a DragEnter raised; otherwise bOK
          ' stays True without asking the host.
          If m_RowNodes.Item(oNode.ParentIndex).Level = oNode.Level - 1 Then
            iTarget = oNode.ParentIndex
            Dim iRDTarget As Integer = m_RowNodes.Item(iTarget).DataLink
            oEvt.DropTarget_ID = CLng(m_Table.GetValue(iRDTarget, m_IDColumn))
            If m_BOIDColumn <> "" Then
              oEvt.DropTarget_BOID = CLng(m_Table.GetValue(iRDTarget, m_BOIDColumn))
            End If
            If m_Table.Columns(m_HierarchicalParentColumn) Then
              oEvt.DropTarget_ParentID = CLng(m_Table.GetValue(iRDTarget, m_HierarchicalParentColumn))
            End If
            oEvt.DropIntention = DropIntention.DropAfter
            Container.RaiseControlEvent(Me, oEvt)
            If oEvt.Handled Then
              bOK = oEvt.DropAllowed
            End If
          End If
        End If
        ' True when nothing vetoed the outdent.
        bResult = bOK
      End If

      Return bResult

    End Function

    ''' <summary>
    ''' Outdents the current row by dropping it after its parent, making it a sibling of its former
    ''' parent, unless the host handles the DragDropEvent.
    ''' </summary>
    Private Sub Outdent()

      If DoActionsOnHierarchy(True) AndAlso m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex <= m_Table.RowCount - 1 AndAlso m_Table.Columns(m_IDColumn) AndAlso Not LockBusinessItem() Then
        Dim oNode As TGNodes.Node = m_RowNodes.Item(CStr(m_Table.GetValue(m_IDColumn)))
        ' Level 1 rows are skipped, as in QueryOutdent.
        If oNode.Level > 1 Then
          Dim oEvt As DragDropEvent = New DragDropEvent()
          oEvt.DragSource_ID = CLng(m_Table.GetValue(m_IDColumn))
          If m_BOIDColumn <> "" Then
            oEvt.DragSource_BOID = CLng(m_Table.GetValue(m_BOIDColumn))
          End If
          If m_Table.Columns(m_HierarchicalParentColumn) Then
            oEvt.DragSource_ParentID = CLng(m_Table.GetValue(m_HierarchicalParentColumn))
          End If
          oEvt.ControlPressed = FormHost.ControlPressed
          oEvt.DropIntention = DropIntention.DropAfter
          Dim iTarget As Integer = oNode.Index
          If m_RowNodes.Item(oNode.ParentIndex).Level = oNode.Level - 1 Then
            ' The row is placed after its current parent
            iTarget = oNode.ParentIndex
            Dim iRDTarget As Integer = m_RowNodes.Item(iTarget).DataLink
            oEvt.DropTarget_ID = CLng(m_Table.GetValue(iRDTarget, m_IDColumn))
            If m_BOIDColumn <> "" Then
              oEvt.DropTarget_BOID = CLng(m_Table.GetValue(iRDTarget, m_BOIDColumn))
            End If
            If m_Table.Columns(m_HierarchicalParentColumn) Then
              oEvt.DropTarget_ParentID = CLng(m_Table.GetValue(iRDTarget, m_HierarchicalParentColumn))
            End If
            oEvt.DropIntention = DropIntention.DropAfter
            Container.RaiseControlEvent(Me, oEvt)
            ' A handled event leaves the move to the host; otherwise the move routine is chosen by
            ' the configured columns, as in DropRowInner.
            If Not oEvt.Handled Then
              If m_HierarchicalParentColumn = "" AndAlso m_HierarchicalLocalOrderColumn = "" Then
                MoveToNext(oNode, m_RowNodes.Item(iTarget))
              Else
                MoveToNextLocalOrder(oNode, m_RowNodes.Item(iTarget))
              End If
            End If
          End If
        End If
      End If

    End Sub

#End Region

#Region "OLAP"

    ''' <summary>
    ''' Interpolates one colour channel linearly from the outer value at Index 0 to the inner value
    ''' at Index UpperBound.
    ''' </summary>
    Private Function GetColorPiece(OuterColorPiece As Byte, InnerColorPiece As Byte, UpperBound As Integer, Index As Integer) As Integer
      Dim lDiff As Long = CLng(InnerColorPiece) - CLng(OuterColorPiece)
      ' E.g. outer 200, inner 100, UpperBound 4, Index 1: diff -100, 100/4*1 = 25, result 200-25 =
      ' 175; Index 4 gives 100. CByte rounds the step, and callers pass UpperBound greater than 0.
      Return OuterColorPiece + Math.Sign(lDiff) * CByte(Math.Abs(lDiff) / UpperBound * Index)
    End Function

    ''' <summary>
    ''' Applies the channel interpolation to red, green and blue separately.
    ''' </summary>
    Private Function GetCombinedColor(OuterColor As Color, InnerColor As Color, UpperBound As Integer, Index As Integer) As Color
      Dim iRed As Integer = GetColorPiece(OuterColor.R, InnerColor.R, UpperBound, Index)
      Dim iGreen As Integer = GetColorPiece(OuterColor.G, InnerColor.G, UpperBound, Index)
      Dim iBlue As Integer = GetColorPiece(OuterColor.B, InnerColor.B, UpperBound, Index)
      ' The three-argument FromArgb yields a fully opaque colour.
      Return Color.FromArgb(iRed, iGreen, iBlue)
    End Function

    ''' <summary>
    ''' For the OLAP style, creates or updates one format per column level ("collevN") and per row
    ''' level ("rowlevN"), shading from the outer colour at level 0 to the inner colour at the
    ''' deepest level.
    ''' </summary>
    Private Sub InitOlapDatarowFormats()

      If m_Style = StyleTypes.OLAP Then
        Dim iMaxLevel As Integer = m_ColNodes.MaxLevel
        ' With no deeper levels there is nothing to interpolate, and dividing by a max level of 0
        ' is avoided; a single level-0 format uses the outer colour.
        If iMaxLevel <= 0 Then
          AddOlapColDRF("collev0", m_OLAPColsColorOuter)
        Else
          ' E.g. max level 2 gives collev0 = outer, collev1 = halfway between, collev2 = inner.
          For iLevel As Integer = 0 To iMaxLevel
            Dim oColor As Color = GetCombinedColor(m_OLAPColsColorOuter, m_OLAPColsColorInner, iMaxLevel, iLevel)
            AddOlapColDRF("collev" & iLevel.ToString(), oColor)
          Next
        End If

        iMaxLevel = m_RowNodes.MaxLevel
        If iMaxLevel <= 0 Then
          AddOlapRowDRF("rowlev0", m_OLAPRowsColorOuter)
        Else
          For iLevel As Integer = 0 To iMaxLevel
            Dim oColor As Color = GetCombinedColor(m_OLAPRowsColorOuter, m_OLAPRowsColorInner, iMaxLevel, iLevel)
            AddOlapRowDRF("rowlev" & iLevel.ToString(), oColor)
          Next
        End If
      End If

    End Sub

    ''' <summary>
    ''' Adds or refreshes a row-level format whose header uses the full colour and whose cells use a
    ''' translucent version of it.
    ''' </summary>
    Private Sub AddOlapRowDRF(Key As String, BGColor As Color)

      If m_Formatting.Exist(Key) Then
        ' Existing formats are updated in place rather than re-added, so repeated initialisation
        ' does not duplicate keys.
        m_Formatting.UpdateFormatByKey(Key, BGColor, m_OLAPMixingRatio)
      Else
        Dim oFormat As New OblaTec.BW2Browser.Controls.Grid.Formatting.DataRowFormat(Me, Key)
        oFormat.Header.BackgroundFill.Color1 = BGColor
        oFormat.Header.Border.Draw3D = False
        ' m_OLAPMixingRatio becomes the alpha, so it must be within 0..255 or FromArgb throws.
        oFormat.Cell.BackgroundFill.Color1 = Color.FromArgb(CInt(m_OLAPMixingRatio), BGColor)
        oFormat.Cell.Border.Fill.Color1 = m_LineColor
        oFormat.Cell.Border.MiddleHorizontalBorderSize = 1
        oFormat.Cell.Border.MiddleVerticalBorderSize = 1
        oFormat.Cell.Border.RightBorderSize = 1
        oFormat.Cell.Border.LowerBorderSize = 1
        oFormat.Cell.Border.LeftBorderSize = 1
        m_Formatting.Add(oFormat)
      End If

    End Sub

    ''' <summary>
    ''' Column-level counterpart of AddOlapRowDRF: updates pass -1 instead of the mixing ratio, and
    ''' new formats paint cells with the opaque colour.
    ''' </summary>
    Private Sub AddOlapColDRF(Key As String, BGColor As Color)

      If m_Formatting.Exist(Key) Then
        m_Formatting.UpdateFormatByKey(Key, BGColor, -1)
      Else
        Dim oFormat As New OblaTec.BW2Browser.Controls.Grid.Formatting.DataRowFormat(Me, Key)
        oFormat.Header.BackgroundFill.Color1 = BGColor
        oFormat.Header.Border.Draw3D = False
        oFormat.Cell.BackgroundFill.Color1 = BGColor
        oFormat.Cell.Border.Fill.Color1 = m_LineColor
        oFormat.Cell.Border.MiddleHorizontalBorderSize = 1
        oFormat.Cell.Border.MiddleVerticalBorderSize = 1
        oFormat.Cell.Border.RightBorderSize = 1
        oFormat.Cell.Border.LowerBorderSize = 1
        oFormat.Cell.Border.LeftBorderSize = 1
        m_Formatting.Add(oFormat)
      End If

    End Sub

    ''' <summary>
    ''' Replaces m_OLAPTable on every call and fills it from the computed arrays; the Values second
    ''' dimension's upper bound is passed to the constructor.
    ''' </summary>
    Private Sub CalcNORMALDataMeasures(UBound As Integer, Indices(,) As Integer, Counts() As Integer, Values(,) As Double, Max(,) As Object, Min(,) As Object)
      m_OLAPTable = New OblaTec.BW2Browser.Controls.Grid.OLAPTable(m_RowNodes, m_ColNodes, Values.GetUpperBound(1))
      m_OLAPTable.SetData(UBound, Indices, Counts, Values, Max, Min)
    End Sub

#End Region

#End Region

  End Class

End Namespace
