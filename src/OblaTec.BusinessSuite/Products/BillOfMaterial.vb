' Shows a bill of materials as a product variant form whose component lines sit in a tree grid,
' and adds actions to delete lines, forecast stock per component, roll up the purchase price,
' generate an assembling order and test whether a quantity can be packed. OnCreate registers the
' Runtime_StructureCanBeChanged flag and menus, OnLayout binds the grid, and SetReadOnly clears
' the flag for read-only or already used items. Selection, menu-enable and drag handlers then
' consult that flag and each row's IsActive value. LoadData refills the grid on every refresh, and
' the stock and packing routines read that grid table rather than querying again.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Extensions
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.Controls
Imports OblaTec.Shared

Namespace Products
''' <summary>
''' ID is used as the parent product variant in the component queries, as the BillOfMaterial_ID of
''' the item's own price calculation and as the root key of the packing check.
''' </summary>
Public Class BillOfMaterial
    Inherits ProductProductvariant

    'Buttons
    Private Const DeleteActionKey As String = "DeleteBomItem"

    'NameOfControls
    Private Const TGBomLinesControlName As String = "TGBomLines"

    'Special for OnStock Quantity
    Private Const CalculateAvailableStockQuantityActionKey As String = "CalculateAvailableStockQuantity"
    'Columns
    Private Const OpenEndForecastedQuantityColumnName As String = "OpenEndForecastedQuantity"

    ''' <summary>
    ''' Declared WithEvents so the DataRefreshed and SelectionChanged handlers attach when OnLayout
    ''' assigns it; it is Nothing before OnLayout runs.
    ''' </summary>
    Private WithEvents tgBomLines As BW2Browser.Controls.TreeGrid

    Protected Overrides Sub OnCreate()
        ' The flag starts True for every form; only SetReadOnly sets it False, and the toolbar,
        ' menu-enable and delete logic read it.
        Me.Properties.Add("Runtime_StructureCanBeChanged", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean).Value = True
        MyBase.OnCreate()

        ' Starts disabled; UpdateGridToolbar enables it once the selection holds only active rows
        ' and the structure may change.
        Me.Menus.Add(DeleteActionKey, "GridDeleteItem", "delete", "TTTGridDeleteItem").Enabled = False
        Me.Menus.Add(CalculateAvailableStockQuantityActionKey, CalculateAvailableStockQuantityActionKey, "GenCalculator", "")
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Me.tgBomLines = Me.Host.Control(TGBomLinesControlName)
        tgBomLines.UpdateParent = False
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' A negative position means the item is not on the toolbar yet, so repeated OnFillToolBar
        ' calls do not insert it twice.
        If tgBomLines.ToolBar.GetPosition(Menus(DeleteActionKey), False) < 0 Then
            Dim refItem As BW2Browser.Tools.MenuItem = tgBomLines.ToolBar("OpenItem")
            ' Places the delete button directly after the grid's OpenItem button.
            Dim Index As Integer = tgBomLines.ToolBar.GetPosition(refItem, False) + 1
            tgBomLines.ToolBar.AddAtPosition(Menus(DeleteActionKey), Index, False, 0)

        End If
        If tgBomLines.ToolBar.GetPosition(Menus(CalculateAvailableStockQuantityActionKey), False) < 0 Then
            ' The calculate button gets a toolbar cell of its own rather than sharing the edit
            ' buttons' cell.
            Dim CellSystem As Integer = tgBomLines.ToolBar.AddCell()
            tgBomLines.ToolBar.Add(Menus(CalculateAvailableStockQuantityActionKey), True, CellSystem)
        End If

    End Sub

    Private Sub LoadData(ByVal sender As BW2Browser.Controls.TreeGrid) Handles tgBomLines.DataRefreshed
        ' The flag makes nested DataRefreshed notifications during the rebuild return at once; the
        ' Finally block clears it even if the query or a conversion throws.
        If tgBomLines.IgnoreRefresh = True Then Exit Sub
        Try
            tgBomLines.IgnoreRefresh = True

            ' Rows loaded by the grid itself are discarded and replaced by the rows of the
            ' hierarchy query below.
            tgBomLines.InnerTable.DeleteAllRows()


            ' The column is created in both the inner table and the grid only once, so later
            ' refreshes reuse it.
            If tgBomLines.Columns.Exists(OpenEndForecastedQuantityColumnName) = False Then
                tgBomLines.InnerTable.Columns.Add(OpenEndForecastedQuantityColumnName, OblaTec.BW2Global.DataTypeEnum.tDouble)
                tgBomLines.Columns.Add(OpenEndForecastedQuantityColumnName, "", "Medium", "Stock_QuantityTotal", False, True, True)
                ' The three sections print positives normally, negatives without a minus sign and
                ' zero as an empty cell; 1234.5 shows as "1,234.5" and 0 shows blank.
                tgBomLines.Columns(OpenEndForecastedQuantityColumnName).ValueFormat = "#,##0.##;#,##0.##;#"
            End If

            Dim sSQL As String = ReplaceSQL("[{SQLTemplate.BillOfMaterialItems.ExpandHierarchy}]")
            Dim tbl As BW2Browser.Tools.Table = Portal.GetTableNoCacheUpdate(sSQL)

            If tbl IsNot Nothing AndAlso tbl.RowCount > 0 Then
                ' All rows are added in one call and then filled by index, so grid row i mirrors
                ' query row i.
                sender.InnerTable.Rows.Add(tbl.RowCount)
                For i As Integer = 0 To tbl.RowCount - 1
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_ID", tbl.GetValue(i, "BillOfMaterialItem_ID"))
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_BOID", tbl.GetValue(i, "BillOfMaterialItem_BOID"))
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_Parent_ID", tbl.GetValue(i, "BillOfMaterialItem_Parent_ID"))
                    ' The target column is filled from the query's Product_ID column, not from a
                    ' column of the same name.
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_Product_ID", tbl.GetValue(i, "Product_ID"))
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_ProductVariant_ID", tbl.GetValue(i, "BillOfMaterialItem_ProductVariant_ID"))
                    sender.InnerTable.SetValue(i, "Product_Unit_ID", tbl.GetValue(i, "Product_Unit_ID"))
                    sender.InnerTable.SetValue(i, "ProductVariant_ProcurementTime", tbl.GetValue(i, "ProductVariant_ProcurementTime"))
                    sender.InnerTable.SetValue(i, "ProductVariantCalculatedPrice_AveragePurchasePrice", tbl.GetValue(i, "ProductVariantCalculatedPrice_AveragePurchasePrice"))
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_Quantity", tbl.GetValue(i, "BillOfMaterialItem_Quantity"))
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_NodeOrder", tbl.GetValue(i, "BillOfMaterialItem_NodeOrder"))
                    ' Only lines whose parent line ID is 0 count as active; a row with parent 57
                    ' is a line inside a nested bill of materials and cannot be deleted, dragged
                    ' or used as a drop target.
                    sender.InnerTable.SetValue(i, "IsActive", CLng(tbl.GetValue(i, "BillOfMaterialItem_Parent_ID")) = 0)
                    sender.InnerTable.SetValue(i, "BillOfMaterialItem_Parent_ProductVariant_ID", tbl.GetValue(i, "BillOfMaterialItem_Parent_ProductVariant_ID"))
                    ' Reset to 0, which the column format shows as blank until
                    ' CalculateAvailableStockQuantity fills it.
                    sender.InnerTable.SetValue(i, OpenEndForecastedQuantityColumnName, 0)
                Next i
            End If
            tgBomLines.RefreshDataLocal()
        Finally
            tgBomLines.IgnoreRefresh = False
        End Try
    End Sub

    ''' <summary>
    ''' Enables delete and OpenItem only when the structure may change and every selected row is
    ''' active; with nothing selected the loop does not run, so both follow the flag alone.
    ''' </summary>
    Private Sub UpdateGridToolbar(ByVal sender As BW2Browser.Forms.Control) Handles tgBomLines.SelectionChanged
        Dim selItmIDs() As Long = tgBomLines.GetSelectedIDs
        Dim onlyRowNotActiveSelected As Boolean = False

        For Each selId As Integer In selItmIDs
            ' Row lookup uses the BillOfMaterialItem_ID column, which LoadData filled from the
            ' query.
            Dim selRowIndex = tgBomLines.InnerTable.GetRowIndex(selId, "BillOfMaterialItem_ID")
            Dim row = CBool(tgBomLines.InnerTable.GetValue(selRowIndex, "IsActive"))
            If Not row Then
                onlyRowNotActiveSelected = True
                Exit For
            End If
        Next

        Menus(DeleteActionKey).Enabled = CBool(Properties("Runtime_StructureCanBeChanged").Value) AndAlso onlyRowNotActiveSelected = False
        tgBomLines.ToolBar("OpenItem").Enabled = CBool(Properties("Runtime_StructureCanBeChanged").Value) AndAlso onlyRowNotActiveSelected = False
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        ' Drag events are refused for nested rows: the event is marked handled with dragging or
        ' dropping disallowed, and the method returns before any further checks.
        If sender.Name = TGBomLinesControlName Then
            If e.Name = "DragDrop" Then
                Dim de As BW2Browser.Controls.TreeGrid.DragDropEvent = e

                If Not IsRowActive(de.DropTarget_ID) Then
                    de.DropAllowed = False
                    de.Handled = True
                    Exit Sub
                End If
            ElseIf e.Name = "QueryDragStart" Then
                Dim qds As BW2Browser.Controls.TreeGrid.QueryDragStart = e
                If Not IsRowActive(qds.DragSource_ID) Then
                    qds.DragAllowed = False
                    qds.Handled = True
                    Exit Sub
                End If
            ElseIf e.Name = "DragEnter" Then
                Dim ev As BW2Browser.Controls.TreeGrid.DragEnter = e
                If Not IsRowActive(ev.DropTarget_ID) Then
                    ev.DropAllowed = False
                    ev.Handled = True
                    Exit Sub
                End If
            ElseIf TypeOf e Is BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled Then
                Dim treeGrid As BW2Browser.Controls.TreeGrid = sender
                Dim ev As BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled = e
                Call OnTgBomLinesQueryMenuItemEnabled(ev)
            ElseIf TypeOf e Is BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
                Dim treeGrid As BW2Browser.Controls.TreeGrid = sender
                Dim ev As BW2Browser.Controls.TreeGrid.OnShowPopupMenu = e

                ' The separator and calculate action are appended each time the grid's context
                ' menu is shown.
                ev.MenuBar.AddSeparator()
                ev.MenuBar.Add(Menus(CalculateAvailableStockQuantityActionKey))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The calculate action is enabled by the BillOfMaterial_AllowsAssembling property regardless
    ''' of the structure flag; any other grid menu item is forced off while the structure is locked,
    ''' and otherwise left unhandled so the grid's default decides.
    ''' </summary>
    Private Sub OnTgBomLinesQueryMenuItemEnabled(ev As BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
        If ev.Key.Equals(CalculateAvailableStockQuantityActionKey, System.StringComparison.InvariantCultureIgnoreCase) Then
            ev.Handled = True
            ev.Return = Me.Properties("BillOfMaterial_AllowsAssembling").ValueAsBoolean()
        ElseIf CBool(Properties("Runtime_StructureCanBeChanged").Value) = False Then
            ev.Handled = True
            ev.Return = False
        End If
    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        ' Uses the singular or plural prompt key by selection count and, after a Yes, deletes each
        ' selected line separately.
        If Key = DeleteActionKey Then
            Dim selItmIDs() As Long = tgBomLines.GetSelectedIDs
            Dim msg As String = "BW2ItemDeletePrompt"
            If selItmIDs.Length > 1 Then msg = "BW2ItemsDeletePrompt"

            Dim resp As BW2Browser.Forms.MessageBoxButton = Me.MsgBox(msg, "BW2ItemDeleteTitle", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo)
            If resp = BW2Browser.Forms.MessageBoxButton.Yes Then
                For Each selId As Integer In selItmIDs
                    Portal.DeleteItem(selId, Portal.GetItemIDbyGUID("3dd17269-8cfc-4d3f-91ff-63ca2a3cf7bb"))                'The GUID identifies an item of the type: BillOfMaterialItem
                Next
            End If
        End If

        If Key = CalculateAvailableStockQuantityActionKey Then
            Call CalculateAvailableStockQuantity()
        End If
    End Sub

    ''' <summary>
    ''' Relies on LoadData having stored IsActive for the row with the given BillOfMaterialItem_ID.
    ''' </summary>
    Private Function IsRowActive(bomId As Long) As Boolean
        Dim selRowIndex = tgBomLines.InnerTable.GetRowIndex(bomId, "BillOfMaterialItem_ID")
        Return CBool(tgBomLines.InnerTable.GetValue(selRowIndex, "IsActive"))
    End Function

    ''' <summary>
    ''' The company is taken directly when exactly one company is allowed for the Warehouses role,
    ''' otherwise the user picks one; the site is the first allowed site of that company, or 0 when
    ''' there is none or no company was chosen.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub GenerateAssemblingOrder()
        Try
            Dim key As Long = 0
            Dim companyId As Long = 0
            Dim companySiteId As Long = 0

            Dim tblCompany As Table = Portal.GetTable(Me.ReplaceSQL("SELECT Company_ID FROM terpCompanies WHERE ([{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}])", False, Nothing, False))
            If tblCompany.RowCount = 1 Then
                companyId = CLng(tblCompany.GetValue(0, 0))
            Else
                Dim browseButton As BW2Browser.Forms.MessageBoxButton
                companyId = Me.Browse("73282322-ad0b-4ad0-a08c-4af49deee133", "", "", "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}]", True, browseButton)
            End If

            If companyId <> 0 Then
                Dim tblCompanySite As Table = Portal.GetTable(Me.ReplaceSQL("SELECT CompanySite_ID FROM terpCompanies JOIN terpCompaniesSites ON Company_ID = CompanySite_Company_ID WHERE Company_ID = " & companyId & " AND ([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Warehouses)}])", False, Nothing, False))
                If tblCompanySite.RowCount > 0 Then
                    companySiteId = CLng(tblCompanySite.GetValue(0, 0))
                End If
            End If

            ' The generator receives the company and site even when they are 0.
            key = AssemblingDocument.GenerateAssemblingOrder(Me, 1, companyId, companySiteId)
            Dim newItem = Portal.OpenItem(key, BusinessItem.OpenStyle.Normal, Nothing)
            ' Re-evaluates the read-only state and structure lock, which counts assembling
            ' documents referring to this item, before the new order is shown.
            Me.SetReadOnly()
            newItem.Show()

        Catch ex As Exception
            Me.MsgBox(ex.Message, "Error", BW2Browser.Forms.MessageBoxStyle.Exclamation, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Builds three queries fetched in one GetTables call: direct components with their price
    ''' calculation, currency and product type; the summed component cost; and the currency of this
    ''' item's own price calculation. Checks run in order (no components, service products, missing
    ''' currency, mixed currencies, item currency mismatch) and the first failing check throws
    ''' before any property is written.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub CalculateAveragePurchasePriceFromParts()
        Dim sSQL(2) As String
        sSQL(0) = "SELECT DISTINCT ProductVariantCalculatedPrice_InventoryPriceCalculation_ID, " &
                         "InventoryPriceCalculation_Currency_ID, " &
                         "ProductVariant_BOID, " &
                         "ProductVariant_ID " &
               "FROM "
        sSQL(0) += " twofProductsVariantsCalculatedPrices " &
                      "INNER JOIN twofBillOfMaterialsItems " &
                      "ON ProductVariantCalculatedPrice_ID = BillOfMaterialItem_ProductVariant_ID "
        sSQL(0) += " INNER JOIN terpProductsVariants ON BillOfMaterialItem_ProductVariant_ID = ProductVariant_ID "
        sSQL(0) += " LEFT JOIN twofInventoryPriceCalculations " &
                          "ON ProductVariantCalculatedPrice_InventoryPriceCalculation_ID " &
                          "= InventoryPriceCalculation_ID"
        ' Only components whose parent variant is this item are read, so lines inside nested bills
        ' of materials are not included.
        sSQL(0) += " WHERE BillOfMaterialItem_Parent_ProductVariant_ID = " & CStr(ID)

        ' With the registry setting on, service and expense components are dropped from the
        ' validation rows, so the service check below cannot trigger.
        If Nortavex.Business.Constants.Products.Registry.IgnoreServiceProductsInBomPurchasePriceCalculation.Value Then
            sSQL(0) += " AND ProductVariant_BOID <> " & CStr(Nortavex.Business.Constants.Products.Objects.ServiceProduct.Id)
            sSQL(0) += " AND ProductVariant_BOID <> " & CStr(Nortavex.Business.Constants.Products.Objects.ExpenseProduct.Id)
        End If

        ' COALESCE counts a missing average price as 0; components 2 x 10.50 and 3 x no price give
        ' 21.00.
        sSQL(1) = "SELECT SUM(COALESCE(ProductVariantCalculatedPrice_AveragePurchasePrice, 0) * " &
                    "BillOfMaterialItem_Quantity) as price"
        sSQL(1) += " FROM twofProductsVariantsCalculatedPrices"
        sSQL(1) += " INNER JOIN twofBillOfMaterialsItems ON ProductVariantCalculatedPrice_ID = BillOfMaterialItem_ProductVariant_ID"
        sSQL(1) += " WHERE BillOfMaterialItem_Parent_ProductVariant_ID = " & CStr(ID)

        sSQL(2) = "SELECT DISTINCT InventoryPriceCalculation_Currency_ID FROM "
        ' Joins the item's own calculated price through BillOfMaterial_ID to read the currency it
        ' already uses.
        sSQL(2) += " twofBillOfMaterials INNER JOIN twofProductsVariantsCalculatedPrices ON BillOfMaterial_ID = ProductVariantCalculatedPrice_ID "
        sSQL(2) += " LEFT JOIN twofInventoryPriceCalculations ON ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = InventoryPriceCalculation_ID"
        sSQL(2) += " WHERE BillOfMaterial_ID = " & CStr(ID)

        Dim tbls As BW2Browser.Tools.Table() = Portal.GetTables(sSQL)

        Dim tbl As Table = tbls(0)

        ' Also reached when every component was filtered out as a service or expense product.
        If tbl.RowCount = 0 Then
            Throw New Nortavex.LocalizableException("CalculateAveragePurchasePriceNoProductsException", "Calculation of BOM price by the component prices requires BOM to have at least one component.")
        End If

        Dim badServiceProducts As New List(Of Long)
        Dim differentCurrencyProducts As New List(Of Long)
        Dim invalidPriceProducts As New List(Of Long)
        ' The first row's currency is the reference; with rows in currencies 5, 5 and 7 the third
        ' component is reported as different.
        Dim instructionCurrencyId As Long = tbl.GetValueAsInt64(0, "InventoryPriceCalculation_Currency_ID")
        For i = 0 To tbl.RowCount - 1
            Dim productVariantId As Long = tbl.GetValueAsInt64(i, "ProductVariant_ID")
            Dim productVariantBOID As Long = tbl.GetValueAsInt64(i, "ProductVariant_BOID")
            If productVariantBOID = Nortavex.Business.Constants.Products.Objects.ServiceProduct.Id OrElse productVariantBOID = Nortavex.Business.Constants.Products.Objects.ExpenseProduct.Id Then
                badServiceProducts.Add(productVariantId)
            End If
            ' A currency of 0 marks a component without a usable price calculation; this is
            ' reported before currency mismatches.
            If tbl.GetValueAsInt64(i, "InventoryPriceCalculation_Currency_ID") = 0 Then
                invalidPriceProducts.Add(productVariantId)
            End If
            If tbl.GetValueAsInt64(i, "InventoryPriceCalculation_Currency_ID") <> instructionCurrencyId Then
                differentCurrencyProducts.Add(productVariantId)
            End If
        Next
        If badServiceProducts.Any() Then
            Dim serviceEx As New Nortavex.LocalizableException("CalculateAveragePurchasePriceServiceProductException",
                "In order for the cost price of the bill of material to be determined from the items, services must be removed from the bill of material or the setting for ignoring services in the price calculation can be activated in the system settings. Problem is caused by: [{products}]")
            serviceEx.LocalizableMessage.SetString("products", String.Join(", ", badServiceProducts.Select(Function(p) Portal.Cache.GetItemTextMedium(p))))
            Throw serviceEx
        End If

        If invalidPriceProducts.Any() Then
            Dim priceEx As New Nortavex.LocalizableException("CalculateAveragePurchasePriceNoCalcsForItemsException",
                                                              "The calculation of the BOM price by the component prices requires that there are valid calculations " &
                                                              "of purchase prices for all components. Problem is caused by: [{products}]")
            priceEx.LocalizableMessage.SetString("products", String.Join(", ",
                                                                          invalidPriceProducts.Select(Function(p) Portal.Cache.GetItemTextMedium(p))))
            Throw priceEx
        End If

        If differentCurrencyProducts.Any() Then
            Dim currencyEx As New Nortavex.LocalizableException("CalculateAveragePurchasePriceDifferentCurrenciesException",
                                                                 "The calculation of the BOM price by the component prices requires that all components have valid purchase prices in the same currency." &
                                                                 "  Problem is caused by: [{products}]")
            currencyEx.LocalizableMessage.SetString("products", String.Join(", ", differentCurrencyProducts.Select(Function(p) Portal.Cache.GetItemTextMedium(p))))
            Throw currencyEx
        End If
        ' When the item has no currency yet it adopts the first component's price calculation;
        ' when its currency differs from the components' currency the error names this item
        ' itself.
        Dim lCurrencyID As Long = tbls(2).GetValue("InventoryPriceCalculation_Currency_ID")
        If lCurrencyID = 0 Then
            Me.Properties("ProductVariantCalculatedPrice_InventoryPriceCalculation_ID").Value = tbl.GetValueAsInt64(0, "ProductVariantCalculatedPrice_InventoryPriceCalculation_ID")
        ElseIf lCurrencyID <> tbl.GetValueAsInt64(0, "InventoryPriceCalculation_Currency_ID") Then
            Dim currencyEx As New Nortavex.LocalizableException("CalculateAveragePurchasePriceDifferentCurrenciesException",
                                                                 "The calculation of the BOM price by the component prices requires that all components have valid purchase prices in the same currency.  Problem is caused by: [{products}]")
            currencyEx.LocalizableMessage.SetString("products", Portal.Cache.GetItemTextMedium(ID))
            Throw currencyEx
        End If
        ' The summed component cost becomes the average purchase price; it is written only after
        ' all checks passed.
        Dim dPrice As Decimal = tbls(1).GetValueAsDecimal(0, "price")
        Me.Properties("ProductVariantCalculatedPrice_AveragePurchasePrice").Value = dPrice
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub CalculateAvailableStockQuantity()
        ' Today is both the start and end date of the disposition calculation.
        Dim dReferenceDate As Date = Date.Today
        Dim tbl As Table = Me.tgBomLines.InnerTable

        ' Nothing is calculated when the grid has no loaded rows.
        If tbl Is Nothing OrElse tbl.RowCount = 0 Then Exit Sub

        ' Works on every loaded grid row, nested lines included; a variant listed twice is
        ' calculated twice.
        For iLine As Integer = 0 To tbl.RowCount - 1
            Dim prodVarID As Long = tbl.GetValueAsInt64(iLine, "BillOfMaterialItem_ProductVariant_ID")

            ' Only service products are skipped; their cells keep the 0 written by LoadData.
            If Not Portal.GetItemBOID(prodVarID) = Nortavex.Business.Constants.Products.Objects.ServiceProduct.Id Then

                Dim ProductAmounts As Warehouse.Disposition.ProductAmounts = Warehouse.Disposition.CalculateAmounts(dReferenceDate, dReferenceDate, prodVarID, Nothing, Nothing, Decimal.Zero)
                tbl.SetValue(iLine, OpenEndForecastedQuantityColumnName, ProductAmounts.OpenEndForecastedQuantity)
                ' Switching to a single-section format makes zero show as "0" and negatives show
                ' with a sign after the calculation.
                tbl.Columns.Column(OpenEndForecastedQuantityColumnName).ValueFormat = "#,##0.##"
            End If
        Next
        Me.tgBomLines.Columns(OpenEndForecastedQuantityColumnName).ValueFormat = "#,##0.##"
        Me.tgBomLines.Refresh()
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub CheckIfBomCanBePacked()
        ' Asks for a whole number from 0 up, defaulting to 1; 0 ends the action without a check.
        Dim quantityToPack As Integer = BW2Browser.Application.InputInteger(Me, "AmountOfBOMToPack", 1, 0, Integer.MaxValue, "AmountOfBOMToPack", "msgbox2", Nothing)
        If quantityToPack > 0 Then
            If CheckIfGivenAmountOfBomCanBePacked(quantityToPack) Then
                Me.ShowInformation(Of BW2Browser.IInteractive)("BomCanBePacked", "Prime", False, Nothing)
            Else
                Me.ShowInformation(Of BW2Browser.IInteractive)("BomCanNotBePacked", "Prime", True, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Check if given amount of Bom can be packed. Returns True if possible False otherwise.
    ''' </summary>
    ''' <param name="quantityToPack">Quantity which must be check if is available</param>
    ''' <returns>Bool (True if possible)</returns>
    Private Function CheckIfGivenAmountOfBomCanBePacked(quantityToPack As Integer) As Boolean
        ' Stock per variant is fetched once and then reduced as lines consume it, so a variant
        ' used by several lines is not counted twice; remaining quantities are keyed by this
        ' item's ID for the root and by line ID for nested bills of materials.
        Dim productVariantStockQuantity As New Dictionary(Of Long, Decimal)         'Key = ProductVariant_ID, Value = Stock Quantity
        Dim bomRemainingQuantityToPack As New Dictionary(Of Long, Decimal)         'Key = BOM_ID, Value = Remaining Quantity to Pack

        ' Finished stock is checked first: with 7 in stock, packing 5 returns True at once, while
        ' packing 10 leaves 3 to build from components.
        Dim bomStockQuantity As Decimal = Warehouse.Disposition.CalculateAmounts(DateTime.Today, DateTime.Today, Me.ID, Nothing, Nothing, Decimal.Zero).AvailableQuantity

        If bomStockQuantity >= quantityToPack Then
            Return True
        End If

        bomRemainingQuantityToPack.Add(Me.ID, quantityToPack - bomStockQuantity)

        Dim bomItemTree As List(Of Node)
        Dim tblBomItems As Table = Me.tgBomLines.InnerTable

        ' Rows come from the grid table as LoadData filled it, nested lines included.
        If tblBomItems IsNot Nothing AndAlso tblBomItems.RowCount > 0 Then
            Dim listOfBomItems As New List(Of BomItem)
            For iLine As Integer = 0 To tblBomItems.RowCount - 1
                Dim newBomItem As New BomItem()
                newBomItem.BomParentID = tblBomItems.GetValueAsInt64(iLine, "BillOfMaterialItem_Parent_ID")
                newBomItem.BomItemID = tblBomItems.GetValueAsInt64(iLine, "BillOfMaterialItem_ID")
                newBomItem.BomProductVariantID = tblBomItems.GetValueAsInt64(iLine, "BillOfMaterialItem_ProductVariant_ID")
                newBomItem.BomParentProductVariantID = tblBomItems.GetValueAsInt64(iLine, "BillOfMaterialItem_Parent_ProductVariant_ID")
                newBomItem.BomQuantity = tblBomItems.GetValueAsDecimal(iLine, "BillOfMaterialItem_Quantity")
                listOfBomItems.Add(newBomItem)
            Next
            bomItemTree = GetBomItemsTree(listOfBomItems).ToList()
        End If

        ' Roots are lines whose parent line is not among the rows; with no loaded lines the method
        ' returns True.
        If bomItemTree IsNot Nothing AndAlso bomItemTree.Count > 0 Then
            For Each rootNode In bomItemTree
                If Not CheckInBomItemOfGivenAmountCanBePacked(rootNode, productVariantStockQuantity, bomRemainingQuantityToPack) Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function


    ''' <summary>
    ''' Snapshot of one grid row, so the recursive check does not read the grid table.
    ''' </summary>
    Private Class BomItem
        Public Property BomItemID As Long
        Public Property BomParentID As Long
        Public Property BomParentProductVariantID As Long
        Public Property BomProductVariantID As Long
        Public Property BomQuantity As Decimal
    End Class

    ''' <summary>
    ''' Tree node linking a line to its parent line and its child lines.
    ''' </summary>
    Private Class Node
        Public Property Parent As Node
        Public Property Children As New List(Of Node)
        Public Property BomItem As BomItem
    End Class

    ''' <summary>
    ''' Check in str. module for given amount of Bom if is enough quantity of Bom components to pack specific amount of BOM
    ''' </summary>
    ''' <param name="bomItemNode">BOM item which components should be checked (parent)</param>
    ''' <param name="productVariantStockQuantity">Dictionary with Product Variant stock quantity.</param>
    ''' <param name="bomRemainingQuantityToPack">Remaining Quantity for sub items (components)</param>
    ''' <returns>Bool (True if is enough)</returns>
    Private Function CheckInBomItemOfGivenAmountCanBePacked(bomItemNode As Node, ByRef productVariantStockQuantity As Dictionary(Of Long, Decimal),
                                                            ByRef bomRemainingQuantityToPack As Dictionary(Of Long, Decimal)) As Boolean

        ' Checks one line against the remaining quantity of its parent bill of materials,
        ' consuming stock from the shared dictionaries and recursing into child lines only when
        ' this line is itself a bill of materials short of stock.
        Dim iProductVariantId = bomItemNode.BomItem.BomProductVariantID
        Dim productID = Portal.GetItemBOID(bomItemNode.BomItem.BomProductVariantID)
        Dim iParentProductVariantId = bomItemNode.BomItem.BomParentProductVariantID
        Dim iBomLineId = bomItemNode.BomItem.BomItemID
        Dim iBomId = bomItemNode.BomItem.BomParentID
        Dim dQuantity = bomItemNode.BomItem.BomQuantity

        ' Service and expense lines need no stock and consume nothing.
        If productID = Nortavex.Business.Constants.Products.Objects.ServiceProduct.Id OrElse
            productID = Nortavex.Business.Constants.Products.Objects.ExpenseProduct.Id Then
            Return True
        End If


        ' A Long compared with Nothing tests for 0, so direct components use this item's ID as
        ' their parent key.
        If iBomId = Nothing Then
            iBomId = Me.ID
        End If

        ' A parent without an entry was fully covered from its own stock, so its components are
        ' not needed.
        If Not bomRemainingQuantityToPack.ContainsKey(iBomId) Then
            Return True
        End If

        If productVariantStockQuantity.ContainsKey(iProductVariantId) = False Then
            Dim StockQuantity = Warehouse.Disposition.CalculateAmounts(DateTime.Today, DateTime.Today, iProductVariantId, Nothing, Nothing, Decimal.Zero).AvailableQuantity
            productVariantStockQuantity.Add(iProductVariantId, StockQuantity)
        End If
        ' Need is line quantity times the parent's remaining count; 2 per unit with 3 remaining
        ' gives 6.
        Dim bomQuantity As Decimal = dQuantity * bomRemainingQuantityToPack(iBomId)

        ' A nested bill of materials short of stock consumes all of it and records the shortfall
        ' under its line ID, which its children use as parent key; needing 6 with 4 in stock
        ' leaves 2 to build.
        If productID = Nortavex.Business.Constants.Products.Objects.BillOfMaterials.Id AndAlso
           productVariantStockQuantity(iProductVariantId) - bomQuantity < 0 Then
            bomRemainingQuantityToPack.Add(iBomLineId, bomQuantity - productVariantStockQuantity(iProductVariantId))
            productVariantStockQuantity(iProductVariantId) = 0
            If bomItemNode.Children.Count > 0 Then
                For Each childNode In bomItemNode.Children
                    If Not CheckInBomItemOfGivenAmountCanBePacked(childNode, productVariantStockQuantity, bomRemainingQuantityToPack) Then
                        Return False
                    End If
                Next
            End If
        Else
            ' Any other line, including a nested bill of materials with enough stock, simply
            ' consumes its need; a negative balance fails the whole check.
            productVariantStockQuantity(iProductVariantId) -= bomQuantity
            If productVariantStockQuantity(iProductVariantId) < 0 Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Transforms given colection of Bom items into tree structure.
    ''' </summary>
    ''' <param name="bomItems"></param>
    ''' <returns></returns>
    Private Function GetBomItemsTree(ByVal bomItems As List(Of BomItem)) As IEnumerable(Of Node)

        ' Line IDs must be unique, since Dictionary.Add throws on a duplicate key.
        Dim nodeDict = New Dictionary(Of Long, Node)
        bomItems.ForEach(Sub(x) nodeDict.Add(x.BomItemID, New Node With {.BomItem = x}))

        For Each itemNode In nodeDict.Values
            Dim parent As Node = Nothing
            ' A parent ID that is not a key, such as 0 for direct components, leaves the node as a
            ' root.
            If nodeDict.TryGetValue(itemNode.BomItem.BomParentID, parent) Then
                itemNode.Parent = parent
                parent.Children.Add(itemNode)
            End If
        Next

        ' The Where is lazy and is evaluated when the caller calls ToList.
        Return nodeDict.Values.Where(Function(x) x.Parent Is Nothing)
    End Function


    Protected Overrides Sub SetReadOnly()
        ' Clearing ReadOnly first lets the base method decide it anew on each call.
        Me.ReadOnly = False
        MyBase.SetReadOnly()
        'If its not a new BOM
        If Me.ID Then
            If Me.ReadOnly Then
                'When protected then cant change the structure
                Me.Properties("Runtime_StructureCanBeChanged").Value = False
            Else
                ' Sums the assembling documents and warehouse place items that refer to this item;
                ' 0 + 2 gives 2 and locks the structure.
                Dim IsUsed As String = "SELECT (SELECT COUNT(*) FROM twofAssemblingDocuments WHERE AssemblingDocument_BillOfMaterial_Product_ID=" & Me.ID
                IsUsed += ")+(SELECT COUNT(*) FROM terpWarehousesPlacesItems WHERE WarehousePlaceItem_Product_ID=" & Me.ID & ")"

                Dim count As Integer = Portal.GetSQLValue(IsUsed)
                ' This method only clears the flag; it is set True only in OnCreate.
                If count > 0 Then Me.Properties("Runtime_StructureCanBeChanged").Value = False
            End If
        End If
    End Sub

End Class
End Namespace
