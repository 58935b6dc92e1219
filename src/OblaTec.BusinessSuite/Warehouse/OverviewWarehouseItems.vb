' Adds two context-menu commands to a warehouse item search grid. One creates a goods issue from
' the selected stock rows, and the other disassembles the bill of materials behind a selected
' item. UpdateMenuItems enables each command from the current selection, and the IMenuProvider
' members merge the commands with the grid's own menu. CreateGoodsIssueToDBScript is shared by
' both commands: it only queues work in a DBScript. Each caller opens the transaction and calls
' Execute, so every write of one command commits together or not at all.
Imports OblaTec.BusinessSuite.Warehouse.ReceiveOnWarehouse
Imports OblaTec.BusinessSuite.Sales.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Namespace Warehouse
    ''' <summary>
    ''' Screen logic for the warehouse item overview; it acts as its own menu provider, so the host
    ''' asks this class and not the grid for context-menu entries.
    ''' </summary>
    Public Class OverviewWarehouseItems
        Inherits BusinessSuiteBase
        Implements IMenuProvider


#Region "Life Cycle"

        ''' <summary>
        ''' Each key is added to Menus before its controller is attached to TreeGridSearchResult, so
        ''' the key exists when the grid's context menu looks it up.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The key is also the one matched in OnMenuItemClick, GetMenus and
            ' GetSupportedMenuKeys; renaming it means changing all four places.
            Menus.Add("CreateGoodsIssue", "CreateGoodsIssue", "stockremove")
            AddMenuItemController("CreateGoodsIssue", "TreeGridSearchResult", "Custom", BusinessItem.MenuItemControllerType.ContextMenu)

            Menus.Add("DisassembleBomInstance", "DisassembleBomInstance", "LogProductsBOMSplit")
            AddMenuItemController("DisassembleBomInstance", "TreeGridSearchResult", "Custom", BusinessItem.MenuItemControllerType.ContextMenu)
        End Sub

        ''' <summary>
        ''' The grid only exists once layout is complete, so its menu provider is built here and not
        ''' in OnCreate; a failure is logged and not raised.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            Try
                Dim tgSearchResult As TreeGrid = Host.Control("TreeGridSearchResult")
                m_TGMenuProvider = New TreeGridMenuProvider(tgSearchResult)

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub

        ''' <summary>
        ''' Enable states are recomputed each time a context menu opens on the grid, except when the
        ''' click was on a link.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TreeGridSearchResult"
                    ' TypeOf is checked before the CType cast, so other grid events never reach
                    ' the IsLink test.
                    If TypeOf e Is TreeGrid.OnShowContextMenu AndAlso Not CType(e, TreeGrid.OnShowContextMenu).IsLink Then
                        UpdateMenuItems()

                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Routes the two registered keys to their handlers; the base class still sees every click
        ''' first.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            Select Case Key
                Case "CreateGoodsIssue"
                    CreateGoodsIssue()

                Case "DisassembleBomInstance"
                    DisassembleBomInstance()

            End Select
        End Sub

#End Region

