' Drives a dialog in which a user confirms which warehouse place items to pack for one packing
' document line. The document item must be set before layout completes, because OnLayoutComplete
' uses it to restrict the grid's query, and a RestrictSelection handler can narrow that query
' further. After each grid refresh the remembered selection is restored. Selection changes then
' recompute each row's PackingQuantity through an IPackingProposal. Clicking OK turns the selected
' rows that have a positive quantity into a PackingProposalItemCollection, and the dialog closes
' only when their total matches the outstanding quantity.
Namespace Warehouse

Public Class PackingProposalConfirmationDialog
    Inherits BW2Browser.BusinessObjects.BusinessItem

    Protected Const PackingQuantityColumnName As String = "PackingQuantity"
    Protected WithEvents m_Grid As BW2Browser.Controls.TreeGrid
    Protected m_PackingDocumentItem As PackingDocument.PackingDocumentItem
    ''' <summary>
    ''' Ids of the rows last used for a proposal. SetPackingProposalItems seeds them, and they are
    ''' reapplied to the grid after each refresh.
    ''' </summary>
    Protected m_SelectedWarehouseItemIds As Long() = New Long() {}
    Protected Shared ts As New TraceSource("Business.Logistics.Packing")
    Private m_PackingProposalItems As PackingProposalItemCollection

    Public Sub SetPackingDocumentItem(documentItem As PackingDocument.PackingDocumentItem)
        m_PackingDocumentItem = documentItem
    End Sub
    Public Sub SetPackingProposalItems(items As PackingProposalItemCollection)
        ' Only the warehouse item ids are kept, to preselect rows once the grid loads.
        ' GetPackingProposalItems returns Nothing until OK is clicked with a document item set.
        m_SelectedWarehouseItemIds = items.Select(Function(x) x.WarehouseItemId.Id).ToArray()
    End Sub
    Public Function GetPackingProposalItems() As PackingProposalItemCollection
        Return m_PackingProposalItems
    End Function


    Public Event RestrictSelection As RestrictSelectionEventHandler

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        m_Grid = Host.Control("TreeGridSearchResult")
        Dim sb As New Text.StringBuilder()
        If m_PackingDocumentItem IsNot Nothing Then
            sb.Append("WarehousePlaceItem_CompanySite_ID = ").Append(m_PackingDocumentItem.Document.CompanySiteId)
            sb.Append(" AND WarehousePlaceItem_Status_Dimension_ID = ").Append(Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id)
            sb.Append(" AND WarehousePlaceItem_ProductVariant_ID = ").Append(m_PackingDocumentItem.ProductVariantId)
            Dim args As New PackingProposalConfirmationRestrictSelectionEventArgs(m_PackingDocumentItem)
            RaiseEvent RestrictSelection(Me, args)
            ' The subscriber's extra condition is wrapped in parentheses, so an OR inside it
            ' cannot widen the base AND clauses.
            If Not String.IsNullOrEmpty(args.SQLRestriction) Then
                sb.Append(" AND (").Append(args.SQLRestriction).Append(")")
            End If
        Else
            ' Without a document item, this always-false condition makes the grid return no rows.
            sb.Append("0=1")
        End If
        m_Grid.SQLRestriction = sb.ToString()
    End Sub
    Delegate Sub RestrictSelectionEventHandler(ByVal sender As Object, ByVal args As PackingProposalConfirmationRestrictSelectionEventArgs)

    ''' <summary>
    ''' Selection events that arrive before the first refresh are ignored. m_DataReloaded forces one
    ''' recalculation after each refresh, even when the selection equals the remembered one.
    ''' </summary>
    Dim m_FirstDataRefreshCompleted As Boolean = False
    Dim m_DataReloaded As Boolean = False

    Private Sub m_Grid_OnSelectionChanged(ByVal sender As BW2Browser.Forms.Control) Handles m_Grid.AfterQueryMenuItemEnabled
        If m_Grid.InnerTable.RowCount > 0 AndAlso m_FirstDataRefreshCompleted Then
            Dim selectedIDs() As Long = m_Grid.GetSelectedIDs()
            If selectedIDs.Length > 0 Then
                ' SequenceEqual is order-sensitive, so the same ids in a different order also
                ' trigger a recalculation.
                If m_DataReloaded OrElse Not selectedIDs.SequenceEqual(m_SelectedWarehouseItemIds) Then
                    UpdateProposedQuantity(selectedIDs)
                    m_DataReloaded = False
                End If

            End If
        End If
    End Sub
    Private Sub m_Grid_OnRefreshingData(ByVal sender As BW2Browser.Forms.Control) Handles m_Grid.DataRefreshed
        m_DataReloaded = True
        If m_SelectedWarehouseItemIds.Length > 0 Then
            ' The grid receives a copy rather than the remembered array itself.
            Dim selection(m_SelectedWarehouseItemIds.GetUpperBound(0)) As Long
            m_SelectedWarehouseItemIds.CopyTo(selection, 0)
            m_Grid.SelectedItemID = m_SelectedWarehouseItemIds.FirstOrDefault()
            m_Grid.SetSelection(selection)
        End If
        m_FirstDataRefreshCompleted = True
    End Sub

    Protected Sub UpdateProposedQuantity(ByVal selectedIds() As Long)
        If m_PackingDocumentItem IsNot Nothing Then
            m_SelectedWarehouseItemIds = selectedIds

            ' Distributes the outstanding amount (ordered minus delivered) over the selection. For
            ' example, a quantity of 10 with 4 delivered passes 6.
            Dim proposals = GetPackingProposalForSelection(selectedIds).SelectWarehouseItems(m_PackingDocumentItem, m_PackingDocumentItem.Quantity - m_PackingDocumentItem.DeliveredQuantity)
            ' ToDictionary throws if a warehouse item id appears twice in the proposal.
            Dim packingQuantity = proposals.ToDictionary(Function(x) x.WarehouseItemId.Id, Function(x) x.Quantity)

            ' Every row is written, and rows missing from the proposal get 0, which clears values
            ' left from an earlier selection.
            For i = 0 To m_Grid.InnerTable.RowCount - 1
                Dim quantity As Decimal = 0.0
                Dim warehouseItemId As Long = CLng(m_Grid.InnerTable.GetValue(i, "WarehousePlaceItem_ID"))
                If packingQuantity.ContainsKey(warehouseItemId) Then
                    quantity = packingQuantity(warehouseItemId)
                End If
                m_Grid.InnerTable.SetValue(i, PackingQuantityColumnName, quantity)
            Next
            m_Grid.InvalidateDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Overridable so that a subclass can supply a different proposal strategy for the same
    ''' selection.
    ''' </summary>
    Protected Overridable Function GetPackingProposalForSelection(ByVal selectedIds As IEnumerable(Of Long)) As IPackingProposal
        Return New GridSelectionPackingProposal(m_PackingDocumentItem, m_Grid.InnerTable, selectedIds)
    End Function

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)
        If e.Name = "Click" AndAlso sender.Name = "btnOK" AndAlso m_PackingDocumentItem IsNot Nothing Then
            Dim selectedIds() As Long = m_Grid.GetSelectedIDs()
            Dim tbWarehouseItems = m_Grid.InnerTable
            m_PackingProposalItems = New PackingProposalItemCollection(m_PackingDocumentItem.ProductVariantId)
            For i = 0 To tbWarehouseItems.RowCount - 1
                If selectedIds.Contains(CLng(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_ID"))) Then
                    Dim quantity As Decimal = CDec(tbWarehouseItems.GetValue(i, PackingQuantityColumnName))
                    ' Rows with a quantity of zero are skipped. The Quantity setter throws if a
                    ' grid value exceeds the row's available quantity.
                    If quantity > 0 Then
                        Dim item = New PackingProposalItem(tbWarehouseItems, i)
                        item.Quantity = quantity
                        m_PackingProposalItems.Add(item)
                    End If
                End If
            Next
            ' The totals must match exactly. With 6 outstanding, rows of 4 and 2 close the dialog
            ' with OK, while rows of 4 and 1 show the WrongQuantity warning and leave the dialog
            ' open.
            If m_PackingProposalItems.Quantity = m_PackingDocumentItem.Quantity - m_PackingDocumentItem.DeliveredQuantity Then
                DialogResult = BW2DialogResult.OK
            Else
                Host.AddHistoryEntry("WrongSelectionWarning", GetCaptionByKey("WrongQuantity"), "msgbox1", 0L, "", True, 2000, 0L)
            End If
        End If
    End Sub
End Class
End Namespace
