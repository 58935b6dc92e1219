Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Imports Nortavex.Business.Constants.Warehouse
Imports Nortavex.Business.Constants
Imports System.Threading

Namespace Warehouse

    ''' <summary>
    ''' Default date service: every item is packed with today's date, whatever the item.
    ''' </summary>
    Public Class PackingCurrentDateService
        Implements IPackingDateService
        Public Function GetPackingDate(itemToPack As PackingDocument.PackingDocumentItem) As Date Implements IPackingDateService.GetPackingDate
            Return Date.Today
        End Function
    End Class

    Public Class AutomaticPacking
        Protected Shared ts As New TraceSource("Business.Logistics.Packing")

        Protected m_BaseProposal As IPackingProposal
        Protected m_PackingDateService As IPackingDateService
        ''' <summary>
        ''' The business item that created upon which this process can check
        ''' whether the thread has been cancelled.
        ''' </summary>
        Protected m_Owner As BusinessItem

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AutomaticPacking" /> class.
        ''' </summary>
        ''' <param name="biOwner">The business item owning this process.</param>
        ''' <param name="baseProposal">The planner item that will be used to find an automatic proposal.</param>
        Public Sub New(biOwner As BusinessItem, baseProposal As IPackingProposal)
            ' Uses today as the packing date.
            Me.New(biOwner, baseProposal, New PackingCurrentDateService)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AutomaticPacking" /> class.
        ''' </summary>
        ''' <param name="biOwner">The business item owning this process.</param>
        ''' <param name="baseProposal">The planner item that will be used to find an automatic proposal.</param>
        ''' <param name="packingDateService">The service used to obtain the packing date for a document item.</param>
        Public Sub New(biOwner As BusinessItem, baseProposal As IPackingProposal, packingDateService As IPackingDateService)
            Me.m_Owner = biOwner
            Me.m_BaseProposal = baseProposal
            Me.m_PackingDateService = packingDateService
        End Sub

        ''' <summary>
        ''' Packs the document to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="doc">The packing document to be packed and saved to database.</param>
        Public Overridable Sub PackDocumentToDBScript(dbs As DBScript, doc As PackingDocument)
            ' Items are packed first so that the completeness check below sees the new delivered
            ' quantities.
            Me.PackDocumentItemsToDBScript(dbs, doc.DocumentItems)

            ' If all items are packed, set the next status on the document and save it
            If doc.IsCompletelyPacked Then
                ' Only a fully packed document moves on; a partly packed one keeps its status and
                ' is not saved here.
                doc.SetNextStatus()
                doc.SaveAndCloseToDBScript(dbs)
            End If
        End Sub

        ''' <summary>
        ''' Unpacks the document to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="doc">The packing document whose items are to be unpacked and saved to database.</param>
        Public Overridable Sub UnpackDocumentToDBScript(dbs As DBScript, doc As PackingDocument)
            ' Unpacking never changes the document status.
            Me.UnpackDocumentItemsToDBScript(dbs, doc.DocumentItems)
        End Sub

        ''' <summary>
        ''' Packs the document items and reserves the warehouse items to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemsToPack">The packing document items to be packed and saved to database.</param>
        Public Overridable Sub PackDocumentItemsToDBScript(dbs As DBScript, itemsToPack As IEnumerable(Of PackingDocument.PackingDocumentItem))
            Dim documentItemsToProposeFrom As New List(Of PackingDocument.PackingDocumentItem)

            ' The only items for which an automatic proposal can help
            ' are those which are to be delivered
            For Each itemToPack In itemsToPack
                ' Any invalid line aborts the whole call before anything is written. Lines already
                ' fully delivered are skipped without error.
                If itemToPack.DeliveredQuantity > itemToPack.Quantity Then
                    Throw New InvalidOperationException(String.Format("A document line has invalid quantities. Quantity {0:f2} should be smaller than delivered quantity {1:f2}", itemToPack.Quantity, itemToPack.DeliveredQuantity))
                ElseIf itemToPack.DeliveredQuantity < itemToPack.Quantity Then
                    documentItemsToProposeFrom.Add(itemToPack)
                End If
            Next

            Dim documentItemsToPackWithWarehouseTransaction = documentItemsToProposeFrom.Where(Function(c) c.RequiresDelivery).ToList
            ' Enumerable.Except returns distinct elements, so a non-warehouse line passed twice is
            ' packed once.
            Dim documentItemsToPackWithoutWarehouseTransaction = documentItemsToProposeFrom.Except(documentItemsToPackWithWarehouseTransaction).ToList

            If documentItemsToPackWithWarehouseTransaction.Count > 0 Then
                ' Warehouse lines are handled first. If their proposal or packing throws, none of
                ' the non-warehouse lines reach the script.
                Dim automaticProposals = Me.m_BaseProposal.SelectWarehouseItems(documentItemsToPackWithWarehouseTransaction)
                Me.PackMultipleDocumentItemWithWarehouseTransactionToDBScript(dbs, automaticProposals)
            End If

            If documentItemsToPackWithoutWarehouseTransaction.Count > 0 Then
                ' All the document items to be packed that don't require delivery
                ' are simply added the remainder quantity to be packed
                For Each itemToPack In documentItemsToPackWithoutWarehouseTransaction
                    Me.PackDocumentItemWithoutWarehouseTransactionToDBScript(dbs, itemToPack)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Unpacks the document items and releases the reserved warehouse items to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemsToPack">The packing document items to be unpacked and saved to database.</param>
        Public Overridable Sub UnpackDocumentItemsToDBScript(dbs As DBScript, itemsToPack As IEnumerable(Of PackingDocument.PackingDocumentItem))
            For Each itemToPack In itemsToPack
                Me.UnpackDocumentItemToDBScript(dbs, itemToPack)
            Next
        End Sub

        ''' <summary>
        ''' Packs the document item and reserves the warehouse items to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemToPack">The packing document item to be packed and saved to database.</param>
        Public Overridable Sub PackDocumentItemToDBScript(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem)
            ' A single item goes through the same validation and splitting as a batch.
            Me.PackDocumentItemsToDBScript(dbs, New List(Of PackingDocument.PackingDocumentItem) From {itemToPack})
        End Sub

        ''' <summary>
        ''' Unpacks the document item and releases the reserved warehouse items to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemToPack">The packing document item to be unpacked and saved to database.</param>
        Public Overridable Sub UnpackDocumentItemToDBScript(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem)

            ' Only items for which something was packed can be unpacked
            If itemToPack.DeliveredQuantity > 0 Then

                ' The only items that are unpacked with warehouse transactions
                ' are those which are delivered
                If itemToPack.RequiresDelivery Then
                    ' The total already packed quantity is unpacked
                    Me.UnpackDocumentItemWithWarehouseTransactionToDBScript(dbs, itemToPack)
                Else
                    ' The total already packed quantity is unpacked
                    Me.UnpackDocumentItemWithoutWarehouseTransactionToDBScript(dbs, itemToPack)
                End If
            Else
                ' Unlike the explicit unpack methods, a zero or negative delivered quantity here
                ' only logs a warning and does not throw.
                ts.TraceEvent(TraceEventType.Warning, 0, "Unpacking invoked to packing document item {0} with a wrong delivered quantity {1:f2}", itemToPack.Id, itemToPack.DeliveredQuantity)
            End If
        End Sub

        ''' <summary>
        ''' Packs the document item to database script. The packing is done without warehouse transactions.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemToPack">The packing document item to be packed and saved to database.</param>
        Public Overridable Sub PackDocumentItemWithoutWarehouseTransactionToDBScript(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem)
            ' Packs the whole remainder, e.g. quantity 10 with 4 delivered packs 6.
            Me.PackDocumentItemWithoutWarehouseTransactionToDBScript(dbs, itemToPack, itemToPack.Quantity - itemToPack.DeliveredQuantity)
        End Sub

        ''' <summary>
        ''' Packs the document item to database script. The packing is done without warehouse transactions.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemToPack">The packing document item to be packed and saved to database.</param>
        ''' <param name="quantityToPack">The quantity that is to be packed.</param>
        Public Overridable Sub PackDocumentItemWithoutWarehouseTransactionToDBScript(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem, quantityToPack As Decimal)
            ' The only items that require no warehouse deliveries
            If itemToPack.RequiresDelivery Then
                ' Lines requiring delivery must go through warehouse reservation instead.
                Throw New ArgumentException("Document item requires packing from warehouse")
            End If

            If quantityToPack <= 0 Then
                Throw New ArgumentException(String.Format("Proposed quantity to pack should be positive: {0:f2}", quantityToPack))
            End If

            ' Rejects packing more than remains, so the delivered quantity never exceeds the line
            ' quantity.
            If quantityToPack > itemToPack.Quantity - itemToPack.DeliveredQuantity Then
                Throw New ArgumentException(String.Format("Document item remaining quantity to pack should be smaller than the proposed quantity. Document item quantity {0:f2}, already packed {1:f2}, proposed {2:f2}", itemToPack.Quantity, itemToPack.DeliveredQuantity, quantityToPack))
            End If

            ' We add the delivered quantity on the document item
            itemToPack.DeliveredQuantity += quantityToPack
            itemToPack.SaveAndCloseToDBScript(dbs)
        End Sub

        ''' <summary>
        ''' Unpacks the document item and releases the already packed items to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemToPack">The packing document item to be unpacked and saved to database.</param>
        Public Overridable Sub UnpackDocumentItemWithoutWarehouseTransactionToDBScript(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem)
            ' The only items that require no warehouse transactions
            If itemToPack.RequiresDelivery Then
                ' Lines requiring delivery must release their warehouse items instead.
                Throw New ArgumentException("Document item requires unpacking from warehouse")
            End If

            If itemToPack.DeliveredQuantity <= 0 Then
                Throw New ArgumentException(String.Format("Document item delivered quantity should be positive for the item to be unpacked. Actual quantity {0:f2}", itemToPack.DeliveredQuantity))
            End If

            ' No warehouse transaction, we change only the delivered quantity
            ' on the document item
            itemToPack.DeliveredQuantity = 0

            ' then the document item is saved to database
            itemToPack.SaveAndCloseToDBScript(dbs)
        End Sub

        ''' <summary>
        ''' Packs the document items to database script. The packing is done with warehouse transactions, i.e. the warehouse items get reserved.
        ''' No partial reservation is supported.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="items">The packing document items to be packed along with their associated warehouse items and quantities.</param>
        Public Overridable Sub PackMultipleDocumentItemWithWarehouseTransactionToDBScript(
            dbs As DBScript, items As List(Of (PackingDocument.PackingDocumentItem, PackingProposalItemCollection)))
            ' Keyed by warehouse item id so that several proposal lines using the same warehouse
            ' item share one open instance. Their changes build up on it and it is saved once,
            ' instead of being opened twice for edit.
            Dim usedWarehouses As New Dictionary(Of Long, WarehouseItem)
            ' We open the warehouse items list
            Try

                ' Checks run per document item inside the loop. If a later item fails, earlier
                ' document items and split items are already in the script while the opened
                ' warehouse items are not saved. The script is only consistent when this method
                ' completes.
                For Each item In items
                    ' Run a series of checks on the document item
                    CheckDocumentCanBePackaged(item.Item1, item.Item2)

                    ' Reserve the warehouse items.
                    Dim biOriginalWarehouseItem As WarehouseItem = Nothing
                    For Each warehouseItem In item.Item2

                        ' Only open a new it if we don't have it
                        If usedWarehouses.ContainsKey(warehouseItem.WarehouseItemId.Id) Then
                            biOriginalWarehouseItem = usedWarehouses(warehouseItem.WarehouseItemId.Id)
                        Else
                            ' Open the warehouse item
                            biOriginalWarehouseItem = dbs.Portal.OpenTypedItem(Of WarehouseItem)(warehouseItem.WarehouseItemId.Id, Objects.WarehouseItem.Id, BusinessItem.OpenStyle.OpenForWrite)
                            usedWarehouses(warehouseItem.WarehouseItemId.Id) = biOriginalWarehouseItem
                        End If


                        Me.PackDocumentItemWithWarehouse(dbs, item.Item1, warehouseItem, biOriginalWarehouseItem)
                    Next

                    ' Adjust the quantities on the document item
                    item.Item1.DeliveredQuantity = item.Item1.Quantity

                    ' and save the document item
                    item.Item1.SaveAndCloseToDBScript(dbs)
                Next

                ' Saved only after every document item has been handled, so a shared warehouse
                ' item carries the changes of all lines that used it.
                For Each wh In usedWarehouses.Values
                    wh.SaveAndCloseToDBScript(dbs, False)
                Next
            Finally
                ' Runs on success and failure alike. On an exception the warehouse items are
                ' closed without being saved.
                For Each wh In usedWarehouses.Values
                    BusinessItem.CloseItemIfOpen(wh)
                Next
            End Try

        End Sub

        ''' <summary>
        ''' Checks that the document item can be packed with the proposed warehouse items.
        ''' No partial reservation is supported.
        ''' </summary>
        ''' <param name="itemToPack">The packing document item to be packed.</param>
        ''' <param name="warehouseItems">The warehouse items and quantities to be used to pack the document items.</param>
        Private Sub CheckDocumentCanBePackaged(itemToPack As PackingDocument.PackingDocumentItem, warehouseItems As PackingProposalItemCollection)
            ' Only lines that require delivery reserve warehouse stock.
            If Not itemToPack.RequiresDelivery Then
                Throw New ArgumentException("Document item does not support packing from warehouse")
            End If

            Dim quantityPending = itemToPack.Quantity - itemToPack.DeliveredQuantity
            If quantityPending <= 0 Then
                Throw New ArgumentException(String.Format("Document item remaining quantity to pack should be positive: {0:f2}", quantityPending))
            End If

            ' Compares the proposal's own totals; the proposed quantity cannot exceed what the
            ' proposal reports as available.
            If warehouseItems.Quantity > warehouseItems.AvailableQuantity Then
                Throw New ArgumentException(String.Format("Proposed quantity should be smaller than available quantity. Proposed {0:f2}, available {1:f2}", warehouseItems.Quantity, warehouseItems.AvailableQuantity))
            End If

            ' Only exact packing is accepted: the proposed total must equal the remaining
            ' quantity, e.g. quantity 10 with 4 delivered needs a proposal of exactly 6.
            If warehouseItems.Quantity <> quantityPending Then
                Throw New ArgumentException(
                    String.Format("Document item remaining quantity to pack does not match the proposed quantity. Partial packing is not supported. Expected {0:f2}, proposed {1:f2}", quantityPending, warehouseItems.Quantity))
            End If

            If warehouseItems.Quantity < itemToPack.Quantity - itemToPack.DeliveredQuantity Then
                Throw New InsufficientQuantityPackingException(itemToPack.Quantity - itemToPack.DeliveredQuantity, warehouseItems)
            End If
        End Sub
        Private Sub PackDocumentItemWithWarehouse(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem,
                                                  warehouseItem As PackingProposalItem, biWarehouseItem As WarehouseItem)
            Dim quantityPending = itemToPack.Quantity - itemToPack.DeliveredQuantity

            ' The reserved stock must be the same product variant as the document line.
            If itemToPack.ProductVariantId <> CType(biWarehouseItem.Properties("WarehousePlaceItem_ProductVariant_ID").Value, Long) Then
                Throw New InvalidOperationException(String.Format("Warehouse item to be reserved by packing document item {0} has a wrong product variant. Expected {1}, actual {2}", itemToPack.Id,
                                                    itemToPack.ProductVariantId, CType(biWarehouseItem.Properties("WarehousePlaceItem_ProductVariant_ID").Value, Long)))
            End If

            ' When two proposal lines use the same warehouse item and the first takes it whole,
            ' the shared instance is already delivered, so the second line fails here. After a
            ' split, the original stays available and can still be used.
            If CType(biWarehouseItem.Properties("WarehousePlaceItem_Status_Dimension_ID").Value, Long) <>
                          Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id Then
                Throw New BW2CancelledException("WarehouseBookingConflict", Nothing)
            End If

            ' Uses the item's date in. With the default date service, a date in later than today
            ' fails the check below.
            Dim documentItemDateIn As Date = biWarehouseItem.Properties("WarehousePlaceItem_DateIn").ValueAsDateTime
            Dim documentItemDateOut As Date = Me.m_PackingDateService.GetPackingDate(itemToPack)
            ' The packing date becomes the date out, so it must not precede the stock's date in.
            If documentItemDateOut < documentItemDateIn Then
                Throw New InvalidOperationException(
                    String.Format("Warehouse item date out {0:d} cannot be smaller than date in {1:d}", documentItemDateOut, documentItemDateIn))
            End If

            ' If we have found enough items in stock, i.e. the proposed quantity equals
            ' the pending amount, then the items are marked as delivered
            If warehouseItem.Quantity = warehouseItem.AvailableQuantity OrElse
                   biWarehouseItem.Properties("WarehousePlaceItem_Quantity").ValueAsDecimal = warehouseItem.Quantity Then
                ' We modify the status of the warehouse items

                biWarehouseItem.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusDelivered.Id
                ' Whole warehouse item is taken when the proposal uses all of its available
                ' quantity or all of its quantity.
                biWarehouseItem.Properties("WarehousePlaceItem_DateOut").ManagedValue = documentItemDateOut
                ' This link from warehouse item to document line is what unpacking queries to find
                ' the items to release.
                biWarehouseItem.Properties(itemToPack.WarehouseItemReferenceColumnName).ManagedValue = itemToPack.Id

            Else
                ' Only part of the warehouse item is used, so a new item of the proposed quantity
                ' is split off and reserved. E.g. 4 of a 10-unit item: the 4-unit split is marked
                ' delivered while the original keeps its available status.
                Dim biWarehouseItemSplit = biWarehouseItem.CreateSplitItem(warehouseItem.Quantity)

                ' We modify the status of the warehouse items
                biWarehouseItemSplit.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusDelivered.Id
                biWarehouseItemSplit.Properties("WarehousePlaceItem_DateOut").ManagedValue = documentItemDateOut
                biWarehouseItemSplit.Properties(itemToPack.WarehouseItemReferenceColumnName).ManagedValue = itemToPack.Id

                ' The split item is saved right away; the original is saved later with the other
                ' shared warehouse items.
                biWarehouseItemSplit.SaveAndCloseToDBScript(dbs, False)
            End If

        End Sub
        ''' <summary>
        ''' Unpacks the document item and releases the reserved warehouse items to database script.
        ''' </summary>
        ''' <param name="dbs">The database script object.</param>
        ''' <param name="itemToPack">The packing document item to be unpacked and saved to database.</param>
        Public Overridable Sub UnpackDocumentItemWithWarehouseTransactionToDBScript(dbs As DBScript, itemToPack As PackingDocument.PackingDocumentItem)
            ' The only items that require a delivery have warehouse transactions
            If Not itemToPack.RequiresDelivery Then
                Throw New ArgumentException("Document item does not support packing from warehouse and cannot be unpacked")
            End If
            If itemToPack.DeliveredQuantity <= 0 Then
                Throw New ArgumentException(String.Format("Document item delivered quantity should be positive for the item to be unpacked. Actual quantity {0:f2}", itemToPack.DeliveredQuantity))
            End If

            ' Now we restore the items to available status
            Dim unpackedQuantity As Decimal = Nothing
            ' Finds every warehouse item linked to this line, including split items, through the
            ' line's reference column.
            Dim deliveredItems = BW2Browser.Portal.CurrentInstance.GetTable("SELECT WarehousePlaceItem_ID, WarehousePlaceItem_Quantity, WarehousePlaceItem_Status_Dimension_ID, WarehousePlaceItem_ProductVariant_ID FROM terpWarehousesPlacesItems WHERE " & itemToPack.WarehouseItemReferenceColumnName & " =  " & itemToPack.Id)

            For rw = 0 To deliveredItems.RowCount - 1
                Dim quantity As Decimal = CType(deliveredItems.GetValue(rw, "WarehousePlaceItem_Quantity"), Decimal)
                ' A linked warehouse item with no positive quantity cannot account for any
                ' delivered amount.
                If quantity <= 0 Then
                    Throw New InvalidOperationException(String.Format("Warehouse item reserved by packing document item {0} has wrong quantity {1:f2}", itemToPack.Id, quantity))
                End If
                unpackedQuantity += quantity

                Dim statusId As Long = CType(deliveredItems.GetValue(rw, "WarehousePlaceItem_Status_Dimension_ID"), Long)
                ' Only items still marked delivered can be released back to available.
                If statusId <> Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusDelivered.Id Then
                    Throw New InvalidOperationException(String.Format("Warehouse item reserved by packing document item {0} has a wrong status. Expected {1}, actual {2}", itemToPack.Id,
                                                                  BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusDelivered.Id),
                                                                  BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(statusId)))
                End If

                Dim productVariantId As Long = CType(deliveredItems.GetValue(rw, "WarehousePlaceItem_ProductVariant_ID"), Long)
                If itemToPack.ProductVariantId <> productVariantId Then
                    Throw New InvalidOperationException(String.Format("Warehouse item reserved by packing document item {0} has a wrong product variant. Expected {1}, actual {2}", itemToPack.Id,
                                                                  itemToPack.ProductVariantId, productVariantId))
                End If

                ' For each warehouse item, we change its status and remove the packing reference
                Dim warehouseItemId As Long = CType(deliveredItems.GetValue(rw, "WarehousePlaceItem_ID"), Long)
                ' Each linked item is opened, changed and saved on its own, not shared as in
                ' packing.
                Dim warehouseItem = CType(dbs.Portal.OpenItem(warehouseItemId, Objects.WarehouseItem.Id, BusinessItem.OpenStyle.OpenForWrite), WarehouseItem)

                Try
                    warehouseItem.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id
                    warehouseItem.Properties("WarehousePlaceItem_DateOut").ManagedValue = Nothing
                    warehouseItem.Properties(itemToPack.WarehouseItemReferenceColumnName).ManagedValue = Nothing

                    warehouseItem.SaveAndCloseToDBScript(dbs, False)
                Finally
                    ' Closes the item even when saving throws.
                    If warehouseItem IsNot Nothing AndAlso Not warehouseItem.IsClosed Then
                        warehouseItem.Close()
                    End If
                End Try
            Next

            ' Checked only after the loop, so on a mismatch the releases are already in the
            ' script. E.g. delivered 6 while the linked items total 4 throws here. With no linked
            ' rows the total is 0, which never matches a positive delivered quantity.
            If unpackedQuantity <> itemToPack.DeliveredQuantity Then
                Throw New InvalidOperationException(
                    String.Format("Unpacking warehouse items reserved by packing document item {0} have a wrong total quantity. Expected {1:f2}, actual {2:f2}", itemToPack.Id, itemToPack.DeliveredQuantity,
                                  unpackedQuantity))
            End If

            ' we clear the delivered quantity
            itemToPack.DeliveredQuantity = 0
            itemToPack.SaveAndCloseToDBScript(dbs)
        End Sub

    End Class

End Namespace
