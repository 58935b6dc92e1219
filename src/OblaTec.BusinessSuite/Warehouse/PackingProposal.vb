' Selects warehouse stock for packing document items through a fixed pipeline. Load supplies
' candidates, Filter drops those outside the document's company site or warehouse or with nothing
' available, Sort orders them, and Pack assigns quantity greedily item by item.
' FifoPackingProposal reads available stock from the database oldest first, and
' GridSelectionPackingProposal works from rows the user picked in a grid.
' InteractivePackingProposal wraps another proposal and shows a confirmation dialog, throwing
' CancelledPackingException when it is not accepted; its serial-number variant asks only when
' serial or batch numbers are present. The list overload subtracts stock already chosen for
' earlier lines, so the same item is not allocated twice.
Option Strict On
Option Explicit On
Option Infer On

Namespace Warehouse
    ''' <summary>
    ''' Subclasses supply candidates by overriding Load and may override Filter, Sort or Pack. The
    ''' base Load returns an empty collection, so a subclass that does not override it proposes
    ''' nothing.
    ''' </summary>
    Public MustInherit Class PackingProposal
        Implements IPackingProposal

        ''' <summary>
        ''' Joined with commas into the SELECT clause of the FIFO query, so any column added here is
        ''' added to that query.
        ''' </summary>
        Protected Shared ReadOnly WarehouseItemPropertyNames As String() =
            {"WarehousePlaceItem_ID", "WarehousePlaceItem_Quantity", "WarehousePlaceItem_CompanySite_ID", "WarehousePlaceItem_Warehouse_ID", "WarehousePlaceItem_DateIn", "WarehousePlaceItem_BatchNumber", "WarehousePlaceItem_SerialNumber"}

        Protected Overridable Function Load(documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            Return (New PackingProposalItemCollection(documentItem.ProductVariantId))
        End Function

        Protected Overridable Function Filter(items As PackingProposalItemCollection, documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            ' With neither a site nor a warehouse set, the input is returned as is, so in this
            ' case items with zero available quantity are not removed.
            If (documentItem.Document.CompanySiteId = 0 AndAlso documentItem.WarehouseId = 0) Then Return items

            Dim collection As New PackingProposalItemCollection(items.ProductVariantId)
            ' A zero site or warehouse on the document means no restriction on that field. The
            ' checks run in order and the first mismatch excludes the item. Example: with document
            ' site 2 and warehouse 0, an item at site 2 with 0 available is dropped by the last
            ' check.
            collection.AddRange(items.Where(Function(x)
                                                Dim result As Boolean = True
                                                If (documentItem.Document.CompanySiteId <> 0 AndAlso x.CompanySiteId <> documentItem.Document.CompanySiteId) Then
                                                    result = False
                                                ElseIf (documentItem.WarehouseId <> 0 AndAlso x.WarehouseId <> documentItem.WarehouseId) Then
                                                    result = False
                                                ElseIf (x.AvailableQuantity = 0) Then
                                                    result = False
                                                End If
                                                Return result
                                            End Function))
            Return collection
        End Function

        ''' <summary>
        ''' The base keeps Load's order; the FIFO subclass relies on this because its SQL ORDER BY
        ''' already sorts oldest first.
        ''' </summary>
        Protected Overridable Function Sort(items As PackingProposalItemCollection, documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            Return items
        End Function

        ''' <summary>
        ''' Takes each item's full available quantity until one item can cover the remainder; that
        ''' item gets only the remainder and ends the loop. Example: needing 10 from items with 4, 3
        ''' and 8 available gives 4, 3 and 3. If the items run out first, the quantities sum to less
        ''' than requested and nothing is raised here. With a request of 0, the first item is still
        ''' added with quantity 0. Quantity is written on the passed items themselves.
        ''' </summary>
        Public Overridable Function Pack(quantity As Decimal, items As PackingProposalItemCollection, documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            Dim selectedItems As New PackingProposalItemCollection(items.ProductVariantId)
            Dim requiredQuantity As Decimal = quantity

            For Each warehouseItem As PackingProposalItem In items
                ' The comparison is strict, so an item holding exactly the remainder goes to the
                ' Else branch and finishes the loop.
                If (warehouseItem.AvailableQuantity < requiredQuantity) Then
                    'All quantity is used & we need another item
                    warehouseItem.Quantity = warehouseItem.AvailableQuantity
                    requiredQuantity -= warehouseItem.Quantity
                    selectedItems.Add(warehouseItem)
                Else 'Item contains exactly the required quantity or more
                    warehouseItem.Quantity = requiredQuantity
                    selectedItems.Add(warehouseItem)
                    Exit For
                End If
            Next

            Return selectedItems
        End Function

        ''' <summary>
        ''' Runs the four steps for one document item with an explicit quantity. Unlike the list
        ''' overload, it does not subtract stock chosen for other lines.
        ''' </summary>
        Public Overridable Function SelectWarehouseItems(documentItem As PackingDocument.PackingDocumentItem, quantity As Decimal) As PackingProposalItemCollection Implements IPackingProposal.SelectWarehouseItems
            Dim warehouseItems = Load(documentItem)
            warehouseItems = Filter(warehouseItems, documentItem)
            warehouseItems = Sort(warehouseItems, documentItem)
            warehouseItems = Pack(quantity, warehouseItems, documentItem)
            Return warehouseItems
        End Function

        ''' <summary>
        ''' Lines are handled in list order, so earlier lines get first claim on shared stock. Each
        ''' line packs its outstanding quantity, Quantity minus DeliveredQuantity.
        ''' </summary>
        Public Overridable Function SelectWarehouseItems(documentItems As IReadOnlyList(Of PackingDocument.PackingDocumentItem)) As List(Of (PackingDocument.PackingDocumentItem, PackingProposalItemCollection)) Implements IPackingProposal.SelectWarehouseItems
            Dim result As New List(Of (PackingDocument.PackingDocumentItem, PackingProposalItemCollection))

            For Each documentItem In documentItems
                Dim warehouseItems = Load(documentItem)

                For Each warehouseItem In warehouseItems
                    ' Sums what earlier lines already took from this same warehouse item and
                    ' lowers its available quantity before filtering. Example: an item with 10
                    ' available, 6 of them chosen for the first line, offers 4 to the second. This
                    ' works because Load returns new item objects on every call.
                    Dim selectedQuantity = result.SelectMany(Function(x) x.Item2).Where(Function(x) x.WarehouseItemId = warehouseItem.WarehouseItemId).Sum(Function(x) x.Quantity)
                    warehouseItem.AvailableQuantity -= selectedQuantity
                Next

                ' Filtering after the subtraction lets the zero-available check drop stock that
                ' earlier lines used up, but only when a site or warehouse restriction is set.
                warehouseItems = Filter(warehouseItems, documentItem)
                warehouseItems = Sort(warehouseItems, documentItem)
                warehouseItems = Pack(documentItem.Quantity - documentItem.DeliveredQuantity, warehouseItems, documentItem)
                result.Add((documentItem, warehouseItems))
            Next

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Loads available stock of the document item's product variant, oldest DateIn first, and uses
    ''' the inherited filter, sort and greedy pack.
    ''' </summary>
    Public Class FifoPackingProposal
        Inherits PackingProposal

        Protected Overrides Function Load(documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            Dim warehouseItems As New PackingProposalItemCollection(documentItem.ProductVariantId)

            Dim sql As New Text.StringBuilder
            sql.Append("SELECT ").Append(String.Join(",", WarehouseItemPropertyNames)).AppendLine()
            sql.AppendLine("FROM terpWarehousesPlacesItems")
            ' Only rows whose status dimension equals the available-status id are read.
            sql.Append(" WHERE WarehousePlaceItem_Status_Dimension_ID = ").Append(Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id).AppendLine()
            sql.Append("AND WarehousePlaceItem_ProductVariant_ID = ").Append(documentItem.ProductVariantId).AppendLine()
            ' DateIn gives first-in-first-out order. Batch, serial, quantity and ID break ties so
            ' that equal dates come back in a fixed order.
            sql.Append("ORDER BY WarehousePlaceItem_DateIn ASC, WarehousePlaceItem_BatchNumber, WarehousePlaceItem_SerialNumber, WarehousePlaceItem_Quantity, WarehousePlaceItem_ID ASC")

            ' Each row becomes one proposal item in query order. An empty result gives an empty
            ' collection, which Pack turns into an empty selection.
            Dim warehouseItemTable = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable(sql.ToString)
            For row As Integer = 0 To warehouseItemTable.RowCount - 1
                warehouseItems.Add(New PackingProposalItem(warehouseItemTable, row))
            Next

            Return warehouseItems
        End Function

    End Class

    ''' <summary>
    ''' Works from items the user chose in a grid, held in m_PackingProposalItems. Load copies them,
    ''' Filter passes them through and Sort reorders them.
    ''' </summary>
    Public Class GridSelectionPackingProposal
        Inherits PackingProposal

        Protected m_PackingProposalItems As PackingProposalItemCollection

        ''' <summary>
        ''' Keeps only grid rows whose WarehousePlaceItem_ID is in selectedIds, in grid row order. A
        ''' repeated id in selectedIds does not add a row twice, and the id column must convert to
        ''' Long.
        ''' </summary>
        Public Sub New(documentItem As PackingDocument.PackingDocumentItem, tbWarehouseItems As OblaTec.BW2Browser.Tools.Table, selectedIds As IEnumerable(Of Long))
            m_PackingProposalItems = New PackingProposalItemCollection(documentItem.ProductVariantId)
            For row As Integer = 0 To tbWarehouseItems.RowCount - 1
                If (selectedIds.Contains(CLng(tbWarehouseItems.GetValue(row, "WarehousePlaceItem_ID")))) Then
                    m_PackingProposalItems.Add(New PackingProposalItem(tbWarehouseItems, row))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Starts a new collection for the same product variant and adds the given items to it.
        ''' </summary>
        Public Sub New(items As PackingProposalItemCollection)
            m_PackingProposalItems = New PackingProposalItemCollection(items.ProductVariantId)
            m_PackingProposalItems.AddRange(items)
        End Sub

        ''' <summary>
        ''' Builds new item objects from the stored ones on every call, so Pack's writes to Quantity
        ''' and the list overload's reduction of AvailableQuantity leave the stored selection and
        ''' earlier results untouched.
        ''' </summary>
        Protected Overrides Function Load(documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            Dim warehouseItems As New PackingProposalItemCollection(m_PackingProposalItems.ProductVariantId)
            warehouseItems.AddRange(m_PackingProposalItems.Select(Function(x) New PackingProposalItem(x.WarehouseItemId, x.AvailableQuantity, x.CompanySiteId, x.WarehouseId, x.DateIn, x.SerialNumber, x.BatchNumber)))
            Return warehouseItems
        End Function

        Protected Overrides Function Filter(items As PackingProposalItemCollection, documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            'Filtering is already done by user in the grid - so no need for filtering again
            Return items
        End Function

        Protected Overrides Function Sort(items As PackingProposalItemCollection, documentItem As PackingDocument.PackingDocumentItem) As PackingProposalItemCollection
            Dim sortedItems As New PackingProposalItemCollection(items.ProductVariantId)
            ' Items in the document's warehouse come first when one is set, then oldest DateIn,
            ' then smaller available quantity, then lower item id. Example: with document
            ' warehouse 5, a later-dated item in warehouse 5 still comes before an older item in
            ' warehouse 3.
            sortedItems.AddRange(items.OrderBy(Function(x) If(documentItem.WarehouseId <> 0 AndAlso x.WarehouseId = documentItem.WarehouseId, 0, 1)).ThenBy(Function(x) x.DateIn).ThenBy(Function(x) x.AvailableQuantity).ThenBy(Function(x) x.WarehouseItemId.Id))
            Return sortedItems
        End Function

    End Class

    ''' <summary>
    ''' Delegates selection to another proposal and, when IsConfirmationRequired says so, lets the
    ''' user confirm the result in a dialog created through the owner business item. Its overrides
    ''' do not call the inherited Load, Filter, Sort or Pack.
    ''' </summary>
    Public Class InteractivePackingProposal
        Inherits PackingProposal

        Protected m_BaseProposal As IPackingProposal
        Protected m_Owner As OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Public Sub New(baseProposal As IPackingProposal, owner As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            m_BaseProposal = baseProposal
            m_Owner = owner
        End Sub

        Public Overrides Function SelectWarehouseItems(documentItem As PackingDocument.PackingDocumentItem, quantity As Decimal) As PackingProposalItemCollection
            Dim warehouseItems = m_BaseProposal.SelectWarehouseItems(documentItem, quantity)
            ' The base check returns True, so this class always asks; subclasses can narrow it.
            If (Not IsConfirmationRequired(warehouseItems)) Then Return warehouseItems

            Dim confirmationDialog = DirectCast(m_Owner.CreateItem(Nortavex.Business.Constants.Warehouse.Objects.PackingProposalConfirmationDialog.Guid, False), PackingProposalConfirmationDialog)
            Return GetConfirmedItems(confirmationDialog, documentItem, warehouseItems)
        End Function

        Public Overrides Function SelectWarehouseItems(documentItem As IReadOnlyList(Of PackingDocument.PackingDocumentItem)) As List(Of (PackingDocument.PackingDocumentItem, PackingProposalItemCollection))
            Dim proposedItems = m_BaseProposal.SelectWarehouseItems(documentItem)
            ' The dialog is skipped only if no line needs it. Otherwise every line goes through
            ' the dialog in turn, including lines that would not need it on their own.
            If (proposedItems.All(Function(x) Not IsConfirmationRequired(x.Item2))) Then Return proposedItems

            Dim selectedItems As New List(Of (PackingDocument.PackingDocumentItem, PackingProposalItemCollection))
            ' One dialog object is reused for all lines; GetConfirmedItems sets its items and
            ' document item again each time.
            Dim confirmationDialog = DirectCast(m_Owner.CreateItem(Nortavex.Business.Constants.Warehouse.Objects.PackingProposalConfirmationDialog.Guid, False), PackingProposalConfirmationDialog)
            For Each item In proposedItems
                selectedItems.Add((item.Item1, GetConfirmedItems(confirmationDialog, item.Item1, item.Item2)))
            Next

            Return selectedItems
        End Function

        ''' <summary>
        ''' Loads the proposal and the document item into the dialog, shows it with the restriction
        ''' handler attached, and returns the dialog's item list. Any result other than OK throws
        ''' CancelledPackingException, which in the list overload also stops the remaining lines.
        ''' </summary>
        Private Function GetConfirmedItems(confirmationDialog As PackingProposalConfirmationDialog, documentItem As PackingDocument.PackingDocumentItem, warehouseCollection As PackingProposalItemCollection) As PackingProposalItemCollection
            confirmationDialog.SetPackingProposalItems(warehouseCollection)
            confirmationDialog.SetPackingDocumentItem(documentItem)

            AddHandler confirmationDialog.RestrictSelection, AddressOf OnConfirmationDialogRestrictSelection
            Try
                If (confirmationDialog.ShowDialog() <> OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK) Then Throw New CancelledPackingException
            Finally
                ' Removing the handler in Finally means a reused dialog never holds it twice, even
                ' after a cancel throws.
                RemoveHandler confirmationDialog.RestrictSelection, AddressOf OnConfirmationDialogRestrictSelection
            End Try

            Return confirmationDialog.GetPackingProposalItems
        End Function

        ''' <summary>
        ''' The base handler does nothing; a subclass can set SQLRestriction on the args to restrict
        ''' the dialog's selection.
        ''' </summary>
        Protected Overridable Sub OnConfirmationDialogRestrictSelection(sender As Object, args As PackingProposalConfirmationRestrictSelectionEventArgs)
        End Sub

        Protected Overridable Function IsConfirmationRequired(items As PackingProposalItemCollection) As Boolean
            Return True
        End Function

    End Class

    Public Class InteractiveSerialNumberPackingProposal
        Inherits InteractivePackingProposal

        Public Sub New(baseProposal As IPackingProposal, owner As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New(baseProposal, owner)
        End Sub

        ''' <summary>
        ''' Confirmation is needed when any proposed item has a serial or batch number; an empty
        ''' collection needs none.
        ''' </summary>
        Protected Overrides Function IsConfirmationRequired(items As PackingProposalItemCollection) As Boolean
            Return items.Any(Function(x) Not String.IsNullOrEmpty(x.SerialNumber) OrElse Not String.IsNullOrEmpty(x.BatchNumber))
        End Function

    End Class

    ''' <summary>
    ''' Event data for RestrictSelection handlers: the document item being confirmed, plus a
    ''' settable SQLRestriction string that starts as Nothing.
    ''' </summary>
    Public Class PackingProposalConfirmationRestrictSelectionEventArgs
        Inherits EventArgs

        Protected m_PackingDocumentItem As PackingDocument.PackingDocumentItem
        Public Property SQLRestriction As String

        Public Sub New(documentItem As PackingDocument.PackingDocumentItem)
            m_PackingDocumentItem = documentItem
        End Sub

        Public ReadOnly Property PackingDocumentItem As PackingDocument.PackingDocumentItem
            Get
                Return m_PackingDocumentItem
            End Get
        End Property
    End Class

End Namespace
