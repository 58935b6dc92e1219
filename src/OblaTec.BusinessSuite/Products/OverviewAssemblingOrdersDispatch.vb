' Shows assembling orders for dispatch, plugs assembling-document columns, a line query and a
' packing document into the shared dispatch overview, and adds a "BookToStock" action. The nested
' packing document wraps one assembling order business item, and its items wrap chosen order
' lines, storing delivered quantity in each line's reserved quantity. UpdateMenuItems sets menu
' states from the selected order's status and its line grid. BookToStock asks the user for a unit
' price through a price-selection dialog and then writes the stock booking into a transactional
' DBScript that is executed at once. As an IMenuProvider, the class raises MenuChanged when the
' line selection changes, so callers fetch fresh menus through GetMenus.
Imports System.ComponentModel
Imports Nortavex
Imports Nortavex.Business
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.BusinessItem
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Inputs
Imports OblaTec.BW2Browser.UI
Imports OblaTec.BW2Browser.Security
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Language
Imports OblaTec.BusinessSuite.Warehouse
Imports OblaTec.BusinessSuite.Warehouse.ReceiveOnWarehouse

Namespace Products
Public Class OverviewAssemblingOrdersDispatch
    Inherits OverviewOrdersDispatchBase
    Implements IMenuProvider

#Region "Classes"
    ''' <summary>
    ''' Packing document for one assembling order, whose items are a chosen subset of its lines. One
    ''' constructor borrows an item the caller already has open; the other opens the item by id and
    ''' then owns it.
    ''' </summary>
    Public Class AssemblingOrderPackingDocument
        Inherits PackingDocument
        ''' <summary>
        ''' Order item that every packing item is opened under and that Id, CompanyId and
        ''' CompanySiteId read from.
        ''' </summary>
        Protected m_biAssemblingOrder As BusinessItem
        ''' <summary>
        ''' True only when the constructor opened the order item itself; Close reads it to decide
        ''' whether to close that item.
        ''' </summary>
        Protected m_OwnsDocument As Boolean

        ''' <summary>
        ''' Borrowed item: m_OwnsDocument stays False, so Close leaves the order item open for the
        ''' caller.
        ''' </summary>
        Public Sub New(biAssemblingOrder As BusinessItem, assemblingOrderItemIds As IEnumerable(Of Long))
            m_biAssemblingOrder = biAssemblingOrder

            LoadDocumentItems(assemblingOrderItemIds)
        End Sub

        Public Sub New(assemblingOrderId As Long, assemblingOrderItemIds As IEnumerable(Of Long))
            m_OwnsDocument = True

            ' Opened here and owned; if loading fails, the catch closes it again, because a failed
            ' constructor returns no object on which Close could be called.
            m_biAssemblingOrder = Portal.CurrentInstance.OpenItem(assemblingOrderId)

            Try
                LoadDocumentItems(assemblingOrderItemIds)
            Catch ex As Exception
                m_biAssemblingOrder.Close()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads every line of the order with its product's warehouse flag, records the total line
        ''' count, checks the order status, then wraps only the requested line ids. On any failure
        ''' it traces the exception, calls CloseDocumentItems and rethrows the original exception.
        ''' </summary>
        Protected Sub LoadDocumentItems(assemblingOrderItemIds As IEnumerable(Of Long))
            Try
                ' The LEFT JOIN keeps one row per line of this order even when no matching product
                ' variant row exists.
                Dim t As Table = m_biAssemblingOrder.Portal.GetTable("SELECT AssemblingDocumentItem_ID, ProductVariant_WarehouseManaged FROM twofAssemblingDocumentsItems LEFT JOIN terpProductsVariants ON AssemblingDocumentItem_ProductVariant_ID = ProductVariant_ID WHERE AssemblingDocumentItem_AssemblingDocument_ID = " & m_biAssemblingOrder.ID)

                ' Keyed by line id. A requested id that is not a line of this order makes the
                ' dictionary lookup in the loop below throw KeyNotFoundException, which ends in
                ' the catch.
                Dim isProductWarehouseManagedById As New Dictionary(Of Long, Boolean)

                For i As Integer = 0 To t.RowCount - 1
                    isProductWarehouseManagedById.Add(CLng(t.GetValue(i, "AssemblingDocumentItem_ID")), CBool(t.GetValue(i, "ProductVariant_WarehouseManaged")))
                Next

                ' Counts all lines of the order, not just the requested ones; with 3 of 8 lines
                ' requested, the trace below reports 3 of 8.
                m_TotalDocumentItemCount = t.RowCount

                ' IMPORTANT NOTE: We only allow packing of assembling orders that are in packing status.
                ' The logic behind the packing of goods on the assembly status is far bigger.
                ' The sales commissions are calculated based on the item delivery. The sub assemblies are packed directly on the sub assembly order, 
                ' the main assembling order items are supposed to be "consumed" by the packing of the sub assemblies.
                Dim statusId As Long = CLng(m_biAssemblingOrder.Properties("AssemblingDocument_Status_Dimension_ID").Value)
                ' The status check runs before any line item is opened, so an order in the wrong
                ' status opens no line items.
                If statusId <> Constants.Products.Dimensions.AssemblyOrderStatusPacking.Id Then Throw New InvalidOperationException($"Assembling order is in a wrong status for packing. Excepted status: {m_biAssemblingOrder.Portal.Cache.GetItemTextMedium(Constants.Products.Dimensions.AssemblyOrderStatusPacking.Id)}, actual status: {m_biAssemblingOrder.Portal.Cache.GetItemTextMedium(statusId)}")


                For Each assemblingOrderItemId In assemblingOrderItemIds
                    AddItem(New AssemblingOrderPackingDocumentItem(Me, m_biAssemblingOrder, assemblingOrderItemId, isProductWarehouseManagedById(assemblingOrderItemId)))
                Next

                ' ItemCount is the number of items added by the loop above.
                ts.TraceEvent(TraceEventType.Verbose, 0, "Loaded assembling order {0} into a packing document with {1} from total {2} items", CInt(m_biAssemblingOrder.Properties("AssemblingDocument_Number").Value), ItemCount, m_TotalDocumentItemCount)

            Catch ex As Exception
                ts.TraceEvent(TraceEventType.[Error], 0, "Failed to load assembling order items into packing document: {0}", ex)
                CloseDocumentItems()
                Throw
            End Try
        End Sub

        Public Overrides ReadOnly Property Id As Long
            Get
                Return m_biAssemblingOrder.ID
            End Get
        End Property

        Public Overrides ReadOnly Property CompanyId As Long
            Get
                Return CLng(m_biAssemblingOrder.Properties("AssemblingDocument_Company_ID").Value)
            End Get
        End Property

        Public Overrides ReadOnly Property CompanySiteId As Long
            Get
                Return CLng(m_biAssemblingOrder.Properties("AssemblingDocument_CompanySite_ID").Value)
            End Get
        End Property

        ''' <summary>
        ''' Writes the base document's changes and then the order item's own changes into the same
        ''' DBScript, so both run when that script is executed.
        ''' </summary>
        Public Overrides Sub SaveAndCloseToDBScript(dbs As DBScript)
            MyBase.SaveAndCloseToDBScript(dbs)
            m_biAssemblingOrder.SaveAndCloseToDBScript(dbs, False)
        End Sub

        ''' <summary>
        ''' The base close comes first; the order item is closed only when this document opened it.
        ''' </summary>
        Public Overrides Sub Close()
            MyBase.Close()

            If m_OwnsDocument Then m_biAssemblingOrder.Close()
        End Sub

        ''' <summary>
        ''' Wraps one assembling order line, opened as a child of the order item. It maps packing
        ''' ideas onto line fields: delivered quantity is the line's reserved quantity, and required
        ''' quantity is the per-unit line quantity times the order quantity.
        ''' </summary>
        Public Class AssemblingOrderPackingDocumentItem
            Inherits PackingDocument.PackingDocumentItem

            Private m_ProductVariantId As Long
            Protected m_biAssemblingOrderDocumentItem As BusinessItem
            ''' <summary>
            ''' Becomes RequiresDelivery; it comes from the ProductVariant_WarehouseManaged flag
            ''' read by the document's load query.
            ''' </summary>
            Public Property m_IsProductWarehouseManaged As Boolean

            Protected m_WarehouseId As Long

            Public Sub New(document As AssemblingOrderPackingDocument, biAssemblingOrder As BusinessItem, assemblingOrderItemId As Long, isProductWarehouseManaged As Boolean)
                MyBase.New(document)

                ' The line is opened as an assembly order line object under the parent order item,
                ' which Quantity later reaches through Parent.
                m_biAssemblingOrderDocumentItem = biAssemblingOrder.OpenItem(assemblingOrderItemId, Nortavex.Business.Constants.Products.Objects.AssemblyOrderLine.Id)

                Dim assemblingDocumentId As Long = CLng(m_biAssemblingOrderDocumentItem.Properties("AssemblingDocumentItem_AssemblingDocument_ID").Value)
                ' Refuses a line that belongs to another order, so no reservation is booked
                ' against the wrong order.
                If assemblingDocumentId <> biAssemblingOrder.ID Then Throw New InvalidOperationException($"Wrong document id in assembling order item. Item id {assemblingOrderItemId}, expected order id: {biAssemblingOrder.ID}, actual order id: {assemblingDocumentId}")

                m_IsProductWarehouseManaged = isProductWarehouseManaged

                m_ProductVariantId = CLng(m_biAssemblingOrderDocumentItem.Properties("AssemblingDocumentItem_ProductVariant_ID").Value)
                m_WarehouseId = CLng(m_biAssemblingOrderDocumentItem.Properties("AssemblingDocumentItem_Warehouse_ID").Value)

            End Sub

            ''' <summary>
            ''' A failure to close the line is traced and not rethrown, so Close does not pass that
            ''' exception on.
            ''' </summary>
            Public Overrides Sub Close()
                Try
                    m_biAssemblingOrderDocumentItem.Close()
                Catch ex As Exception
                    ts.TraceEvent(TraceEventType.[Error], 0, "Failed to close assembling order item from a packing document item: {0}", ex)
                End Try
            End Sub

            Public Overrides ReadOnly Property Id As Long
                Get
                    Return m_biAssemblingOrderDocumentItem.ID
                End Get
            End Property

            Public Overrides ReadOnly Property ProductVariantId As Long
                Get
                    Return m_ProductVariantId
                End Get
            End Property

            ''' <summary>
            ''' Delivered quantity is kept in the line's reserved quantity; the setter goes through
            ''' ManagedValue, not Value.
            ''' </summary>
            Public Overrides Property DeliveredQuantity As Decimal
                Get
                    Return CDec(m_biAssemblingOrderDocumentItem.Properties("AssemblingDocumentItem_Reserved_Quantity").Value)
                End Get
                Set(value As Decimal)
                    m_biAssemblingOrderDocumentItem.Properties("AssemblingDocumentItem_Reserved_Quantity").ManagedValue = value
                End Set
            End Property

            Public Overrides ReadOnly Property Quantity As Decimal
                Get
                    ' Line quantity is per assembled unit: 2 per unit on an order for 5 units
                    ' gives 10 to pack.
                    Return CDec(m_biAssemblingOrderDocumentItem.Properties("AssemblingDocumentItem_Quantity").Value) * CDec(m_biAssemblingOrderDocumentItem.Parent.Properties("AssemblingDocument_Quantity").Value)
                End Get
            End Property

            Public Overrides Sub SaveAndCloseToDBScript(dbs As DBScript)
                MyBase.SaveAndCloseToDBScript(dbs)
                m_biAssemblingOrderDocumentItem.SaveAndCloseToDBScript(dbs, False)
            End Sub

            ''' <summary>
            ''' Lines whose product variant is not warehouse managed need no delivery.
            ''' </summary>
            Public Overrides ReadOnly Property RequiresDelivery As Boolean
                Get
                    Return m_IsProductWarehouseManaged
                End Get
            End Property

            ''' <summary>
            ''' Column in warehouse place items that holds the id of the assembling line that
            ''' reserves them.
            ''' </summary>
            Public Overrides ReadOnly Property WarehouseItemReferenceColumnName As String
                Get
                    Return "WarehousePlaceItem_ReservedBy_AssemblingDocumentItem_ID"
                End Get
            End Property

            Public Overrides ReadOnly Property WarehouseId As Long
                Get
                    Return m_WarehouseId
                End Get
            End Property

        End Class
    End Class
#End Region

    ''' <summary>
    ''' Line grid kept WithEvents so its selection and refresh events reach the handlers below.
    ''' </summary>
    Private WithEvents m_AssemlingOrderLinesGrid As TreeGrid
    ''' <summary>
    ''' Line id recorded at the last selection change; the refresh handler compares against it.
    ''' </summary>
    Private m_CurrentSelectedLineId As Long

    ''' <summary>
    ''' These readers map the base class's order-line ideas onto assembling-document columns of row
    ''' i in table t; UpdateMenuItems also uses them.
    ''' </summary>
    Protected Overrides Function GetOrderLineBookedQuantity(t As Table, i As Integer) As Decimal

        Return CDec(t.GetValue(i, "AssemblingDocumentItem_Reserved_Quantity"))

    End Function

    Protected Overrides Function GetOrderLineQuantity(t As Table, i As Integer) As Decimal

        ' Same rule as the Quantity property: line quantity 2 on an order of 5 gives 10.
        Return CDec(t.GetValue(i, "AssemblingDocumentItem_Quantity")) * CDec(t.GetValue(i, "AssemblingDocument_Quantity"))

    End Function

    Protected Overrides Function GetOrderLineId(t As Table, i As Integer) As Long

        Return CLng(t.GetValue(i, "AssemblingDocumentItem_ID"))

    End Function

    Protected Overrides Function GetOrderId(t As Table, i As Integer) As Long

        Return CLng(t.GetValue(i, "AssemblingDocumentItem_AssemblingDocument_ID"))

    End Function

    Protected Overrides Function GetOrderLineRequiresDelivery(t As Table, i As Integer) As Boolean

        Return CBool(t.GetValue(i, "ProductVariant_WarehouseManaged"))

    End Function

    Protected Overrides Function GetOrderLinesForOrdersQuery(selectedDocumentIds As IEnumerable(Of Long)) As String

        ' All lines of all selected orders in one query; ids 4 and 9 give "IN (4, 9)".
        Return "SELECT AssemblingDocumentItem_ID, AssemblingDocumentItem_AssemblingDocument_ID FROM twofAssemblingDocumentsItems WHERE AssemblingDocumentItem_AssemblingDocument_ID IN (" & String.Join(", ", selectedDocumentIds) & ")"

    End Function

    Protected Overrides Function GetPackingDocument(docId As Long, lineIds As IEnumerable(Of Long)) As PackingDocument

        ' The id-based constructor opens the order and owns it, so closing the returned document
        ' closes the order item too.
        Return New AssemblingOrderPackingDocument(docId, lineIds)

    End Function

    ''' <summary>
    ''' Overridable so a derived screen with another grid name sends the menu controller, layout and
    ''' lookups to that grid.
    ''' </summary>
    Protected Overridable ReadOnly Property TGDocumentsControlName As String
        Get
            Return "TreeGridSearchResult"
        End Get
    End Property

    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()

        ' Registers the BookToStock menu; AddMenuItemController below ties it to the orders grid.
        Menus.Add(
            "BookToStock",
            "AssemblingOrderActionBookOnStock",
            "LogWarehouseShipping",
            "")

        AddMenuItemController(
            "BookToStock",
            TGDocumentsControlName,
            "Custom",
            BusinessItem.MenuItemControllerType.None)

    End Sub

    Protected Overrides Sub OnLayout()

        MyBase.OnLayout()

        CType(Host.Control(TGDocumentsControlName), TreeGrid).EnableActions = False

        ' Keeping the line grid in the WithEvents field connects it to the selection and refresh
        ' handlers.
        m_AssemlingOrderLinesGrid = CType(Host.Control(TGDocumentItemsControlName), TreeGrid)
        m_AssemlingOrderLinesGrid.EnableActions = False

        ' Restores the splitter position stored at close, defaulting to 300 the first time.
        Host.SplitterPosVertical = UserSettings.GetIntegerOrDefault("SplitterVal", 300)

    End Sub

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        Try
            ' Any error while saving the splitter position is swallowed, so MyBase.OnClose still
            ' runs.
            UserSettings.SetValue("SplitterVal", Host.SplitterPosVertical)
        Catch ex As Exception

        End Try

        MyBase.OnClose(cancel)

    End Sub

    ''' <summary>
    ''' Enables the book, get and undo menus from the selected order's status and the quantities in
    ''' the line grid's table.
    ''' </summary>
    Protected Overrides Sub UpdateMenuItems()

        MyBase.UpdateMenuItems()

        Dim orderLineGrid = CType(Host.Control(TGDocumentItemsControlName), TreeGrid)
        Dim t As Table = orderLineGrid.InnerTable
        Dim bisAssemblingOrderPacking As Boolean = False
        Dim orderGrid = CType(Host.Control(TGDocumentsControlName), TreeGrid)
        Dim selectedOrderId As Long = orderGrid.SelectedItemID
        If selectedOrderId <> 0 Then
            Dim assemblingDocumentIndex As Integer = orderGrid.InnerTable.GetRowIndex(selectedOrderId, orderGrid.IDColumn)
            ' Status is read from the orders grid's row for the selected order; if that row is not
            ' found, the flag stays False.
            If assemblingDocumentIndex > -1 Then bisAssemblingOrderPacking = CLng(orderGrid.InnerTable.GetValue(assemblingDocumentIndex, "AssemblingDocument_Status_Dimension_ID")) = Constants.Products.Dimensions.AssemblyOrderStatusPacking.Id
        End If

        If selectedOrderId <> 0 Then

            'allow book to stock only when order is in packing status and when all items are got from warehouse
            Dim remainingQuantity As Decimal = 0@
            Dim anyItemGotFromWarehouse As Boolean = False
            ' Sums unreserved quantity over all rows, rounding the running total to 4 places at
            ' each step, so a residue like 0.00001 counts as zero. With lines of 10/10 and 3/1
            ' (quantity/reserved), the remainder is 2: BookToStock is off, GetAllFromWarehouse is
            ' on, and the undo menu is on because a reservation exists.
            For i As Integer = 0 To t.RowCount - 1
                Dim alreadyDeliveredQuantity = GetOrderLineBookedQuantity(t, i)
                Dim quantity = GetOrderLineQuantity(t, i)
                remainingQuantity = Math.Round(remainingQuantity + (quantity - alreadyDeliveredQuantity), 4)
                anyItemGotFromWarehouse = anyItemGotFromWarehouse OrElse alreadyDeliveredQuantity > 0@
            Next

            ' Booking needs nothing left to reserve and the order in packing status; a remainder
            ' of 0 on an order in another status still disables it.
            Dim enableBook As Boolean = remainingQuantity = 0@ AndAlso bisAssemblingOrderPacking

            Menus("BookToStock").Enabled = enableBook
            ' GetAllFromWarehouse is always the opposite of BookToStock, so it also stays on for a
            ' fully reserved order that is not in packing status.
            Menus("GetAllFromWarehouse").Enabled = Not enableBook
            Menus("UndoGetAllFromWarehouse").Enabled = anyItemGotFromWarehouse

        Else

            Menus("BookToStock").Enabled = False
            Menus("GetAllFromWarehouse").Enabled = False
            Menus("UndoGetAllFromWarehouse").Enabled = False

        End If

        'item related menus
        Dim selectedLineId = orderLineGrid.SelectedItemID

        ' When no line is selected, these two line menus are not changed here.
        If selectedLineId <> 0 Then

            Dim rowIndex As Integer = orderLineGrid.InnerTable.GetRowIndex(selectedLineId, orderLineGrid.IDColumn)

            If rowIndex > -1 Then

                ' Runtime_Delivered in the line grid's table decides which of the two line menus
                ' is available.
                Dim delivered As Boolean = orderLineGrid.InnerTable.GetValueAsBoolean(rowIndex, "Runtime_Delivered")

                Menus("GetFromWarehouse").Enabled = Not delivered
                Menus("UndoGetFromWarehouse").Enabled = delivered

            Else

                Menus("GetFromWarehouse").Enabled = False
                Menus("UndoGetFromWarehouse").Enabled = False

            End If

        End If

    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As Windows.Forms.MouseButtons)

        ' The base class handles the other keys; only BookToStock is handled here, on the order
        ' selected in the orders grid.
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "BookToStock"
                Dim orderGrid = CType(Host.Control(TGDocumentsControlName), TreeGrid)
                BookToStock(orderGrid.SelectedItemID)
        End Select

    End Sub

    ''' <summary>
    ''' Opens the order, requires a warehouse, asks the user for the booking price, then writes and
    ''' executes the booking in one transactional script. A user cancel from the price dialog is
    ''' swallowed, and the Finally block closes the order item on every path.
    ''' </summary>
    Protected Overridable Sub BookToStock(assemblingDocumentId As Long)

        Dim assemblingDocument = OpenTypedItem(Of AssemblingDocument)(assemblingDocumentId)
        Try
            ' An order without a warehouse is rejected before the price dialog is shown.
            If assemblingDocument.Properties("AssemblingDocument_Warehouse_ID").ValueAsInt64 = 0 Then Throw New BW2CancelledException("AssemblingDocRequiresWarehouseForBooking")

            ' The price is settled before the script is created, so no script exists while the
            ' dialog is open.
            Dim averagePriceForBooking As Decimal = GetPriceToBookOnStock(assemblingDocument)

            ' Execute runs only after the whole booking is in the script; an exception before it
            ' leaves the script unexecuted when Using disposes it.
            Using dbs = Portal.CreateTransactionalDBScript
                BookAssemblingDocumentOnStockToDBScript(dbs, assemblingDocument, averagePriceForBooking)
                dbs.Execute()
            End Using

        Catch ex As BW2CancelledByUserException
            'Do nothing
        Finally
            BusinessItem.CloseItemIfOpen(assemblingDocument)
        End Try

    End Sub

    ''' <summary>
    ''' Gathers three candidate prices in company currency: the average purchase price, the price on
    ''' the latest closed receiving, and the latest skonto discount. It fetches them in one batch of
    ''' three queries, shows them in a price-selection dialog and returns the price chosen there.
    ''' Anything other than OK throws BW2CancelledByUserException.
    ''' </summary>
    Protected Overridable Function GetPriceToBookOnStock(assemblingDocument As AssemblingDocument) As Decimal

        Dim currencyCalculator As ICurrencyCalculator = ContainerFactory.GetItem(Of ICurrencyCalculator)()
        Dim productVariantId As Long = assemblingDocument.Properties("AssemblingDocument_BillOfMaterial_ProductVariant_ID").ValueAsInt64
        Dim companyId As Long = assemblingDocument.Properties("AssemblingDocument_Company_ID").ValueAsInt64
        Dim companyCurrencyId As Long = currencyCalculator.GetCompanyCurrency(companyId).Id

        ' Upper bound 2 means three slots: 0 for variant data, 1 for the last receiving and 2 for
        ' skonto; the returned tables use the same indexes.
        Dim queriesProductVariantInformation(2) As String

        'Get information about warehouse managed and the average purchase price with the currency id
        Dim queryProductVariant As String = "SELECT ProductVariant_WarehousePlaceManaged, ProductVariant_RequireChargeNumbers"
        queryProductVariant &= ", ProductVariant_RequireSerialNumbers, ProductVariant_RequiresIncomingControl, ProductVariant_Warehouse_ID, ProductVariant_WarehouseManaged"
        queryProductVariant &= ", ProductVariantCalculatedPrice_AveragePurchasePrice, InventoryPriceCalculation_Currency_ID, InventoryPriceCalculation_Company_ID"
        queryProductVariant &= " FROM terpProductsVariants"
        ' Inner join: a variant without a calculated-price row returns no row and fails the check
        ' after the batch.
        queryProductVariant &= " JOIN twofProductsVariantsCalculatedPrices ON ProductVariantCalculatedPrice_ID = ProductVariant_ID"
        queryProductVariant &= " LEFT JOIN twofInventoryPriceCalculations ON ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = InventoryPriceCalculation_ID"
        queryProductVariant &= " WHERE ProductVariant_ID=" & productVariantId
        queriesProductVariantInformation(0) = queryProductVariant

        'Get the last PI price skonto and currency
        Dim queryLastPurchasePrice As String = "SELECT TOP 1 PurchaseDocumentItem_Prize, PurchaseDocument_Currency_ID"
        queryLastPurchasePrice &= " FROM terpPurchaseDocumentsItems"
        queryLastPurchasePrice &= " JOIN terpPurchaseDocuments ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID"
        ' Only product lines of closed receiving documents for this variant and company count; the
        ' newest date wins, and the higher document id breaks a tie.
        queryLastPurchasePrice &= " WHERE PurchaseDocument_BOID = " & Constants.Purchase.Objects.Receiving.Id
        queryLastPurchasePrice &= " AND PurchaseDocumentItem_BOID = " & Constants.Purchase.Objects.ProductLine.Id
        queryLastPurchasePrice &= " AND PurchaseDocumentItem_ProductVariant_ID = " & productVariantId
        queryLastPurchasePrice &= " AND PurchaseDocument_Edit_Status_Dimension_ID = " & Constants.Purchase.Dimensions.EditStatusClosed.Id
        queryLastPurchasePrice &= " AND PurchaseDocument_Company_ID = " & companyId
        queryLastPurchasePrice &= " ORDER BY PurchaseDocument_Date DESC, PurchaseDocument_ID DESC"
        queriesProductVariantInformation(1) = queryLastPurchasePrice

        'Get the last skonto for the purchase price
        Dim todayStamp As String = BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)
        Dim queryLastPurchaseSkonto As String = "SELECT TOP 1 Discount_Currency_ID, Discount_Discount01 FROM terpDiscounts WHERE Discount_BOID = " & Constants.Products.Objects.ProductPurchasePrice.Id
        queryLastPurchaseSkonto &= " AND Discount_Discount01 <> 0 AND Discount_ProductVariant_ID = " & productVariantId
        queryLastPurchaseSkonto &= " AND Discount_Currency_ID = " & companyCurrencyId
        ' Invariant culture keeps '.' as the decimal separator in the SQL. Only quantity tiers up
        ' to the order quantity qualify, and the descending sort picks the largest: tiers 1, 10
        ' and 50 on an order of 20 pick 10.
        queryLastPurchaseSkonto &= " AND Discount_Quantity <= " & CDec(assemblingDocument.Properties("AssemblingDocument_Quantity").Value).ToString(Globalization.CultureInfo.InvariantCulture)
        ' A null ValidFrom or ValidUntil falls back to today, so an unset bound never excludes the
        ' discount.
        queryLastPurchaseSkonto &= " AND " & todayStamp & " BETWEEN COALESCE(Discount_ValidFrom, " & todayStamp & ") AND COALESCE(Discount_ValidUntil, " & todayStamp & ")"
        queryLastPurchaseSkonto &= " ORDER BY Discount_Quantity DESC"
        queriesProductVariantInformation(2) = queryLastPurchaseSkonto

        Dim tables As Table() = Portal.GetTablesNoCacheUpdate(queriesProductVariantInformation)

        Dim productVariantsTable As Table = tables(0)
        ' A missing or empty first table means the bill of material's variant was not found, and
        ' nothing is shown to the user.
        If productVariantsTable Is Nothing OrElse productVariantsTable.RowCount = 0 Then Throw New Exception("Bill of Material, to which the assembly order refers, has not been found. id = [" & productVariantId & "]")
        ' Only a warehouse-managed bill-of-material product can be booked to stock.
        If Not CBool(productVariantsTable.GetValue(0, "ProductVariant_WarehouseManaged")) Then Throw New Exception(Portal.Translation.GetFieldCurrentCaption("AssemblingDocumentBomIsNotWarehouseManaged") & " id = [" & productVariantId & "]")

        Dim lastPIPrice As Decimal = 0@
        Dim lastPISkonto As Decimal = 0@

        'Set the average purchase price if it's set in the product variant
        Dim averagePurchasePrice As Decimal = CDec(productVariantsTable.GetValue(0, "ProductVariantCalculatedPrice_AveragePurchasePrice"))
        ' Zero or negative averages are passed on unconverted; positive ones are changed into
        ' company currency.
        If averagePurchasePrice > 0@ Then
            Dim productVariantCurrencyId As Long = CLng(productVariantsTable.GetValue(0, "InventoryPriceCalculation_Currency_ID"))
            If productVariantCurrencyId <> companyCurrencyId Then
                averagePurchasePrice = currencyCalculator.Change(averagePurchasePrice, productVariantCurrencyId, companyCurrencyId, companyId)
            End If
        End If

        'Set the last pi prize with currency if it's found
        Dim lastPurchaseDocumentItemTable As Table = tables(1)
        ' An empty result leaves the last receiving price at 0; a positive price in a foreign
        ' currency is converted.
        If lastPurchaseDocumentItemTable.RowCount > 0 Then
            lastPIPrice = CDec(lastPurchaseDocumentItemTable.GetValue(0, "PurchaseDocumentItem_Prize"))
            If lastPIPrice > 0@ Then
                Dim purcaseDocumentCurrencyId As Long = CLng(lastPurchaseDocumentItemTable.GetValue(0, "PurchaseDocument_Currency_ID"))
                If purcaseDocumentCurrencyId <> companyCurrencyId Then
                    lastPIPrice = currencyCalculator.Change(lastPIPrice, purcaseDocumentCurrencyId, companyCurrencyId, companyId)
                End If
            End If

        End If

        'Set the last pi skonto if it's found
        Dim lastSkontoTable As Table = tables(2)
        ' An empty result leaves the skonto at 0 for the dialog.
        If lastSkontoTable.RowCount > 0 Then
            lastPISkonto = CDec(lastSkontoTable.GetValue(0, "Discount_Discount01"))
            If lastPISkonto > 0@ Then
                Dim discountCurrencyId As Long = CLng(lastSkontoTable.GetValue(0, "Discount_Currency_ID"))
                If discountCurrencyId <> companyCurrencyId Then
                    lastPISkonto = currencyCalculator.Change(lastPISkonto, discountCurrencyId, companyCurrencyId, companyId)
                End If
            End If

        End If

        ' There is no purchase price in RCT since the receiving pre-books the amount into Buffer account. 
        ' There are several cases of the warehouse receiving process for which both the buffer booking is made, as well as books directly into Vorrat (stock of goods)
        ' Please refer to the constants DimensionArrivalRoute.idINVBWA ("BWA") and DimensionArrivalRoute.idINVINV ("INV").
        ' For the book to stock of assembly order the INV price it the NK Preis (purchase price in automatic RCT)

        Dim wr As WarehouseArrivalPriceSelection = CreateTypedItem(Of WarehouseArrivalPriceSelection)("04f27e79-fc93-465e-9f3a-93a45e796e57", False)
        ' The dialog gets the company currency and one line for this order with the three
        ' candidates; GetEffectivePrice reads the chosen price back by the same order id.
        wr.SetCurrency(currencyCalculator.GetCompanyCurrency(assemblingDocument.Properties("AssemblingDocument_Company_ID").ValueAsInt64).Id)
        wr.AddLine(assemblingDocument.ID, assemblingDocument.Properties("AssemblingDocument_BillOfMaterial_Product_ID").ValueAsInt64, assemblingDocument.Properties("AssemblingDocument_BillOfMaterial_ProductVariant_ID").ValueAsInt64, averagePurchasePrice, lastPIPrice, lastPISkonto)

        ' BookToStock catches this exception, so cancelling the dialog books nothing.
        If wr.ShowDialog <> BW2DialogResult.OK Then Throw New BW2CancelledByUserException("Cancelled")

        Return wr.GetEffectivePrice(assemblingDocument.ID)
    End Function

    ''' <summary>
    ''' Only adds the booking to dbs; the caller must execute the script afterwards, as BookToStock
    ''' does.
    ''' </summary>
    Protected Sub BookAssemblingDocumentOnStockToDBScript(dbs As DBScript, assemblingDocument As AssemblingDocument, price As Decimal)

        Dim order = New AssemblingDocumentReceiveOnWarehouseOrder(assemblingDocument, price)
        order.Initialize()

        ' The arrival number is drawn from the tbw2Numbers row for automatic arrivals of the
        ' order's company.
        Dim resolveNumber As New ResolveAutoNumber("tbw2Numbers", "Number_Next", "Number_Filter='PurchaseDocument_Number_AutomaticArrival' AND Number_Item_ID=" & order.CompanyId)

        ' Booked with today's date.
        ReceiveOnWarehouse.BookOrderOnStock(dbs, order, resolveNumber, Date.Today, "")
    End Sub