#Region "Create Goods Issue"
        ''' <summary>
        ''' The script opens one transaction and commits it on Execute, so the header, its lines and
        ''' the warehouse item updates are written together.
        ''' </summary>
        Private Sub CreateGoodsIssue()
            Try
                Dim bItem As BusinessItem = Nothing

                Using dbs As DBScript = Portal.CreateDBScript
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    ' Nothing reaches the database before dbs.Execute; the returned item only
                    ' holds queued saves until then.
                    bItem = CreateGoodsIssueToDBScript(dbs)
                    bItem.CloseToDBScript(dbs)

                    dbs.Execute()
                End Using

                ' The new document is reopened by GUID only after Execute, when it exists in the
                ' database and can be shown to the user.
                If bItem IsNot Nothing Then OpenItem(bItem.GUID).Show()

            Catch ex As Exception
                ' Any failure, including one rethrown from a single line, is only reported in a
                ' message box; because Execute was never reached, no queued writes are applied.
                MsgBox(ex.Message, "Prime")

            End Try
        End Sub

        ''' <summary>
        ''' Queues a new goods issue document and one document line per selected grid row, then
        ''' links each warehouse item back to its new line. The caller owns the transaction and must
        ''' call Execute.
        ''' </summary>
        Private Function CreateGoodsIssueToDBScript(ByVal dbs As DBScript) As BusinessItem
            ' Created unsaved from a fixed business object GUID; it is saved into the script
            ' further down.
            Dim bGood As BusinessItem = CreateItem("58a97097-04f4-4232-b497-8fdd4e694149", False)
            Dim tgSearchResult As TreeGrid = Host.Control("TreeGridSearchResult")
            Dim tbSearchResult As Table = tgSearchResult.InnerTable

            '1. Get Lines the user has selected
            Dim rowIndex As Integer = tbSearchResult.GetRowIndex(tgSearchResult.SelectedItemID, tgSearchResult.IDColumn)
            ' Company, site, warehouse and account for the header all come from the focused row
            ' only. UpdateMenuItems has already checked that the selected rows share one
            ' warehouse.
            Dim CompanyId As Long = tbSearchResult.GetValue(rowIndex, "WarehousePlaceItem_Company_ID")

            '2. Insert GoodsIssue
            bGood.Properties("SalesDocument_Company_ID").ManagedValue = CompanyId
            bGood.Properties("SalesDocument_CompanySite_ID").ManagedValue = CLng(tbSearchResult.GetValue(rowIndex, "WarehousePlaceItem_CompanySite_ID"))

            ' A currency that the new item already carries is kept; only an empty one falls back
            ' to the company's currency.
            If bGood.Properties("SalesDocument_Currency_ID").Value Is Nothing Then
                bGood.Properties("SalesDocument_Currency_ID").ManagedValue = Nortavex.Business.CurrencyCalculatorFactory.Instance.GetCompanyCurrency(CompanyId).Id
            End If
            bGood.Properties("SalesDocument_Warehouse_ID").ManagedValue = CLng(tbSearchResult.GetValue(rowIndex, "WarehousePlaceItem_Warehouse_ID"))
            ' The account is the company's Company_Account_ID, read from the portal cache.
            bGood.Properties("SalesDocument_Account_ID").ManagedValue = Portal.Cache.GetItemID(CLng(tbSearchResult.GetValue(rowIndex, "WarehousePlaceItem_Company_ID")), "[{Company_Account_ID}]")

            ' The header is queued before any line, because the lines refer to it.
            bGood.SaveToDBScript(dbs)

            '3. Insert GoodsIssueLines
            Dim statusProduced As Long = Portal.GetItemIDbyGUID("7b993d00-5e9e-4f58-b525-bd89c66a3ac4")
            ' Uses every selected ID rather than only the focused row. Each ID is a warehouse
            ' place item.
            For Each lineID As Long In tgSearchResult.GetSelectedIDs
                Dim itemGoodsIssueLine As OblaTec.BW2Browser.BusinessObjects.BusinessItem
                Dim itemSalesLine As BusinessItem
                Try
                    itemGoodsIssueLine = OpenItem(lineID, BusinessItem.OpenStyle.Normal)
                    ' The line is created through the document itself, so it belongs to this goods
                    ' issue from the start.
                    itemSalesLine = CType(bGood, DocumentBase).CreateDocumentItem()

                    itemSalesLine.Properties("SalesDocumentItem_ProductVariant_ID").ManagedValue = CLng(itemGoodsIssueLine.Properties("WarehousePlaceItem_ProductVariant_ID").Value)
                    itemSalesLine.Properties("SalesDocumentItem_Quantity").ManagedValue = CDec(itemGoodsIssueLine.Properties("WarehousePlaceItem_Quantity").Value)
                    ' The header is only queued in the script here, so it is referenced through a
                    ' ResolveID built from its UniqueId rather than through a stored ID.
                    itemSalesLine.Properties("SalesDocumentItem_SalesDocument_ID").ManagedValue = New BusinessObjects.ResolveID(bGood.UniqueId)
                    itemSalesLine.Properties("SalesDocumentItem_Warehouse_ID").ManagedValue = CLng(itemGoodsIssueLine.Properties("WarehousePlaceItem_Warehouse_ID").Value)
                    itemSalesLine.SaveAndCloseToDBScript(dbs)

                    ' Links the stock item to its new sales line through the same deferred
                    ' ResolveID, stamps today as its out date and sets the status looked up above.
                    itemGoodsIssueLine.Properties("WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID").ManagedValue = New BusinessObjects.ResolveID(itemSalesLine.UniqueId)
                    itemGoodsIssueLine.Properties("WarehousePlaceItem_DateOut").ManagedValue = Date.Today
                    itemGoodsIssueLine.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = statusProduced
                    itemGoodsIssueLine.SaveAndCloseToDBScript(dbs)

                Catch ex As Exception
                    ' On failure both items opened in this pass are closed if still open, then the
                    ' exception goes back to the caller so the whole command is abandoned.
                    If itemGoodsIssueLine IsNot Nothing AndAlso Not itemGoodsIssueLine.IsClosed Then
                        itemGoodsIssueLine.Close()
                    End If
                    If itemSalesLine IsNot Nothing AndAlso Not itemSalesLine.IsClosed Then
                        itemSalesLine.Close()
                    End If
                    Throw ex
                End Try
            Next

            ' The header is returned unclosed; both callers queue CloseToDBScript themselves.
            Return bGood

        End Function
#End Region

#Region "Disassemble BOM instance"
        ''' <summary>
        ''' Presents one selected warehouse row as a receivable order whose lines are the components
        ''' of its bill of materials. Most header values are read from that row each time they are
        ''' requested, not cached.
        ''' </summary>
        Private Class DisassembledBom
            Inherits ReceiveOnWarehouse.Order

            ''' <summary>
            ''' The grid's table and the row index are kept rather than copied values, so the row
            ''' must not change while this object is in use.
            ''' </summary>
            Private tbWarehouseLines As Table
            Private lineIndex As Integer

            ''' <summary>
            ''' Stores only the source row; no lines exist until Initialize is called.
            ''' </summary>
            Public Sub New(ByVal tbWarehouseLines As Table, ByVal index As Integer)
                Me.tbWarehouseLines = tbWarehouseLines
                Me.lineIndex = index

            End Sub

            ''' <summary>
            ''' Loads the components and three candidate prices per component in one round trip,
            ''' lets the user pick prices, then fills _lines. It throws when no components are found
            ''' or the dialog is cancelled.
            ''' </summary>
            Public Sub Initialize()
                Me._lines = New List(Of Line)
                ' Read from the product variant column, but used below as the parent product in
                ' the BOM filter.
                Dim productId As Long = tbWarehouseLines.GetValue(lineIndex, "WarehousePlaceItem_ProductVariant_ID")
                Dim quantity As Decimal = tbWarehouseLines.GetValue(lineIndex, "WarehousePlaceItem_Quantity")

                ' Query 0: one row per component, with the flags DisassembledLine reads later and
                ' the stored average purchase price with its currency; the LEFT JOIN keeps
                ' components that have no price calculation.
                Dim sqlstrTemplate As String = "SELECT BillOfMaterialItem_Product_ID, BillOfMaterialItem_ProductVariant_ID"
                sqlstrTemplate &= ", BillOfMaterialItem_Quantity, BillOfMaterialItem_Unit_ID"
                sqlstrTemplate &= ", ProductVariant_WarehousePlaceManaged, ProductVariant_RequireChargeNumbers"
                sqlstrTemplate &= ", ProductVariant_RequireSerialNumbers, ProductVariant_RequiresIncomingControl, ProductVariant_WarehouseManaged"
                sqlstrTemplate &= ", ProductVariantCalculatedPrice_AveragePurchasePrice, InventoryPriceCalculation_Currency_ID, InventoryPriceCalculation_Company_ID"
                sqlstrTemplate &= " FROM twofBillOfMaterialsItems "
                sqlstrTemplate &= " JOIN terpProductsVariants ON ProductVariant_ID = BillOfMaterialItem_ProductVariant_ID"
                sqlstrTemplate &= " JOIN twofProductsVariantsCalculatedPrices ON ProductVariantCalculatedPrice_ID = ProductVariant_ID"
                sqlstrTemplate &= " LEFT JOIN twofInventoryPriceCalculations ON ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = InventoryPriceCalculation_ID"
                sqlstrTemplate &= " WHERE BillOfMaterialItem_Parent_Product_ID = " & productId

                ' Array of three slots, indexes 0 to 2, matching the three queries sent together
                ' below.
                Dim sqlstrs(2) As String
                sqlstrs(0) = sqlstrTemplate

                Dim PurchaseReference As Long = Portal.CurrentInstance.GetItemIDbyGUID("d2fd71e9-0b3c-4034-be4f-813c62e54ca8")
                Dim PurchaseDocumentLineBO As Long = Portal.CurrentInstance.GetItemIDbyGUID("0fb786a4-8f12-4287-b413-9b0b65c2b669")

                ' Query 1: the most recent purchase price per component variant, limited to
                ' purchase documents of the given business object types, the given edit status and
                ' the same company.
                sqlstrTemplate = "WITH StockItemArrivals AS ("
                sqlstrTemplate &= "SELECT PurchaseDocumentItem_Prize, PurchaseDocument_Currency_ID, PurchaseDocumentItem_ProductVariant_ID"
                ' ROW_NUMBER restarts for each variant, newest document first, so rn = 1 keeps
                ' exactly one row per variant.
                sqlstrTemplate &= ", ROW_NUMBER() OVER (PARTITION BY PurchaseDocumentItem_ProductVariant_ID ORDER BY PurchaseDocument_Date DESC) AS rn"
                sqlstrTemplate &= " FROM terpPurchaseDocumentsItems"
                sqlstrTemplate &= " JOIN terpPurchaseDocuments ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID"
                sqlstrTemplate &= " WHERE PurchaseDocument_BOID = " & PurchaseReference
                sqlstrTemplate &= " AND PurchaseDocumentItem_BOID = " & PurchaseDocumentLineBO
                sqlstrTemplate &= " AND PurchaseDocumentItem_ProductVariant_ID IN (SELECT BillOfMaterialItem_ProductVariant_ID FROM twofBillOfMaterialsItems WHERE BillOfMaterialItem_Parent_Product_ID = " & productId & ")"
                sqlstrTemplate &= " AND PurchaseDocument_Edit_Status_Dimension_ID = " & Portal.CurrentInstance.GetItemIDbyGUID("189adb83-40e4-4860-a22f-0a1de4671d56")
                ' CompanyId and CurrencyId here are this class's properties, read from the source
                ' row.
                sqlstrTemplate &= " AND PurchaseDocument_Company_ID = " & CompanyId
                sqlstrTemplate &= ")"
                sqlstrTemplate &= " SELECT PurchaseDocumentItem_ProductVariant_ID, PurchaseDocumentItem_Prize, PurchaseDocument_Currency_ID FROM StockItemArrivals"
                sqlstrTemplate &= " WHERE rn = 1"
                sqlstrs(1) = sqlstrTemplate

                ' Query 2: the best discount price per component in the order currency, valid
                ' today.
                Dim dStr As String = BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)
                sqlstrTemplate = "WITH LinesToDisassmble AS ("
                sqlstrTemplate &= "SELECT BillOfMaterialItem_ProductVariant_ID, BillOfMaterialItem_Quantity FROM twofBillOfMaterialsItems WHERE BillOfMaterialItem_Parent_Product_ID = " & productId
                sqlstrTemplate &= "),"
                sqlstrTemplate &= " ProductVariantPrices AS (SELECT Discount_Discount01, Discount_Currency_ID, LinesToDisassmble.BillOfMaterialItem_ProductVariant_ID"
                ' The highest Discount01 per variant wins: with entries of 8 and 9.5, the row with
                ' 9.5 gets rn = 1.
                sqlstrTemplate &= ", ROW_NUMBER() OVER (PARTITION BY Discount_ProductVariant_ID ORDER BY Discount_Discount01 DESC) AS rn"
                sqlstrTemplate &= " FROM terpDiscounts "
                sqlstrTemplate &= " JOIN LinesToDisassmble ON LinesToDisassmble.BillOfMaterialItem_ProductVariant_ID = Discount_ProductVariant_ID"
                sqlstrTemplate &= " WHERE Discount_BOID = " & Portal.CurrentInstance.GetItemIDbyGUID("f33c83ff-4218-4988-986a-baaecdd92755")
                sqlstrTemplate &= " AND Discount_Discount01 <> 0"
                sqlstrTemplate &= " AND Discount_Currency_ID = " & CurrencyId
                ' A discount applies only when its minimum quantity does not exceed the
                ' component's BOM quantity; a BOM quantity of 2 allows tiers 1 and 2 but not 5.
                sqlstrTemplate &= " AND Discount_Quantity <= LinesToDisassmble.BillOfMaterialItem_Quantity"
                ' A missing ValidFrom or ValidUntil is replaced by today, so an open bound never
                ' excludes the row.
                sqlstrTemplate &= " AND " & dStr & " BETWEEN COALESCE(Discount_ValidFrom, " & dStr & ") AND COALESCE(Discount_ValidUntil, " & dStr & ")"
                sqlstrTemplate &= ")"
                sqlstrTemplate &= " SELECT Discount_Discount01, Discount_Currency_ID, BillOfMaterialItem_ProductVariant_ID FROM ProductVariantPrices"
                sqlstrTemplate &= " WHERE rn = 1"
                sqlstrs(2) = sqlstrTemplate

                ' The tables come back in the order of sqlstrs, which the indexes 0, 1 and 2 below
                ' depend on.
                Dim tbs As Table() = Portal.CurrentInstance.GetTablesNoCacheUpdate(sqlstrs)

                Dim tbBom As Table = tbs(0)
                ' Without components there is nothing to receive, so the command stops here.
                If tbBom Is Nothing OrElse tbBom.RowCount = 0 Then
                    Throw New Exception("BOM definition not found")
                End If

                ' A dialog item that lists the three prices per component; it is given the order
                ' currency before any line is added.
                Dim itemArrivalPrice As WarehouseArrivalPriceSelection = Portal.CurrentInstance.CreateItem("04f27e79-fc93-465e-9f3a-93a45e796e57", False)
                itemArrivalPrice.SetCurrency(CurrencyId)
                ' Line numbers are i + 1, the same key later passed to GetEffectivePrice and
                ' returned by DisassembledLine.NodeOrder.
                For i As Integer = 0 To tbBom.RowCount - 1
                    Dim bomProductId As Long = tbBom.GetValue(i, "BillOfMaterialItem_Product_ID")
                    Dim bomProductVariantId As Long = tbBom.GetValue(i, "BillOfMaterialItem_ProductVariant_ID")

                    Dim averagePurchasePrice As Decimal = 0D
                    Dim arrivalPrice As Decimal = 0D
                    Dim discount As Decimal = 0D

                    'init average purchase price
                    averagePurchasePrice = tbBom.GetValue(i, "ProductVariantCalculatedPrice_AveragePurchasePrice")
                    ' Only positive prices are converted. For example, a price of 10 stored in
                    ' another currency is converted to the company currency; a price of zero stays
                    ' zero.
                    If averagePurchasePrice > 0D Then
                        Dim priceCurrencyId As Long = tbBom.GetValue(i, "InventoryPriceCalculation_Currency_ID")
                        If priceCurrencyId <> CurrencyId Then
                            averagePurchasePrice = Nortavex.Business.CurrencyCalculatorFactory.Instance.Change(averagePurchasePrice, priceCurrencyId, CurrencyId, CompanyId)
                        End If
                    End If

                    'init arrival price
                    Dim rowIndex As Integer = tbs(1).GetRowIndex(bomProductVariantId, "PurchaseDocumentItem_ProductVariant_ID")
                    ' A component with no purchase row or no discount row keeps 0 for that price.
                    If rowIndex >= 0 Then
                        arrivalPrice = tbs(1).GetValue(rowIndex, "PurchaseDocumentItem_Prize")
                        If arrivalPrice > 0D Then
                            Dim priceCurrencyId As Long = tbs(1).GetValue(rowIndex, "PurchaseDocument_Currency_ID")
                            If priceCurrencyId <> CurrencyId Then
                                arrivalPrice = Nortavex.Business.CurrencyCalculatorFactory.Instance.Change(arrivalPrice, priceCurrencyId, CurrencyId, CompanyId)
                            End If
                        End If
                    End If

                    'init discount
                    rowIndex = tbs(2).GetRowIndex(bomProductVariantId, "BillOfMaterialItem_ProductVariant_ID")
                    If rowIndex >= 0 Then
                        discount = tbs(2).GetValue(rowIndex, "Discount_Discount01")
                        If discount > 0D Then
                            Dim discountCurrencyId As Long = tbs(2).GetValue(rowIndex, "Discount_Currency_ID")
                            If discountCurrencyId <> CurrencyId Then
                                discount = Nortavex.Business.CurrencyCalculatorFactory.Instance.Change(discount, discountCurrencyId, CurrencyId, CompanyId)
                            End If
                        End If
                    End If

                    ' Each line carries all three prices; the user's choice is read back after the
                    ' dialog.
                    itemArrivalPrice.AddLine(i + 1, bomProductId, bomProductVariantId, averagePurchasePrice, arrivalPrice, discount)
                Next

                ' Cancelling throws BW2CancelledByUserException, which DisassembleBomInstance
                ' catches before anything is executed.
                If itemArrivalPrice.ShowDialog() <> BusinessItem.BW2DialogResult.Ok Then
                    Throw New BW2CancelledByUserException("Cancelled")
                Else
                    ' Lines are built in the same row order and with the same 1-based key used for
                    ' the dialog.
                    For i As Integer = 0 To tbBom.RowCount - 1
                        Dim line As DisassembledLine = New DisassembledLine(tbBom, i, Me)
                        ' The effective price is whatever the dialog settled on for line i + 1.
                        line.SetPrice(itemArrivalPrice.GetEffectivePrice(i + 1))
                        Me._lines.Add(line)
                    Next
                End If
            End Sub

            ''' <summary>
            ''' No contact is tied to a disassembly, so 0 is returned.
            ''' </summary>
            Public Overrides ReadOnly Property AccountContactId As Long
                Get
                    Return 0
                End Get
            End Property

            ''' <summary>
            ''' Same lookup as the goods issue header: the company's account from the cache.
            ''' </summary>
            Public Overrides ReadOnly Property AccountId As Long
                Get
                    Return Portal.CurrentInstance.Cache.GetItemID(CompanyId, "[{Company_Account_ID}]")
                End Get
            End Property

            ''' <summary>
            ''' Read from the source row on every access.
            ''' </summary>
            Public Overrides ReadOnly Property CompanyId As Long
                Get
                    Return tbWarehouseLines.GetValue(lineIndex, "WarehousePlaceItem_Company_ID")
                End Get
            End Property

            Public Overrides ReadOnly Property CompanySiteId As Long
                Get
                    Return tbWarehouseLines.GetValue(lineIndex, "WarehousePlaceItem_CompanySite_ID")
                End Get
            End Property

            ''' <summary>
            ''' Always the company's currency; all prices in Initialize are converted into it.
            ''' </summary>
            Public Overrides ReadOnly Property CurrencyId As Long
                Get
                    Return Nortavex.Business.CurrencyCalculatorFactory.Instance.GetCompanyCurrency(CompanyId).Id
                End Get
            End Property

            ''' <summary>
            ''' Left empty on purpose: no order record exists that needs updating.
            ''' </summary>
            Public Overrides Sub Update(ByVal dbs As DBScript)
                'Nothing to do just now
            End Sub

            Public Overrides ReadOnly Property WarehouseId As Long
                Get
                    Return tbWarehouseLines.GetValue(lineIndex, "WarehousePlaceItem_Warehouse_ID")
                End Get
            End Property

            ''' <summary>
            ''' The stock quantity being disassembled; DisassembledLine multiplies each component
            ''' quantity by it.
            ''' </summary>
            Public ReadOnly Property Quantity As Decimal
                Get
                    Return tbWarehouseLines.GetValue(lineIndex, "WarehousePlaceItem_Quantity")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' One component of a disassembled BOM, read from row lineIndex of the BOM table loaded in
        ''' Initialize. It is not backed by a stored order line.
        ''' </summary>
        Private Class DisassembledLine
            Inherits Line

            Private tbBomLines As Table
            Private lineIndex As Integer
            ''' <summary>
            ''' The owning order provides the multiplier for Quantity.
            ''' </summary>
            Private order As DisassembledBom
            ''' <summary>
            ''' Stays 0 until SetPrice is called from Initialize.
            ''' </summary>
            Private m_Price As Decimal

            Public Sub New(ByVal tbBomLines As Table, ByVal index As Integer, ByVal order As DisassembledBom)
                Me.tbBomLines = tbBomLines
                Me.lineIndex = index
                Me.order = order
            End Sub

            ''' <summary>
            ''' Nothing means no order line column to reference; Id returns 0 for the same reason.
            ''' </summary>
            Public Overrides ReadOnly Property ArrivalItemRefOrderLineColumnName As String
                Get
                    Return Nothing
                End Get
            End Property

            Public Overrides ReadOnly Property Id As Long
                Get
                    Return 0
                End Get
            End Property

            ''' <summary>
            ''' 1-based, matching the keys used with the price dialog.
            ''' </summary>
            Public Overrides ReadOnly Property NodeOrder As Decimal
                Get
                    Return lineIndex + 1
                End Get
            End Property

            Public Overrides ReadOnly Property Price As Decimal
                Get
                    Return m_Price
                End Get
            End Property

            ''' <summary>
            ''' Takes an Object and converts it to Decimal on assignment, so a value that cannot be
            ''' converted fails here.
            ''' </summary>
            Public Sub SetPrice(ByVal value As Object)
                m_Price = value
            End Sub

            Public Overrides ReadOnly Property ProductHasSerialNumbers As Boolean
                Get
                    Return tbBomLines.GetValue(lineIndex, "ProductVariant_RequireSerialNumbers")
                End Get
            End Property

            Public Overrides ReadOnly Property ProductId As Long
                Get
                    Return tbBomLines.GetValue(lineIndex, "BillOfMaterialItem_Product_ID")
                End Get
            End Property

            ''' <summary>
            ''' True when any of the four variant flags is set: place-managed, charge numbers,
            ''' serial numbers or incoming control.
            ''' </summary>
            Public Overrides ReadOnly Property ProductRequiresControlByReceiving As Boolean
                Get
                    Return CBool(tbBomLines.GetValue(lineIndex, "ProductVariant_WarehousePlaceManaged")) _
                        OrElse CBool(tbBomLines.GetValue(lineIndex, "ProductVariant_RequireChargeNumbers")) _
                        OrElse CBool(tbBomLines.GetValue(lineIndex, "ProductVariant_RequireSerialNumbers")) _
                        OrElse CBool(tbBomLines.GetValue(lineIndex, "ProductVariant_RequiresIncomingControl"))
                End Get
            End Property

            Public Overrides ReadOnly Property ProductVariantId As Long
                Get
                    Return tbBomLines.GetValue(lineIndex, "BillOfMaterialItem_ProductVariant_ID")
                End Get
            End Property

            ''' <summary>
            ''' Component quantity per unit times the disassembled stock quantity: 2 per unit with 3
            ''' in stock gives 6.
            ''' </summary>
            Public Overrides ReadOnly Property Quantity As Decimal
                Get
                    Return CDec(tbBomLines.GetValue(lineIndex, "BillOfMaterialItem_Quantity")) * order.Quantity
                End Get
            End Property

            Public Overrides ReadOnly Property CancelledQuantity As Decimal
                Get
                    Return 0D
                End Get
            End Property

            Public Overrides ReadOnly Property WarehouseItemRefOrderLineColumnName As String
                Get
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Components whose variant is not warehouse-managed are treated as drop shipments.
            ''' </summary>
            Public Overrides ReadOnly Property DropShipment As Boolean
                Get
                    Return Not CBool(tbBomLines.GetValue(lineIndex, "ProductVariant_WarehouseManaged"))
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Either returns reserved components to stock or receives the BOM's components as new
        ''' stock, then issues the selected rows. Only a user cancel is caught, and it leaves no
        ''' trace because Execute is never reached.
        ''' </summary>
        Private Sub DisassembleBomInstance()
            Try
                ' Every step below shares this one transaction.
                Using dbs As DBScript = Portal.CreateDBScript
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    Dim tgSearchResult As TreeGrid = Host.Control("TreeGridSearchResult")
                    Dim tbSearchResult As Table = tgSearchResult.InnerTable

                    '1. Get Lines the user has selected
                    Dim rowIndex As Integer = tbSearchResult.GetRowIndex(tgSearchResult.SelectedItemID, tgSearchResult.IDColumn)
                    ' Finds warehouse items reserved by lines of the assembling document that
                    ' ordered the focused item.
                    Dim stmt As String = "SELECT WarehousePlaceItem_ID"
                    stmt &= " FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_ReservedBy_AssemblingDocumentItem_ID IN ("
                    stmt &= "SELECT AssemblingDocumentItem_ID FROM twofAssemblingDocumentsItems"
                    stmt &= " WHERE AssemblingDocumentItem_AssemblingDocument_ID = "
                    stmt &= "(SELECT WarehousePlaceItem_Order_AssemblingDocument_ID FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_ID = "
                    stmt &= CLng(tbSearchResult.GetValue(rowIndex, "WarehousePlaceItem_ID")) & "))"

                    Dim tbAssembledLines As Table = Portal.GetTableNoCacheUpdate(stmt)
                    ' If reserved components exist, they are put back in stock; otherwise the
                    ' components are received through a DisassembledBom.
                    If tbAssembledLines IsNot Nothing AndAlso tbAssembledLines.RowCount > 0 Then
                        For i As Integer = 0 To tbAssembledLines.RowCount - 1
                            ' Column 0 is WarehousePlaceItem_ID, the only column selected.
                            Dim line As BusinessItem = Portal.OpenItem(CLng(tbAssembledLines.GetValue(i, 0)))
                            ' Clears the goods issue link and resets the out date to
                            ' Date.MinValue.
                            line.Properties("WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID").Value = 0
                            line.Properties("WarehousePlaceItem_DateOut").ManagedValue = Date.MinValue
                            line.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = "a5ae5899-5495-4934-9618-51565742b1b8" 'On stock
                            line.SaveAndCloseToDBScript(dbs)
                        Next
                    Else
                        'DisassembleBom
                        Dim bom As New DisassembledBom(tbSearchResult, rowIndex)
                        ' May show the price dialog; a cancel ends the command here.
                        bom.Initialize()
                        ' The arrival number is resolved from the company's automatic arrival
                        ' counter, filtered by company ID.
                        Dim arrivalNumber As New BusinessObjects.ResolveAutoNumber("tbw2Numbers", "Number_Next", "Number_Filter='PurchaseDocument_Number_AutomaticArrival' AND Number_Item_ID=" & bom.CompanyId)
                        ' Hands the order, the number resolver, today's date and a text to
                        ' BookOrderOnStock, together with the shared script.
                        BookOrderOnStock(dbs, bom, arrivalNumber, Date.Today, "Disassembling a bom instance")
                    End If

                    '2. Create good issue
                    Dim itemGoodsIssue As BusinessItem = CreateGoodsIssueToDBScript(dbs)
                    ' The goods issue is built from the grid selection exactly as the standalone
                    ' command does.
                    itemGoodsIssue.CloseToDBScript(dbs)

                    '3. Close bom instance
                    stmt = "UPDATE terpSalesDocuments SET SalesDocument_Edit_Status_Dimension_ID = " & DocumentEditStatus.ID.Closed
                    ' The target row is named by its resolver string because the goods issue is
                    ' only queued in this script; both its edit status and document status are set
                    ' to Closed.
                    stmt &= ", SalesDocument_Status_Dimension_ID = " & DocumentBase.DocumentStatus.ID.Closed
                    stmt &= " WHERE SalesDocument_ID = " & BusinessObjects.ResolveID.GetResolverString(dbs, itemGoodsIssue.GUID)
                    dbs.AddSQL(stmt)

                    ' Runs the reversals or the arrival, the goods issue and the status update as
                    ' one transaction.
                    dbs.Execute()
                End Using

            Catch ex As BW2CancelledByUserException

            End Try

        End Sub
#End Region

        ''' <summary>
        ''' Counts selected rows, checks that they share one warehouse and that every selected
        ''' product belongs to one business object type, then sets the enabled state of both
        ''' commands.
        ''' </summary>
        Private Sub UpdateMenuItems()
            Dim selectedItemCount As Integer = 0
            Dim differentWarehouseFoundInSelection = False
            Dim warehouseId As Long = 0
            ' Once a row fails the check, later rows skip the cache lookup and the value stays
            ' False.
            Dim allProductsInSelectionAreBomMaster As Object = True
            Dim tbSearchResult As Table = CType(Host.Control("TreeGridSearchResult"), TreeGrid).InnerTable
            For i As Integer = 0 To tbSearchResult.RowCount - 1
                If tbSearchResult.Rows(i).Selected = True Then
                    selectedItemCount += 1

                    ' The first selected row sets the reference warehouse, and each later row is
                    ' compared with it.
                    If warehouseId = 0 Then
                        warehouseId = tbSearchResult.GetValue(i, "WarehousePlaceItem_Warehouse_ID")
                    ElseIf warehouseId = CLng(tbSearchResult.GetValue(i, "WarehousePlaceItem_Warehouse_ID")) Then
                        'ok
                        'the validation of product availability is done when the goods issue is created
                    Else
                        'different warehouse
                        differentWarehouseFoundInSelection = True
                        ' Stops at the first mismatch, because one is enough to disable both
                        ' commands.
                        Exit For
                    End If

                    If allProductsInSelectionAreBomMaster Then
                        Dim productId As Long = tbSearchResult.GetValue(i, "WarehousePlaceItem_Product_ID")
                        ' The product's business object GUID, read from the cache, must equal this
                        ' fixed GUID.
                        allProductsInSelectionAreBomMaster = Portal.Cache.GetItemBOGUID(productId) = "6547eb1b-205a-4049-bed4-16413fe25f28"
                    End If
                End If
            Next

            ' Example: two selected rows in warehouses 5 and 7 disable both commands; both rows in
            ' 5 enable the goods issue.
            If selectedItemCount = 0 OrElse differentWarehouseFoundInSelection Then
                Menus("CreateGoodsIssue").Enabled = False
                Menus("DisassembleBomInstance").Enabled = False
            Else
                Menus("CreateGoodsIssue").Enabled = True
                ' Disassembly additionally needs every checked product to pass the GUID test.
                Menus("DisassembleBomInstance").Enabled = allProductsInSelectionAreBomMaster
            End If
        End Sub

