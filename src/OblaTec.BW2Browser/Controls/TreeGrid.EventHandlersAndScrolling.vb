' Handles the grid's reactions to the outside world and its scroll mechanics. The menu and drag
' methods read ID, BOID and parent IDs from the table rows behind the current or dragged headers
' and hand typed event arguments to the container. The handlers for application and portal events
' all pass through EventsEnabled first. Most of them only record item IDs in the m_Collect…
' collections, but saves and deletes change m_Table at once. The scroll methods size the two
' scroll bars, which depend on each other, and apply a pending vertical position kept in
' m_ScrollVValue.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports NCrontab
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders.TGCaptions
Imports OblaTec.BW2Browser.Controls.Grid.TGNodes
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Properties
Imports OblaTec.BW2Browser.Reports
Imports OblaTec.BW2Browser.Tools
Imports BWCustomControls
Imports System.Linq

Namespace Controls
Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements IScrollable, IFilterable, IUpdatableGridInfo

    ''' <summary>
    ''' Builds an OnShowContextMenu argument for the cell under m_CellRow and m_CellHeader and
    ''' raises it through the container. ID and BOID are read only when the row's DataLink is a
    ''' valid table row; otherwise they stay 0, while RowIndex still carries the raw DataLink value.
    ''' If no cell header is set in a hierarchical grid, the first indented column stands in, so a
    ''' click in the tree area still yields that column's text and icons.
    ''' </summary>
    Private Sub RaiseOnShowContextMenu(ByVal IsGroupedHeader As Boolean)

        Dim boid As Long
        Dim id As Long

        Dim colIndex As Integer = -1
        Dim rowIndex As Integer = -1

        Dim isPicture As Boolean

        ' A link is reported only when linking is enabled and a link value is present.
        Dim isLink As Boolean = m_LinkEnabled _
                                AndAlso m_LinkValue <> ""

        Dim prefixIcon As Bitmap = Nothing
        Dim postfixText As String = ""
        Dim formattedText As String = ""
        ' The header starts as the clicked header and may be replaced by the indented column
        ' below; colIndex always follows whichever header is used.
        Dim header As Grid.TGHeaders.TGHeader = m_CellHeader

        If m_CellRow IsNot Nothing Then
            rowIndex = m_CellRow.m_Node.DataLink
            ' DataLink can be negative or past the table's end; in that case ID and BOID remain 0.
            If rowIndex >= 0 AndAlso rowIndex < m_Table.RowCount Then
                If m_Table.Columns(m_IDColumn) Then
                    id = CLng(m_Table.GetValue(rowIndex, m_IDColumn))
                End If
                If m_Table.Columns(m_BOIDColumn) Then
                    boid = CLng(m_Table.GetValue(rowIndex, m_BOIDColumn))
                End If
            End If
        End If

        If m_CellHeader IsNot Nothing Then
            colIndex = m_CellHeader.m_FieldIndex

        ElseIf m_Style = StyleTypes.Hierarchical Then

            ' Columns are scanned in order and the first with m_Indent wins. If none is indented,
            ' header stays Nothing and colIndex stays -1, so the event carries no text, icons or
            ' picture flag.
            For i As Integer = 0 To m_ColumnHeaders.Count - 1
                Dim currentHeader As TGHeader = m_ColumnHeaders.Item(i)
                If currentHeader.m_Indent Then
                    colIndex = currentHeader.m_FieldIndex
                    header = currentHeader
                    Exit For
                End If
            Next
        End If

        If header IsNot Nothing Then
            prefixIcon = GetPrefixPicture(header, rowIndex)
            postfixText = GetPostfixText(header, rowIndex)
            ' Text is formatted only when both the row and column indices fall inside the table;
            ' otherwise it stays empty.
            If rowIndex >= 0 AndAlso colIndex >= 0 AndAlso colIndex < m_Table.Columns.Count Then
                formattedText = GetFormattedText(m_Table.GetValue(rowIndex, colIndex), header.ValueFormat, -1, False)
            End If
            isPicture = header.m_PictureBehaviour
        End If

        Dim eventArg As New OnShowContextMenu With {
            .ID = id,
            .BOID = boid,
            .RowIndex = rowIndex,
            .ColumnIndex = colIndex,
            .IsLink = isLink,
            .IsPicture = isPicture,
            .IsGroupedRow = IsGroupedHeader,
            .Text = formattedText,
            .PrefixIcon = prefixIcon,
            .PostfixText = postfixText}

        ' Unlike RaiseOnShowPopupMenu, no fallback event follows the container's handling.
        Container.RaiseControlEvent(Me, eventArg)
    End Sub

    ''' <summary>
    ''' Resolves the cell exactly as RaiseOnShowContextMenu does and also carries the menubar. The
    ''' container's listeners get the argument first; the control's own ShowPopupMenu event fires
    ''' only if none of them set Handled.
    ''' </summary>
    Private Sub RaiseOnShowPopupMenu(ByVal IsGroupedHeader As Boolean, ByVal menubar As MenuBar)

        Dim boid As Long
        Dim id As Long
        Dim rowIndex As Integer = -1
        Dim colIndex As Integer = -1

        Dim isPicture As Boolean

        Dim isLink As Boolean = m_LinkEnabled _
                               AndAlso Not m_LinkValue = ""

        Dim prefixIcon As Bitmap = Nothing
        Dim postfixText As String = ""
        Dim formattedText As String = ""
        Dim header As Grid.TGHeaders.TGHeader = m_CellHeader

        If m_CellRow IsNot Nothing Then
            rowIndex = m_CellRow.m_Node.DataLink
            If rowIndex >= 0 AndAlso rowIndex < m_Table.RowCount Then
                If m_Table.Columns(m_IDColumn) Then
                    id = CLng(m_Table.GetValue(rowIndex, m_IDColumn))
                End If
                If m_Table.Columns(m_BOIDColumn) Then
                    boid = CLng(m_Table.GetValue(rowIndex, m_BOIDColumn))
                End If
            End If
        End If

        If m_CellHeader IsNot Nothing Then
            colIndex = m_CellHeader.m_FieldIndex

        ElseIf m_Style = StyleTypes.Hierarchical Then

            For i As Integer = 0 To m_ColumnHeaders.Count - 1
                Dim currentHeader As TGHeader = m_ColumnHeaders.Item(i)
                If currentHeader.m_Indent Then
                    colIndex = currentHeader.m_FieldIndex
                    header = currentHeader
                    Exit For
                End If
            Next
        End If

        If header IsNot Nothing Then
            prefixIcon = GetPrefixPicture(header, rowIndex)
            postfixText = GetPostfixText(header, rowIndex)
            If rowIndex >= 0 AndAlso colIndex >= 0 AndAlso colIndex < m_Table.Columns.Count Then
                formattedText = GetFormattedText(m_Table.GetValue(rowIndex, colIndex), header.ValueFormat, -1, False)
            Else
                formattedText = ""
            End If
            isPicture = header.m_PictureBehaviour
        End If

        Dim eventArg As New OnShowPopupMenu With {
            .ID = id,
            .BOID = boid,
            .RowIndex = rowIndex,
            .ColumnIndex = colIndex,
            .IsLink = isLink,
            .IsPicture = isPicture,
            .IsGroupedRow = IsGroupedHeader,
            .Text = formattedText,
            .PrefixIcon = prefixIcon,
            .PostfixText = postfixText,
            .MenuBar = menubar}

        Container.RaiseControlEvent(Me, eventArg)

        If Not eventArg.Handled Then
            RaiseEvent ShowPopupMenu(Me, eventArg)
        End If
    End Sub

    ''' <summary>
    ''' Runs when the drag target header changes. Resolves ID and BOID for the old target, the
    ''' source and the new target, plus parent IDs for the source and new target. It then raises
    ''' DragLeave for the old target. Next it either blocks the drop, when the target sits under the
    ''' dragged node, or raises DragEnter and turns the handler's answer into a cursor and
    ''' m_DropIntention.
    ''' </summary>
    Private Sub RaiseDragLeaveAndEnter(ByVal OldTarget As Grid.TGHeaders.TGHeader, ByVal NewTarget As Grid.TGHeaders.TGHeader,
                                       ByVal Source As Grid.TGHeaders.TGHeader)
        Dim boidOfSource As Long
        Dim boidOfTarget As Long
        Dim boidOfOldTarget As Long

        Dim idOfSource As Long
        Dim idOfTarget As Long
        Dim idOfOldTarget As Long
        Dim idOfSourceParent As Long
        Dim idOfTargetParent As Long

        If OldTarget IsNot Nothing Then
            Dim index As Integer = OldTarget.m_Node.DataLink
            If index >= 0 AndAlso index < m_Table.RowCount Then
                If m_Table.Columns(m_IDColumn) Then
                    idOfOldTarget = CLng(m_Table.GetValue(index, m_IDColumn))
                End If
                If m_Table.Columns(m_BOIDColumn) Then
                    boidOfOldTarget = CLng(m_Table.GetValue(index, m_BOIDColumn))
                End If
            End If
        End If

        ' Parent IDs come from the hierarchical parent column when it exists. Otherwise they come
        ' from the ID column of the parent node's row: a source whose node's ParentIndex points to
        ' a node linked to row 2 gets row 2's ID as its parent ID.
        Dim isHierarchical As Boolean = m_Table.Columns(m_HierarchicalParentColumn)

        If Source IsNot Nothing Then
            Dim index As Integer = Source.m_Node.DataLink
            If index >= 0 AndAlso index < m_Table.RowCount Then
                If isHierarchical Then
                    idOfSourceParent = CLng(m_Table.GetValue(index, m_HierarchicalParentColumn))
                End If
                If m_Table.Columns(m_IDColumn) Then
                    If Not isHierarchical Then
                        idOfSourceParent = CLng(m_Table.GetValue(m_RowNodes.Item(Source.m_Node.ParentIndex).DataLink,
                                                                 m_IDColumn))
                    End If
                    idOfSource = CLng(m_Table.GetValue(index, m_IDColumn))
                End If
                If m_Table.Columns(m_BOIDColumn) Then
                    boidOfSource = CLng(m_Table.GetValue(index, m_BOIDColumn))
                End If
            End If
        End If
        If NewTarget IsNot Nothing Then
            Dim index As Integer = NewTarget.m_Node.DataLink
            If index >= 0 AndAlso index < m_Table.RowCount Then
                If isHierarchical Then
                    idOfTargetParent = CLng(m_Table.GetValue(index, m_HierarchicalParentColumn))
                End If
                If m_Table.Columns(m_IDColumn) Then
                    If Not isHierarchical Then
                        idOfTargetParent = CLng(m_Table.GetValue(m_RowNodes.Item(NewTarget.m_Node.ParentIndex).DataLink,
                                                                 m_IDColumn))
                    End If
                    idOfTarget = CLng(m_Table.GetValue(index, m_IDColumn))
                End If
                If m_Table.Columns(m_BOIDColumn) Then
                    boidOfTarget = CLng(m_Table.GetValue(index, m_BOIDColumn))
                End If
            End If
        End If

        ' Nothing is raised when source and target IDs are equal, as when hovering over the
        ' dragged row itself. Both being 0 counts as equal too.
        If idOfSource <> idOfTarget Then
            Me.Cursor = Cursors.Arrow

            Dim eventArg As New DragLeave With {
                .DragSource_ID = idOfSource,
                .DragSource_BOID = boidOfSource,
                .DropTarget_ID = idOfOldTarget,
                .DropTarget_BOID = boidOfOldTarget,
                .ControlPressed = FormHost.ControlPressed}

            Me.Container.RaiseControlEvent(Me, eventArg)

            ' When the new target's node reports the source node's key as an ancestor, the No
            ' cursor is shown and DragEnter is skipped. m_DropIntention still follows the Control
            ' key.
            If NewTarget IsNot Nothing AndAlso Source IsNot Nothing AndAlso
                NewTarget.m_Node.IsAncestor(Source.m_Node.Key) Then

                Me.Cursor = Cursors.No
                If FormHost.ControlPressed Then
                    m_DropIntention = DropIntention.DropAsLastChild
                Else
                    m_DropIntention = DropIntention.DropAfter
                End If
            Else
                ' The defaults are DropAfter with a Move effect, and Control switches the
                ' intention to DropAsLastChild. DropAllowed is False when there is no new target.
                ' Container handlers may change the effect, the allowance and the intention before
                ' the cursor is chosen.
                Dim eventArg2 As New DragEnter With {
                    .DragSource_ID = idOfSource,
                    .DragSource_BOID = boidOfSource,
                    .DragSource_ParentID = idOfSourceParent,
                    .DropTarget_ID = idOfTarget,
                    .DropTarget_BOID = boidOfTarget,
                    .DropTarget_ParentID = idOfTargetParent,
                    .ControlPressed = FormHost.ControlPressed,
                    .DropIntention = DropIntention.DropAfter,
                    .DropEffect = DragDropEffects.Move}

                If eventArg2.ControlPressed Then eventArg2.DropIntention = DropIntention.DropAsLastChild

                eventArg2.DropAllowed = NewTarget IsNot Nothing
                Container.RaiseControlEvent(Me, eventArg2)
                ' None gives No. Move with the drop allowed gives UpArrow for child drops and
                ' Arrow for sibling drops. Move with the drop refused gives No. Any other effect
                ' keeps the Arrow set earlier.
                Select Case eventArg2.DropEffect
                    Case DragDropEffects.None
                        Me.Cursor = Cursors.No
                    Case DragDropEffects.Move
                        If eventArg2.DropAllowed Then
                            If eventArg2.DropIntention = DropIntention.DropAsLastChild OrElse
                               eventArg2.DropIntention = DropIntention.DropAsFirstChild Then
                                Me.Cursor = Cursors.UpArrow
                            Else
                                Me.Cursor = Cursors.Arrow
                            End If
                        Else
                            Me.Cursor = Cursors.No
                        End If
                End Select
                ' The handler's final intention is stored even when the cursor shows No.
                m_DropIntention = eventArg2.DropIntention
            End If
        End If
    End Sub

    ''' <summary>
    ''' Single gate for every external event handler in this file. It is False once disposed, while
    ''' either ignore flag is set, without a container or business item, while that item is entering
    ''' edit mode, or when the data provider is closed. Container is tested before its members are
    ''' touched.
    ''' </summary>
    Private Function EventsEnabled() As Boolean
        If Disposed OrElse
            IgnoreEvents OrElse
            m_IgnoreEvents OrElse
            Container Is Nothing OrElse
            Container.BusinessItem Is Nothing OrElse
            Container.BusinessItem.EnteringEditmode OrElse
            Container.ControlDataProvider.IsClosed Then

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reacts to any saved item. Toolbars are reconfigured only for this control's own item. For
    ''' relevant data, new items either scroll to the selection (hierarchical) or go through the
    ''' created-ID path. Existing items are re-queried by ID and merged into m_Table row by row.
    ''' </summary>
    Private Sub m_App_ItemSave(Item As BusinessItem) Handles m_App.ItemSave

        If EventsEnabled() Then
            If Item Is Container.BusinessItem Then
                ConfigureToolbars()
            End If

            If IsDataRelevant(Item.BusinessObject, Item.ID, Item.IsJustCreated) Then
                If Item.IsJustCreated Then
                    If m_Style = StyleTypes.Hierarchical Then
                        If Not SelectionVisible() Then ScrollToSelection()
                    Else
                        If m_UpdateEnabled Then
                            If Not Container.ControlDataProvider.IsClosed Then
                                ' m_NewItemID is set before the handoff; m_App_ItemCreated applies
                                ' its own relevance and duplicate checks and only records the ID.
                                m_NewItemID = Item.ID
                                m_App_ItemCreated(Item.ID, Item.BusinessObject)
                            End If
                        End If
                    End If
                Else
                    ' AndAlso binds tighter than OrElse, so this reads as (not hierarchical and
                    ' updates enabled) or (hierarchical with a parent column). A hierarchical grid
                    ' without a parent column falls to the ElseIf and only records the ID.
                    If m_Style <> StyleTypes.Hierarchical AndAlso m_UpdateEnabled OrElse
                        m_Style = StyleTypes.Hierarchical AndAlso m_HierarchicalParentColumn <> "" Then

                        If m_IDColumn <> "" _
                            AndAlso m_Table.Columns(m_IDColumn) Then

                            ' The ID is recorded as saved before the reload, whatever the reload
                            ' finds.
                            m_CollectSavedIDs = SetCollectIDExplicit(m_CollectSavedIDs, Item.ID)

                            ' The grid's own statement is restricted to the saved item. With
                            ' m_IDColumn "ID" and Item.ID 42, the filter is "ID = 42". A blank
                            ' statement skips the reload. Before querying, LEFT MERGE JOIN is
                            ' rewritten to LEFT JOIN case-insensitively.
                            Dim whereCondition As String = GetStatement(m_IDColumn & " = " & Item.ID,
                                                                        False, Nothing, True, True)
                            If whereCondition.Trim <> "" Then
                                whereCondition = Replace(whereCondition, "LEFT MERGE JOIN", "LEFT JOIN",
                                                         Compare:=CompareMethod.Text)

                                Dim resultTable As Table = MyBase.GetTable(whereCondition)

                                ' A returned row means the item still matches the grid's statement
                                ' and is merged in. No row means it no longer matches and it is
                                ' removed; a refresh follows only if DeleteByRowIndex returns True
                                ' and closing edit items isn't ignored.
                                If resultTable IsNot Nothing AndAlso
                               resultTable.RowCount > 0 Then

                                    RememberSelectedIDs()
                                    resultTable = ExtractStreamColumns(resultTable, Nothing)

                                    For rowIndex As Integer = 0 To resultTable.RowCount - 1

                                        Dim id As Long = CLng(resultTable.GetValue(rowIndex, m_IDColumn))
                                        ' A base index of -1 means the ID is not yet in m_Table,
                                        ' so the row is inserted; otherwise it is updated in place
                                        ' at that base row.
                                        Dim baseRowIndex As Integer = m_Table.GetBaseRowIndex(id, m_IDColumn)
                                        If baseRowIndex = -1 Then
                                            InsertByItemID(id, resultTable, rowIndex)
                                        Else
                                            m_Table.UpdateByItemID(id, baseRowIndex, resultTable, rowIndex)
                                        End If

                                        ' After each merged row, the current row is re-selected
                                        ' from m_CurrentNodeIndex's DataLink, or cleared with -1
                                        ' when that node index is out of range.
                                        If m_CurrentNodeIndex >= 0 AndAlso m_CurrentNodeIndex < m_RowNodes.Count Then
                                            SelectCurrentRow(m_RowNodes.Item(m_CurrentNodeIndex).DataLink, False, False,
                                                             False, True)
                                        Else
                                            SelectCurrentRow(-1, False, False, False, True)
                                        End If
                                    Next

                                    ' With m_IgnoreCloseEditItem set, the full refresh is skipped
                                    ' and only DataRefreshed fires; exceptions from its handlers
                                    ' are swallowed.
                                    If Not m_IgnoreCloseEditItem Then
                                        RefreshDataInner(True, True)
                                    Else
                                        Try
                                            RaiseEvent DataRefreshed(Me)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    If DeleteByRowIndex(Item.ID, Nothing, True) _
                                   AndAlso Not m_IgnoreCloseEditItem Then
                                        RefreshDataInner(True, True)
                                    End If
                                End If
                            End If
                        End If
                    ElseIf m_Style = StyleTypes.Hierarchical Then
                        m_CollectSavedIDs = SetCollectIDExplicit(m_CollectSavedIDs, Item.ID)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes a deleted item from m_Table at once, if it is present, while keeping the current row
    ''' by ID. Hierarchical grids without a parent column are skipped, and the ID is recorded only
    ''' when the row exists.
    ''' </summary>
    Private Sub m_App_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemDelete

        If EventsEnabled() Then

            If m_Style <> StyleTypes.Hierarchical OrElse Not m_HierarchicalParentColumn = "" Then

                If m_IDColumn <> "" _
                    AndAlso m_Table.Columns(m_IDColumn) Then

                    If m_Table.GetBaseRowIndex(ItemID, m_IDColumn) <> -1 Then
                        m_CollectDeletedIDs = SetCollectIDExplicit(m_CollectDeletedIDs, ItemID)

                        ' Whether the item was the last row must be known before DeleteByValue
                        ' removes it.
                        m_SelectLastRow = IsLastRow(ItemID)

                        ' The current row is tracked by ID because deleting shifts indices. With
                        ' current row 7 holding ID 500, deleting row 3 moves ID 500 to row 6,
                        ' which is made current again. An out-of-range current index is reset to
                        ' -1 instead.
                        Dim currentID As Long = 0
                        If m_Table.CurrentRowIndex > -1 Then
                            If m_Table.CurrentRowIndex < m_Table.RowCount Then
                                currentID = CLng(m_Table.GetValue(m_Table.CurrentRowIndex, m_IDColumn))
                            Else
                                m_Table.CurrentRowIndex = -1
                            End If
                        End If

                        m_Table.DeleteByValue(ItemID, m_IDColumn)

                        ' When the deleted row was current, or no row was current, CurrentRowIndex
                        ' is left as the table left it.
                        If currentID <> ItemID AndAlso currentID <> 0 Then
                            m_Table.CurrentRowIndex = m_Table.GetRowIndex(currentID, m_IDColumn)
                        End If

                        SetIsAbleToReceiveMoreData()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only records the ID for later processing; nothing is inserted here. IDs already in the table
    ''' are skipped, so a creation reported both through ItemSave and ItemCreated is not collected
    ''' for an existing row.
    ''' </summary>
    Private Sub m_App_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemCreated

        If EventsEnabled() AndAlso
            IsDataRelevant(boi, ItemID, True) Then

            ' Equivalent to "not hierarchical, or hierarchical with a parent column", the same
            ' rule as in m_App_ItemDelete.
            If m_Style <> StyleTypes.Hierarchical OrElse
                       m_Style = StyleTypes.Hierarchical AndAlso Not m_HierarchicalParentColumn = "" Then

                If m_IDColumn <> "" _
                    AndAlso m_Table.Columns(m_IDColumn) Then

                    If m_Table.GetBaseRowIndex(ItemID, m_IDColumn) = -1 Then
                        m_CollectCreatedIDs = SetCollectIDExplicit(m_CollectCreatedIDs, ItemID)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUpdated
        If EventsEnabled() Then

            If IsDataRelevant(boi, ItemID, False) Then
                If m_IDColumn <> "" _
                    AndAlso m_Table.Columns(m_IDColumn) Then

                    m_CollectUpdatedIDs = SetCollectIDExplicit(m_CollectUpdatedIDs, ItemID)
                End If
            End If

            ' Runs even for items that are not data-relevant. Any resolved translation cached for
            ' this ID is dropped and translations are refreshed.
            If m_Table.m_fulltranslateResolved IsNot Nothing Then
                If m_Table.m_fulltranslateResolved.ContainsKey(ItemID) Then
                    m_Table.m_fulltranslateResolved.Remove(ItemID)
                    RefreshTranslations()
                End If
            End If

            ' An OLAP grid only flags its cube for refresh when the updated item is the cube's
            ' business item.
            If m_Style = StyleTypes.OLAP Then
                If m_CubeBI IsNot Nothing Then
                    If m_CubeBI.ID = ItemID Then
                        m_RefreshCube = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the portal finishes a batch of server events, data validation runs first and cube
    ''' validation second.
    ''' </summary>
    Private Sub m_Portal_ServerEventUpdateComplete() Handles m_Portal.ServerEventUpdateComplete

        If EventsEnabled() Then
            ValidateDataSE()
            ValidateCube()
        End If
    End Sub

    ''' <summary>
    ''' Only raises a flag, so a burst of cache changes leads to a single RefreshTranslations in
    ''' m_App_CacheUpdateComplete. The flag is set whether or not the ID is in the table, as long as
    ''' the ID column exists.
    ''' </summary>
    Private Sub m_App_CacheChanged(ByVal ID As Long, ByVal boi As BusinessObjectInfo, ByVal Delete As Boolean) Handles m_App.CacheChanged
        If EventsEnabled() Then
            If m_IDColumn <> "" _
                AndAlso m_Table.Columns(m_IDColumn) Then

                If m_Table.GetRowIndex(ID, m_IDColumn) <> -1 Then
                    m_NeedsRetranslate = True
                Else
                    m_NeedsRetranslate = True
                End If
            End If
        End If
    End Sub

    Private Sub m_App_CacheUpdateComplete() Handles m_App.CacheUpdateComplete
        If EventsEnabled() Then
            ' The flag is cleared only after the refresh has run.
            If m_NeedsRetranslate Then
                RefreshTranslations()
                m_NeedsRetranslate = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the read state of a displayed row in place, unless m_ItemReadHandled is set or
    ''' marking as read is off. After rows are rearranged, a full data refresh runs when
    ''' m_ItemReadRegroup is set; otherwise the control just repaints. Errors are traced, not
    ''' rethrown.
    ''' </summary>
    Private Sub m_Portal_ItemReadChanged(ByVal ID As Long) Handles m_Portal.ItemReadChanged
        If EventsEnabled() AndAlso
            Not m_ItemReadHandled AndAlso
            m_MarkItemAsRead AndAlso
            m_Table IsNot Nothing AndAlso
            m_Table.Columns(m_IDColumn) Then

            Try
                Dim rowIndex As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
                If rowIndex >= 0 AndAlso rowIndex < m_Table.RowCount Then
                    UpdateItemRead(ID, rowIndex)
                    ArrangeRows()
                    If m_ItemReadRegroup Then
                        RefreshDataInner(True, True)
                    Else
                        Refresh()
                    End If
                End If
            Catch ex As Exception
                TraceError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lock and unlock toggle the ID in m_CollectLockedIDs through SetCollectID's True or False
    ''' argument; this happens only when locks are shown.
    ''' </summary>
    Private Sub m_App_ItemLocked(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemLocked
        If EventsEnabled() AndAlso m_ShowItemLocked Then
            m_CollectLockedIDs = SetCollectID(m_CollectLockedIDs, ItemID, True)
        End If
    End Sub

    Private Sub m_App_ItemUnlocked(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUnlocked
        If EventsEnabled() AndAlso m_ShowItemLocked Then
            m_CollectLockedIDs = SetCollectID(m_CollectLockedIDs, ItemID, False)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the toolbar's Enabled state in step with the control's.
    ''' </summary>
    Private Sub TreeGrid_PropertyChanged(ByVal sender As Forms.Control, ByVal PropertyName As String) Handles Me.PropertyChanged

        If EventsEnabled() AndAlso PropertyName = "Enabled" Then
            Me.ToolBar.Enabled = Enabled
            Me.ToolBar.Refresh()
        End If
    End Sub

    Private Sub m_Item_ReadOnlyChanged(ByVal sender As BusinessItem) Handles m_Item.ReadOnlyChanged
        If EventsEnabled() Then
            ' Toolbars are reconfigured before being enabled and repainted, so the refresh shows
            ' the new read-only state.
            ConfigureToolbars()

            Me.ToolBar.Enabled = Enabled
            Me.ToolBar.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Intercepts the toolbar's BeforeDropDownClick for the SavedFilters menu. Only the
    ''' ClearSavedFilters entry is marked handled, loses its ButtonItem and is allowed to click;
    ''' every other entry passes untouched.
    ''' </summary>
    Private Sub m_Item_ControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg) Handles m_Item.ControlEvent
        If EventsEnabled() AndAlso
            TypeOf sender Is ToolBar AndAlso
            TypeOf e Is DropDownButtonMenuItem.BeforeDropDownClick Then

            Dim classEvent As DropDownButtonMenuItem.BeforeDropDownClick = e

            If classEvent.MenuItemName = "SavedFilters" AndAlso
                classEvent.SelectedItem.Key = "ClearSavedFilters" Then

                classEvent.Handled = True
                classEvent.ButtonItem = Nothing
                classEvent.AllowClick = True
            End If
        End If
    End Sub


#Region "mechanic of scroll"

    ''' <summary>
    ''' Any horizontal change re-lays the columns and repaints. The Scroll event runs the same code,
    ''' so dragging the thumb updates the view while it moves.
    ''' </summary>
    Private Sub m_ScrollH_Change() Handles m_ScrollH.Change
        ArrangeColumns()
        Refresh()
    End Sub

    Private Sub m_ScrollH_Scroll() Handles m_ScrollH.Scroll
        m_ScrollH_Change()
    End Sub

    ''' <summary>
    ''' Same for the vertical bar: rows are rearranged and repainted on both Change and Scroll.
    ''' </summary>
    Private Sub m_ScrollV_Change() Handles m_ScrollV.Change
        ArrangeRows()
        Refresh()
    End Sub

    Private Sub m_ScrollV_Scroll() Handles m_ScrollV.Scroll
        m_ScrollV_Change()
    End Sub

    Public ReadOnly Property ScrollV As ScrollBar Implements IScrollable.ScrollV
        Get
            Return m_ScrollV
        End Get
    End Property

    Public ReadOnly Property ScrollH As ScrollBar Implements IScrollable.ScrollH
        Get
            Return m_ScrollH
        End Get
    End Property

    ''' <summary>
    ''' Timer for auto-scrolling while the mouse is held on a hierarchical row. Each tick moves the
    ''' vertical bar by that row's height, down or up per m_ToScrollDown, and switches itself off at
    ''' Max or 0. With height 20, Value 70 and Max 100, scrolling down goes 70 to 90, then snaps to
    ''' 100 because 90 + 20 exceeds Max. Exceptions are swallowed.
    ''' </summary>
    Private Sub m_AutoScrolling_Tick(sender As Object, e As EventArgs) Handles m_AutoScrolling.Tick
        Dim M_true As Boolean = True
        Try
            If m_RowMouseDownHierarchal Is Nothing Then Exit Sub
            Dim graph As Integer = m_RowMouseDownHierarchal.m_Rect.Height
            Select Case m_ToScrollDown
                ' The Select Case compares m_ToScrollDown against a local True.
                Case M_true
                    If m_ScrollV.Value = m_ScrollV.Max Then
                        m_AutoScrolling.Enabled = False
                        Exit Sub
                    End If
                    m_ScrollV.Value += graph
                    If m_ScrollV.Value + graph > m_ScrollV.Max Then
                        m_ScrollV.Value = m_ScrollV.Max
                    End If
                Case Else
                    If m_ScrollV.Value = 0 Then
                        m_AutoScrolling.Enabled = False
                        Exit Sub
                    End If

                    m_ScrollV.Value -= graph
                    If m_ScrollV.Value - graph < 0 Then
                        m_ScrollV.Value = 0
                    End If
            End Select

            ' A final clamp to Min and Max keeps the value within the bar's range.
            CheckScrollVertical()

        Catch
        End Try
    End Sub

    Private Sub CheckScrollHorizontal()
        If m_ScrollH.Value < m_ScrollH.Min Then
            m_ScrollH.Value = m_ScrollH.Min
        End If
        If m_ScrollH.Value > m_ScrollH.Max Then
            m_ScrollH.Value = m_ScrollH.Max
        End If
    End Sub

    Private Sub CheckScrollVertical()
        If m_ScrollV.Value < m_ScrollV.Min Then
            m_ScrollV.Value = m_ScrollV.Min
        End If
        If m_ScrollV.Value > m_ScrollV.Max Then
            m_ScrollV.Value = m_ScrollV.Max
        End If
    End Sub

    ''' <summary>
    ''' Applies a pending position from m_ScrollVValue once, where -1 means none, and only while the
    ''' bar is visible; the pending value is then cleared. Otherwise the bar is reset to Min.
    ''' </summary>
    Private Sub UpdateScrollValue()

        If m_ScrollVValue <> -1 AndAlso m_ScrollV.Visible Then
            m_ScrollV.Value = m_ScrollVValue
            m_ScrollVValue = -1
        Else
            m_ScrollV.Value = m_ScrollV.Min
        End If
    End Sub


    ''' <summary>
    ''' The bars affect each other: the vertical bar's width enters the horizontal sum, and the
    ''' horizontal bar's height enters the vertical sum. If the vertical pass flips visibility,
    ''' horizontal is recomputed, and if that flips horizontal too, vertical runs once more. No pass
    ''' repeats beyond that.
    ''' </summary>
    Private Sub CalcScrollBars()

        CalcScrollHorizontal()
        Dim oldScrollVertical As Boolean = m_ScrollV.Visible
        Dim oldScrollHorizontal As Boolean = m_ScrollH.Visible
        CalcScrollVertical()

        If oldScrollVertical <> m_ScrollV.Visible Then
            CalcScrollHorizontal()
            If oldScrollHorizontal <> m_ScrollH.Visible Then CalcScrollVertical()
        End If
    End Sub

    ''' <summary>
    ''' Sums the content width. For OLAP, it takes the root column node's size, plus its children
    ''' only when expanded (Abs of CInt(True) is 1), plus the right border when there is no vertical
    ''' bar. Otherwise it sums header widths, relative ones when autosizing with the header being
    ''' resized as the fixed point. The last column counts as the minimum width once it exceeds
    ''' twice the minimum.
    ''' </summary>
    Private Sub CalcScrollHorizontal()

        Dim oldScrollHorizontal As Boolean = m_ScrollH.Visible
        Dim useAutosize As Boolean = AutosizeColumns AndAlso Not m_Style = StyleTypes.OLAP
        Dim sum As Integer = 0

        If m_Style = StyleTypes.OLAP Then
            Dim node As Grid.TGNodes.Node = m_ColNodes.Item(0)
            sum = node.ChildrenSize * Math.Abs(CInt(node.Expanded)) + node.Size +
                  Math.Abs(CInt(Not m_ScrollV.Visible)) * m_RightBorder
        Else
            Dim posToExclude As Integer = 0
            Dim posMoved As Integer = 0
            If m_SizeHeader IsNot Nothing AndAlso m_Sizing Then
                posMoved = m_SizeHeader.Index
            End If
            If useAutosize Then
                posToExclude = m_ColumnHeaders.GetDifference(posMoved)
            End If

            For i As Integer = 0 To m_ColumnHeaders.Count - 1
                Dim header As TGHeader = m_ColumnHeaders(i)

                If useAutosize Then
                    Dim width As Integer = header.GetWidthRelative(posMoved, posToExclude)
                    If i = m_ColumnHeaders.Count - 1 _
                            AndAlso width - TGHeader.m_DefaultMinimumWidth > TGHeader.m_DefaultMinimumWidth Then

                        width = TGHeader.m_DefaultMinimumWidth
                    End If
                    sum += width
                Else
                    sum += header.GetWidth
                End If
            Next

            If m_Style = StyleTypes.Normal Then
                sum += GetRowIndention(m_RowGCHeaders.Count)
            End If
        End If

        If m_ScrollV.Visible Then
            sum += m_ScrollV.Size.Width
        End If

        ' With autosizing, content at most 5 pixels wider than the headers hides the bar, as does
        ' a grid not showing normal content. Otherwise, a sum of 820 with a right border of 20
        ' against a width of 780 shows the bar, since 800 > 780, and sets Max to 20.
        If useAutosize AndAlso sum - 5 <= m_HeadersRect.Width OrElse Not ShowNormalGridContent() Then
            m_ScrollH.Visible = False
        Else
            m_ScrollH.Visible = sum - m_RightBorder > m_HeadersRect.Width
        End If

        If m_ScrollH.Visible Then
            m_ScrollH.Max = sum - m_HeadersRect.Width - m_RightBorder
            m_ScrollH.DisplaySize = m_HeadersRect.Width
        End If

        ' The position resets to Min whenever visibility flips.
        If m_ScrollH.Visible <> oldScrollHorizontal Then m_ScrollH.Value = m_ScrollH.Min


    End Sub

    ''' <summary>
    ''' Sums the content height from the root row node: its children's size, and for OLAP its own
    ''' size plus the children only when expanded. The horizontal bar's height minus the lower
    ''' border is added when shown. With sum 1000, data height 400 and row height 20, Max is 600,
    ''' DisplaySize is 400 and PageStep is 380. A visibility flip applies any pending position or
    ''' resets to Min.
    ''' </summary>
    Private Sub CalcScrollVertical()

        Dim oldScrollVertical As Boolean = m_ScrollV.Visible
        Dim sum As Integer = 0

        Dim rowNode As Grid.TGNodes.Node = m_RowNodes.Item(0)
        If m_Style = StyleTypes.OLAP Then
            sum = rowNode.ChildrenSize * Math.Abs(CInt(rowNode.Expanded)) + rowNode.Size
        Else
            sum = rowNode.ChildrenSize
        End If

        If m_ScrollH.Visible Then
            sum += (m_ScrollH.Size.Height - m_LowerBorder)
        End If

        m_ScrollV.Visible = ShowNormalGridContent() AndAlso sum > m_DataRect.Height
        If m_ScrollV.Visible Then
            Dim delta As Integer = m_DataRect.Height

            m_ScrollV.Max = sum - delta
            m_ScrollV.DisplaySize = delta
            m_ScrollV.PageStep = delta - m_RowHeight

        End If

        If m_ScrollV.Visible <> oldScrollVertical Then
            UpdateScrollValue()
        End If
    End Sub

    ''' <summary>
    ''' Only acts when the vertical bar is visible: the target is computed into m_ScrollVValue and
    ''' then applied.
    ''' </summary>
    Public Sub ScrollToSelection()

        If m_ScrollV.Visible Then
            ScrollToSelectionInner()
            UpdateScrollValue()
        End If
    End Sub

    ''' <summary>
    ''' Walks nodes in hierarchical order from the root's first child, adding their sizes until
    ''' reaching the node linked to the current table row, so j is that row's top offset. A node
    ''' index of 0 or less ends the walk. Only offsets past the first screen store a position, which
    ''' centres the row: offset 900 with height 400 gives 700.
    ''' </summary>
    Private Sub ScrollToSelectionInner()
        If m_RowNodes.Item(0).ChildCount = 0 OrElse
            m_Table.CurrentRowIndex < 0 OrElse
            m_Table.CurrentRowIndex > m_Table.RowCount - 1 Then

            Exit Sub
        End If

        Dim i As Integer = m_RowNodes(0).Children(0)
        Dim j As Integer
        Do While i > 0 AndAlso m_RowNodes.Item(i).DataLink <> m_Table.CurrentRowIndex
            j += m_RowNodes.Item(i).Size
            i = m_RowNodes.Item(i).NextHierarchal(True)
        Loop

        If i > 0 AndAlso m_RowNodes.Item(i).DataLink = m_Table.CurrentRowIndex Then
            If j > m_DataRect.Height Then
                m_ScrollVValue = j - CInt(m_DataRect.Height / 2)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sums the heights of visible row headers lying entirely inside the data area, with the
    ''' horizontal bar's height removed from the bottom when it is shown. With a data area from 0 to
    ''' 400 and a 17-pixel bar, a row must end at or above 383 to count.
    ''' </summary>
    Private Function GetScrollSum() As Integer

        Dim sum As Integer = 0

        For i As Integer = 0 To m_VisibleRowsHeaders.Count - 1
            Dim header As TGHeader = m_VisibleRowsHeaders(i)
            If header.m_Rect.Bottom <= m_DataRect.Bottom - Math.Abs(CInt(m_ScrollH.Visible)) * m_ScrollH.Size.Height _
                    AndAlso header.m_Rect.Top >= m_DataRect.Top Then

                sum += header.m_Rect.Height
            End If
        Next

        Return sum
    End Function

#End Region

End Class
End Namespace