#Region "IMenuProvider"

    ''' <summary>
    ''' The screen serves as its own menu provider.
    ''' </summary>
    Public Overrides Function GetMenuProvider() As IMenuProvider

        Return Me

    End Function

    ''' <summary>
    ''' Records the new line and raises MenuChanged so consumers call GetMenus, which recomputes the
    ''' line menus.
    ''' </summary>
    Private Sub m_DeliveryNoteLinesGrid_SelectedItemIDChanged(sender As Forms.Control, NewID As Long) Handles m_AssemlingOrderLinesGrid.SelectedItemIDChanged

        m_CurrentSelectedLineId = m_AssemlingOrderLinesGrid.SelectedItemID

        RaiseEvent MenuChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub m_DeliveryNoteLinesGrid_DataRefreshed(sender As Forms.Control) Handles m_AssemlingOrderLinesGrid.DataRefreshed

        ' After a refresh, MenuChanged is raised only when the same line is still selected; if the
        ' selection moved, nothing is raised here.
        If m_AssemlingOrderLinesGrid.SelectedItemID = m_CurrentSelectedLineId Then
            RaiseEvent MenuChanged(Me, EventArgs.Empty)
        End If

    End Sub

    ''' <summary>
    ''' Recomputes every state through UpdateMenuItems before returning, and fails once the item is
    ''' closed. The seven keys and their order match GetSupportedMenuKeys.
    ''' </summary>
    Public Function GetMenus() As System.Collections.Generic.IEnumerable(Of Tools.MenuItem) Implements IMenuProvider.GetMenus

        If IsClosed Then Throw New BW2CancelledException("Item was closed")

        UpdateMenuItems()

        Return New Tools.MenuItem() { Menus("BookToStock"), Menus("UndoGetFromWarehouse"), Menus("GetFromWarehouse"), Menus("UndoGetAllFromWarehouse"), Menus("GetAllFromWarehouse"), Menus("ResetDeliveredQuantity"), Menus("UpdateDeliveredQuantity")}

    End Function

    Public Event MenuChanged(sender As Object, e As System.EventArgs) Implements IMenuProvider.MenuChanged

    Public Function GetSupportedMenuKeys() As System.Collections.Generic.IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys

        Return New String() {"BookToStock", "UndoGetFromWarehouse", "GetFromWarehouse", "UndoGetAllFromWarehouse", "GetAllFromWarehouse", "ResetDeliveredQuantity", "UpdateDeliveredQuantity"}

    End Function

    Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid

        Return Me.BusinessObject.GUID

    End Function

#End Region

End Class
End Namespace