#Region "IMenuProvider"
        ''' <summary>
        ''' Set in OnLayoutComplete; GetMenus and GetSupportedMenuKeys use it, so neither may run
        ''' before layout completes.
        ''' </summary>
        Dim WithEvents m_TGMenuProvider As TreeGridMenuProvider
        ''' <summary>
        ''' Returns Me, so the host uses the merged menus below instead of the grid's alone.
        ''' </summary>
        Public Overrides Function GetMenuProvider() As IMenuProvider
            Return Me
        End Function

        ''' <summary>
        ''' Forwards the grid provider's change notice as this class's own event, so listeners
        ''' refresh the merged menu.
        ''' </summary>
        Private Sub m_TGMenuProvider_MenuChanged(ByVal sender As Object, ByVal args As System.EventArgs) Handles m_TGMenuProvider.MenuChanged
            RaiseEvent MenuChanged(Me, args)
        End Sub

        ''' <summary>
        ''' The grid's items come first, followed by the two commands after their enabled state has
        ''' been refreshed.
        ''' </summary>
        Public Function GetMenus() As System.Collections.Generic.IEnumerable(Of Tools.MenuItem) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetMenus
            Dim l As New List(Of MenuItem)
            l.AddRange(m_TGMenuProvider.GetMenus())

            ' Called here too, so the states are current even if no context menu event came first.
            UpdateMenuItems()

            l.AddRange(New MenuItem() {
                Menus("CreateGoodsIssue"),
                Menus("DisassembleBomInstance")
            })

            Return l
        End Function

        Public Event MenuChanged(ByVal sender As Object, ByVal args As System.EventArgs) Implements OblaTec.BW2Browser.Controls.IMenuProvider.MenuChanged
        ''' <summary>
        ''' Must list the same two keys as GetMenus, after the grid's own keys.
        ''' </summary>
        Public Function GetSupportedMenuKeys() As System.Collections.Generic.IEnumerable(Of String) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetSupportedMenuKeys
            Dim l As New List(Of String)
            l.AddRange(m_TGMenuProvider.GetSupportedMenuKeys())
            l.AddRange(New String() {
                "CreateGoodsIssue",
                "DisassembleBomInstance"
            })

            Return l
        End Function

        ''' <summary>
        ''' Identifies the owning business object by the GUID of this screen's BusinessObject.
        ''' </summary>
        Public Function GetOwnerBusinessObjectGuid() As String Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetOwnerBusinessObjectGuid
            Return BusinessObject.GUID
        End Function
#End Region
    End Class
End Namespace
