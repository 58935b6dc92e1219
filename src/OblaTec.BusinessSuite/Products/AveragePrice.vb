' Works out average purchase and selling prices, quantities on stock and stock values per product
' variant over a chosen period, and does so separately for warehouse-managed (stock) products and
' for other (non-stock) products. A menu click opens a filter dialog that collects company, site,
' warehouse and dates. A Calculate method then runs SQL queries and fills a ProductInfoDictionary
' keyed by product and variant, which is kept in stockProducts or nonStockProducts. UpdateGrid
' copies that dictionary into the matching tree grid, and SavePrices writes it to the
' calculated-prices table under a new calculation record. Each save menu item is enabled only
' while its dictionary is not Nothing. The updatingGrid flag stops grid refresh events from
' re-entering UpdateGrid.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Assembly
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports System.ComponentModel

Namespace Products
	''' <summary>
	''' Business item behind the average-price form and also its own menu provider, so the host asks
	''' it, and not a generic provider, which menu items to show for the active page.
	''' </summary>
	Public Class AveragePrice
		Inherits BusinessSuiteBase
		Implements IMenuProvider

        ''' <summary>
        ''' Report definitions shown by the report action; the filter's serial-number flag picks
        ''' which one, and the value is passed to ReportEngine unchanged.
        ''' </summary>
        Public Const InventoryReportGuid As String = "7e82c6dc-15f6-4ec6-9dc8-dc5c0c0c71f5"
		Public Const InventoryReportWithSerialNumbersGuid As String = "348cafb8-36ea-4b5d-828d-a2b00385e3fd"

        ''' <summary>
        ''' Menu keys registered in OnCreate, matched in OnMenuItemClick and listed in
        ''' GetSupportedMenuKeys; a key changed in one place must be changed in all three.
        ''' </summary>
        Private Const ActionInventoryCalculate As String = "inventorycalculate"
        Private Const ActionInventoryReport As String = "inventoryreport"
        Private Const ActionInventorySaveResults As String = "inventorysaveresults"

        ''' <summary>
        ''' Non-stock counterparts of the calculate and save keys; the non-stock page has no report
        ''' action of its own.
        ''' </summary>
        Private Const ActionInventoryCalculateNonStock As String = "inventorycalculatenonstock"
        Private Const ActionInventorySaveResultsNonStock As String = "inventorysaveresultsnonstock"

        ''' <summary>
        ''' Shared trace source for the Information events that log how many products each query and
        ''' save step handled.
        ''' </summary>
        Protected Shared ts As TraceSource = New TraceSource("Business.Logistics")

#Region " Key types "
        ''' <summary>
        ''' Dictionary key for one product variant; value equality on both IDs is needed because
        ''' GetProductInfo builds a fresh key on each call and must still find the entry added
        ''' earlier.
        ''' </summary>
        Private Class ProductInfoKey
            Public ProductId As Long
            Public ProductVariantId As Long

            Public Sub New(newProductId As Long, newProductVariantId As Long)
                Me.ProductId = newProductId
                Me.ProductVariantId = newProductVariantId
            End Sub

            ''' <summary>
            ''' Requires the exact same runtime type, so Nothing or any other object compares
            ''' unequal instead of failing in DirectCast.
            ''' </summary>
            Public Overrides Function Equals(obj As Object) As Boolean
                If obj Is Nothing OrElse Me.[GetType]() IsNot obj.[GetType]() Then
                    Return False
                End If

                Dim other As ProductInfoKey = DirectCast(obj, ProductInfoKey)
                Return Me.ProductId = other.ProductId And Me.ProductVariantId = other.ProductVariantId
            End Function

            ''' <summary>
            ''' Equal keys produce equal hashes, as Dictionary requires; for example, product 5 with
            ''' variant 3 hashes 5 Xor 3 = 6.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Return (Me.ProductId Xor Me.ProductVariantId).GetHashCode()
            End Function
        End Class

        ''' <summary>
        ''' Calculation result for one product variant; the margin and stock value are worked out on
        ''' each read, so they follow any later change to the prices or the quantity.
        ''' </summary>
        Private Class ProductInfo
            Public Key As ProductInfoKey
            Public AveragePurchasePrice As Decimal
            Public AverageSellingPrice As Decimal
            Public ItemsOnStock As Decimal

            ''' <summary>
            ''' Example: selling 12.50 and purchase 10.00 give a margin of 2.50; with no purchase
            ''' price found, the margin equals the selling price.
            ''' </summary>
            Public ReadOnly Property AverageMargin() As Decimal
                Get
                    Return AverageSellingPrice - AveragePurchasePrice
                End Get
            End Property

            ''' <summary>
            ''' Example: purchase price 10.00 and 4 items give 40.00; a variant with no purchase
            ''' price or no stock adds 0 to TotalStockValue.
            ''' </summary>
            Public ReadOnly Property StockValue() As Decimal
                Get
                    Return AveragePurchasePrice * ItemsOnStock
                End Get
            End Property

            Public Sub New(productKey As ProductInfoKey)
                Me.Key = productKey
            End Sub
        End Class

        ''' <summary>
        ''' Results of one calculation together with the filter that produced them; SavePrices
        ''' stores the filter on the calculation record, and GetSettingsString shows it above the
        ''' grid.
        ''' </summary>
        Private Class ProductInfoDictionary
            Inherits Dictionary(Of ProductInfoKey, ProductInfo)

            ''' <summary>
            ''' Set by the Calculate methods before any query runs; WarehouseId stays 0 for
            ''' non-stock results, and 0 for the site or warehouse means the filter was not narrowed
            ''' to that level.
            ''' </summary>
            Public CompanyId As Long
            Public CompanySiteId As Long
            Public WarehouseId As Long
            Public StartDate As DateTime
            Public EndDate As DateTime

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Looks up the entry for a product and variant; with CreateIfNotExists False an
            ''' unknown pair yields Nothing, which UpdateGrid uses to zero rows that have no result,
            ''' while the Calculate methods pass True to add new entries.
            ''' </summary>
            Public Function GetProductInfo(productId As Long, productVariantId As Long, CreateIfNotExists As Boolean) As ProductInfo
                Dim infoKey = New ProductInfoKey(productId, productVariantId)

                If Me.ContainsKey(infoKey) Then
                    Return Me(infoKey)
                ElseIf CreateIfNotExists Then
                    Dim result As New ProductInfo(infoKey)
                    Me.Add(infoKey, result)
                    Return result
                Else
                    Return Nothing
                End If
            End Function

            ''' <summary>
            ''' Sums StockValue over all entries; an empty dictionary gives 0.
            ''' </summary>
            Public ReadOnly Property TotalStockValue() As Decimal
                Get
                    Dim result As Decimal = 0
                    For Each product In Me.Values
                        result += product.StockValue
                    Next

                    Return result
                End Get
            End Property
        End Class
#End Region

        ''' <summary>
        ''' Nothing until a stock calculation succeeds and reset to Nothing when one fails;
        ''' OnMenuItemClick enables the stock save item from this, and OnPropertyChanged reads its
        ''' CompanyId.
        ''' </summary>
        Private stockProducts As ProductInfoDictionary = Nothing

		''' <summary>
		''' Non-stock counterpart of stockProducts, kept independently so the two pages hold
		''' separate results.
		''' </summary>
		Private nonStockProducts As ProductInfoDictionary = Nothing

		''' <summary>
		''' Resolved by name in OnLayoutComplete; WithEvents lets LoadCalculationSettingsData react
		''' when either grid reloads its data.
		''' </summary>
		Private WithEvents tgStockProducts As TreeGrid
		Private WithEvents tgNonStockProducts As TreeGrid
		''' <summary>
		''' True while UpdateGrid is writing into a grid, so DataRefreshed raised during that work
		''' does not start UpdateGrid again.
		''' </summary>
		Private updatingGrid As Boolean = False

		''' <summary>
		''' After a grid reloads its rows, the held results are applied again (or, when none are
		''' held, the stored calculation settings are read back). The grid named "TGProducts" is
		''' treated as the stock grid and any other as the non-stock grid.
		''' </summary>
		Private Sub LoadCalculationSettingsData(sender As TreeGrid) Handles tgStockProducts.DataRefreshed, tgNonStockProducts.DataRefreshed
			If Not updatingGrid Then
				If sender.Name = "TGProducts" Then
					UpdateGrid(sender, stockProducts)
				Else
					UpdateGrid(sender, nonStockProducts)
				End If
			End If
		End Sub

		''' <summary>
		''' Registers the form's menu items and the runtime properties the form binds to. Both save
		''' items start disabled because nothing has been calculated yet.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
            Menus.Add(ActionInventoryCalculate, "Inventory.MenuItemCalculate", "calculator", "").CustomData("RibbonProperties") = "group=prices;groupText=Prizes"
            Menus.Add(ActionInventoryReport, "Inventory.MenuItemReport", "loadreport", "").CustomData("RibbonProperties") = "group=reportsmenu;groupText=Reports"
            Dim saveMenuItem = Menus.Add(ActionInventorySaveResults, "Inventory.MenuItemSaveResults", "disk", "")
            saveMenuItem.Enabled = False
            saveMenuItem.CustomData("RibbonProperties") = "group=prices;groupText=Prizes"

            ' Reuses the caption key and icon of the stock calculate item; only the menu key tells
            ' the two apart in OnMenuItemClick.
            Menus.Add(ActionInventoryCalculateNonStock, "Inventory.MenuItemCalculate", "calculator", "").CustomData("RibbonProperties") = "group=prices;groupText=Prizes"
            Dim saveNonStockMenuItem = Menus.Add(ActionInventorySaveResultsNonStock, "Inventory.MenuItemSaveResults", "disk", "")
            saveNonStockMenuItem.Enabled = False
            saveNonStockMenuItem.CustomData("RibbonProperties") = "group=prices;groupText=Prizes"

            ' Runtime properties used by the form: the financial account to check (with a browse),
            ' its date (starting at the current time), the balance filled in by OnPropertyChanged,
            ' the total stock value, and the two settings captions. These names are looked up by
            ' string elsewhere and must keep their exact spelling.
            Me.Properties.Add("Runtime_FinincialAccount_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b"
            Me.Properties.Add("Runtime_FinancialAccount_Date", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, Infos.PropertyInfo.ContentType.ctNormal, 0).Value = Now
            Me.Properties.Add("Runtime_FinincialAccount_Saldo", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_TotalStockValue", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_AccountBalance", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

			Me.Properties.Add("Runtime_CalcSettingsStockProducts", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_CalcSettingsNonStockProducts", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        ''' <summary>
        ''' Host controls exist only once layout has completed; the grid menu providers built here
        ''' supply the grid menu item that GetMenus merges into each page's menu.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            tgStockProducts = CType(Host.Control("TGProducts"), TreeGrid)
            tgNonStockProducts = CType(Host.Control("TGNonStockProducts"), TreeGrid)
            m_TGStockProductsMenuProvider = New TreeGridMenuProvider(tgStockProducts)
            m_TGNonStockProductsMenuProvider = New TreeGridMenuProvider(tgNonStockProducts)

        End Sub

		''' <summary>
		''' Refreshes the account balance when the account or its date changes. It needs a stock
		''' calculation for the company ID and skips the lookup while the account or company is 0,
		''' leaving the last balance in place.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			If sender.Name.Equals("Runtime_FinincialAccount_ID") Or sender.Name.Equals("Runtime_FinancialAccount_Date") Then
				Dim finincialAccuntId = CLng(Me.Properties("Runtime_FinincialAccount_ID").Value)
				If stockProducts IsNot Nothing Then
					Dim companyId = stockProducts.CompanyId
					Dim customDate = CDate(Me.Properties("Runtime_FinancialAccount_Date").Value)

					If finincialAccuntId <> 0 AndAlso companyId <> 0 Then
						Me.Properties("Runtime_FinincialAccount_Saldo").Value = BusinessSuite.Financials.FinancialsBase.GetFinancialAccountBalance(companyId, finincialAccuntId, customDate)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' GetMenus depends on which page is active, so switching pages raises MenuChanged to make
		''' the host ask for the menus again.
		''' </summary>
		Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)
            If e.Name = "PageActivate" Then
                RaiseEvent MenuChanged(Me, EventArgs.Empty)
            End If
		End Sub

		''' <summary>
		''' Runs the action for the clicked menu key and then, whatever the branch, updates the
		''' enabled state of both save items.
		''' </summary>
		Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
			MyBase.OnMenuItemClick(Key, button)

			If Key = AveragePrice.ActionInventoryCalculate Then
				Dim calculationFilter As InventoryPriceCalculationFilter = Nothing
				Try
					' The filter dialog is created even when the user cancels; the outer Finally
					' closes it in every case.
					calculationFilter = CType(CreateItem("da061d6e-42b8-4a43-bf7f-a24592fb2b3e", False), InventoryPriceCalculationFilter)
					If calculationFilter.ShowDialog() = BusinessItem.BW2DialogResult.Ok Then
						Try
							Try
								' Hourglass and progress bar are cleared in the inner Finally, so
								' the UI is restored before the outer Catch logs and shows the
								' error.
								Application.Hourglass()
								ProgressBarVisible = True
								stockProducts = CalculatePricesForStockProducts(calculationFilter.CompanyId, calculationFilter.CompanySiteId, calculationFilter.WarehouseId, calculationFilter.StartDate, calculationFilter.EndDate)
								' Moving the account date to the period end makes
								' OnPropertyChanged fetch the balance for that date and for the
								' company just calculated.
								Me.Properties("Runtime_FinancialAccount_Date").Value = calculationFilter.EndDate
							Finally
								ProgressBarVisible = False
								Application.EndHourglass()
							End Try
						Catch ex As Exception
							Portal.Trace.Log(ex, "Failed to calculate product average purchase and selling prices", Me)
							Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
							' A failed calculation drops any earlier results, so the save item
							' becomes disabled and the grid falls back to showing the stored
							' calculation.
							stockProducts = Nothing
						End Try

                        ' Called even when stockProducts is Nothing; UpdateGrid then shows the
                        ' settings of the stored calculation instead of new prices.
                        UpdateGrid(CType(Host.Control("TGProducts"), TreeGrid), stockProducts)

                        ' The total comes from the new results, or is 0 after a failure;
                        ' UpdateGrid may instead set it from the stored calculation when given
                        ' Nothing.
                        If Not stockProducts Is Nothing Then
                            Me.Properties("Runtime_TotalStockValue").Value = stockProducts.TotalStockValue
                        Else
                            Me.Properties("Runtime_TotalStockValue").Value = 0
                        End If
                    End If
				Finally
					If calculationFilter IsNot Nothing Then
						calculationFilter.Close()
					End If
				End Try
			ElseIf Key = AveragePrice.ActionInventoryCalculateNonStock Then
				Dim calculationFilter As InventoryPriceCalculationFilter = Nothing
				Try
					calculationFilter = CType(CreateItem("da061d6e-42b8-4a43-bf7f-a24592fb2b3e", False), InventoryPriceCalculationFilter)
					' Non-stock calculation has no warehouse parameter, so the warehouse field is
					' hidden in the shared filter dialog.
					calculationFilter.HideWarehouseControl()
					If calculationFilter.ShowDialog() = BusinessItem.BW2DialogResult.Ok Then
						Try
							Try
								Application.Hourglass()
								ProgressBarVisible = True
								nonStockProducts = CalculatePricesForNonStockProducts(calculationFilter.CompanyId, calculationFilter.CompanySiteId, calculationFilter.StartDate, calculationFilter.EndDate)
							Finally
								ProgressBarVisible = False
								Application.EndHourglass()
							End Try
						Catch ex As Exception
							Portal.Trace.Log(ex, "Failed to calculate product average purchase and selling prices", Me)
							Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
							nonStockProducts = Nothing
						End Try
                        ' Unlike the stock branch, no total stock value is set here, because
                        ' non-stock results carry no quantities.
                        UpdateGrid(CType(Host.Control("TGNonStockProducts"), TreeGrid), nonStockProducts)
					End If
				Finally
					If calculationFilter IsNot Nothing Then
						calculationFilter.Close()
					End If
				End Try
			ElseIf Key = AveragePrice.ActionInventorySaveResults Then
				' Asks for confirmation before SavePrices overwrites the stored prices of every
				' product of this kind.
				If Me.MsgBox("Inventory.ConfirmSavePriceInProducts", _
						"Inventory.ConfirmSavePriceInProductsTitle", _
						MessageBoxStyle.Question, _
						MessageBoxButtonStyle.YesNo, _
						Nothing, _
						"") = Forms.MessageBoxButton.Yes Then

					SavePrices(stockProducts)
				End If
			ElseIf Key = AveragePrice.ActionInventorySaveResultsNonStock Then
                    If Me.MsgBox("Inventory.ConfirmSavePriceInProducts", _
                            "Inventory.ConfirmSavePriceInProductsTitle", _
                            MessageBoxStyle.Question, _
                            MessageBoxButtonStyle.YesNo, _
                            Nothing, _
                            "") = Forms.MessageBoxButton.Yes Then

                        SavePrices(nonStockProducts)
                    End If
            ElseIf Key = ActionInventoryReport Then
                Dim filter As BusinessItem = Nothing
                Try
                    ' The report filter is created through the application's start item; its
                    ' Runtime_ShowItemsSerialNumbersInReport value picks one of the two report
                    ' definitions.
                    filter = BW2Browser.Portal.CurrentInstance.Application.StartItem.CreateItem("52b64772-8b57-4f04-986e-8688a1da957c", False)
                    If filter.ShowDialog() = BusinessItem.BW2DialogResult.Ok Then
                        Dim reportGuid As String = Nothing
                        If CBool(filter.Properties("Runtime_ShowItemsSerialNumbersInReport").Value) Then
                            reportGuid = InventoryReportWithSerialNumbersGuid
                        Else
                            reportGuid = InventoryReportGuid
                        End If
                        Try
                            ' Using disposes the report engine once ShowReport returns or throws;
                            ' a report failure is logged and shown without closing anything else.
                            Using engine = New BusinessSuite.Reports.ReportEngine(filter, reportGuid, False, False)
                                engine.ShowReport()
                            End Using
                        Catch ex As Exception
                            Portal.Trace.Log(ex, "Failed to show inventory report", Me)
                            Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        End Try
                    End If
                Finally
                    If filter IsNot Nothing Then
                        filter.Close()
                    End If
                End Try
            End If

			' Runs after every branch, so a failed calculation disables its save item and a
			' successful one enables it.
			Menus(ActionInventorySaveResults).Enabled = stockProducts IsNot Nothing
			Menus(ActionInventorySaveResultsNonStock).Enabled = nonStockProducts IsNot Nothing
            RaiseEvent MenuChanged(Me, EventArgs.Empty)
		End Sub

		''' <summary>
		''' Settings caption for held results, or an empty caption when there are none.
		''' </summary>
		Private Function GetSettingsString(products As ProductInfoDictionary) As String
			If products IsNot Nothing Then
				Return GetSettingsString(products.CompanyId, products.CompanySiteId, products.WarehouseId, products.StartDate, products.EndDate)
			Else
				Return String.Empty
			End If
		End Function

		''' <summary>
		''' Builds the caption from the company's Medium text, adding the site's Short text and the
		''' warehouse's Medium text only when their IDs are not 0, then the period caption with
		''' start and end as short dates. For example, company only gives "company;  caption  start
		''' - end".
		''' </summary>
		Private Function GetSettingsString(companyId As Long, companySiteId As Long, warehouseId As Long, startDate As Date, endDate As Date) As String
			Dim settingString As String = Portal.Cache.GetItemText(companyId, "Medium")

			If companySiteId <> 0 Then
				settingString += "  " + Portal.Cache.GetItemText(companySiteId, "Short")
			End If

			If warehouseId <> 0 Then
				settingString += "  " + Portal.Cache.GetItemText(warehouseId, "Medium")
			End If

			settingString += ";  " + Me.GetCaptionByKey("PriceCalculationPeriod") + "  " + startDate.ToShortDateString() + " - " + endDate.ToShortDateString()

			Return settingString
		End Function

		''' <summary>
		''' Two modes: with results, each grid row gets the calculated values and the settings
		''' caption; with Nothing, only the settings and stock total of the stored calculation are
		''' read back. Errors in the first mode are logged and shown, not rethrown.
		''' </summary>
		Private Sub UpdateGrid(tg As TreeGrid, products As ProductInfoDictionary)
			Try
				' Set before touching the grid and cleared in the outer Finally, so the flag
				' cannot stay True after an exception.
				updatingGrid = True

				If products IsNot Nothing Then
					Try
						Dim gridTable As OblaTec.BW2Browser.Tools.Table = tg.InnerTable
						If gridTable IsNot Nothing AndAlso gridTable.RowCount > 0 Then
							For rowIndex As Integer = 0 To gridTable.RowCount - 1
								' Each grid row must provide Product_ID and ProductVariant_ID;
								' these are the key into the results.
								Dim productId As Long = CLng(gridTable.GetValue(rowIndex, "Product_ID"))
								Dim productVariantId As Long = CLng(gridTable.GetValue(rowIndex, "ProductVariant_ID"))

								Dim priceInfo = products.GetProductInfo(productId, productVariantId, False)

								' A found row gets the calculated selling price and quantity. The
								' purchase price is replaced only when above 0; otherwise the row
								' keeps the price it loaded with and RowReliabilityLevel is 1. A
								' row without a result gets 0 for selling price and stock, keeps
								' its purchase price and is also marked 1.
								If priceInfo IsNot Nothing Then
									gridTable.SetValue(rowIndex, "AverageSellingPrice", priceInfo.AverageSellingPrice)
									gridTable.SetValue(rowIndex, "ItemsOnStock", priceInfo.ItemsOnStock)
									If priceInfo.AveragePurchasePrice > 0 Then
										gridTable.SetValue(rowIndex, "AveragePurchasePrice", priceInfo.AveragePurchasePrice)
										gridTable.SetValue(rowIndex, "RowReliabilityLevel", 0)
									Else
										gridTable.SetValue(rowIndex, "RowReliabilityLevel", 1)
									End If
								Else
									gridTable.SetValue(rowIndex, "AverageSellingPrice", 0)
									gridTable.SetValue(rowIndex, "ItemsOnStock", 0)
									gridTable.SetValue(rowIndex, "RowReliabilityLevel", 1)
								End If

								' Margin and stock value are recomputed from the grid cells, not
								' from priceInfo, so they use whichever purchase price the row
								' ended up with. Example: a kept purchase price of 8.00, selling
								' 10.00 and 3 items give a margin of 2.00 and a stock value of
								' 24.00.
								Dim averageMargin As Decimal = CDec(gridTable.GetValue(rowIndex, "AverageSellingPrice")) - CDec(gridTable.GetValue(rowIndex, "AveragePurchasePrice"))
								gridTable.SetValue(rowIndex, "AverageMargin", averageMargin)

								Dim stockValue As Decimal = CDec(gridTable.GetValue(rowIndex, "AveragePurchasePrice")) * CDec(gridTable.GetValue(rowIndex, "ItemsOnStock"))
								gridTable.SetValue(rowIndex, "StockValue", stockValue)
							Next
						End If

						' Events are ignored while the grid redraws from its local table, and are
						' switched back on in Finally even if the refresh fails.
						tg.IgnoreEvents = True
						Try
							tg.RefreshDataLocal()
						Finally
							tg.IgnoreEvents = False
						End Try

						' The caption goes to the stock or non-stock property according to the
						' grid's name, matching the test in LoadCalculationSettingsData.
						If tg.Name = "TGProducts" Then
							Me.Properties("Runtime_CalcSettingsStockProducts").Value = GetSettingsString(products)
						Else
							Me.Properties("Runtime_CalcSettingsNonStockProducts").Value = GetSettingsString(products)
						End If

					Catch ex As Exception
						Portal.Trace.Log(ex, "Failed to visualize product average purchase and selling prices in grid", Me)
						Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    End Try

                Else
                    ' Takes the first row that refers to a calculation and reads that
                    ' calculation's company, site, warehouse, dates and total from the cache; rows
                    ' with ID 0 are skipped, and a grid with none leaves the captions unchanged.
                    Dim calculatedPriceId As Long = 0
                    Dim gridTable As OblaTec.BW2Browser.Tools.Table = tg.InnerTable
                    If gridTable IsNot Nothing AndAlso gridTable.RowCount > 0 Then
                        For rowIndex As Integer = 0 To gridTable.RowCount - 1
                            calculatedPriceId = CLng(gridTable.GetValue(rowIndex, "ProductVariantCalculatedPrice_InventoryPriceCalculation_ID"))
                            If calculatedPriceId <> 0 Then
                                Dim companyId As Long = CLng(Portal.Cache.GetItemText(calculatedPriceId, "[{InventoryPriceCalculation_Company_ID}]"))
                                Dim companySiteId As Long = CLng(Portal.Cache.GetItemText(calculatedPriceId, "[{InventoryPriceCalculation_CompanySite_ID}]"))
                                Dim warehouseId As Long = CLng(Portal.Cache.GetItemText(calculatedPriceId, "[{InventoryPriceCalculation_Warehouse_ID}]"))
                                Dim startDate As Date = CDate(Portal.Cache.GetItemText(calculatedPriceId, "[{InventoryPriceCalculation_DateFrom}]"))
                                Dim endDate As Date = CDate(Portal.Cache.GetItemText(calculatedPriceId, "[{InventoryPriceCalculation_DateTo}]"))

                                ' Only the stock grid copies the stored total stock value, because
                                ' only stock calculations produce a meaningful one.
                                If tg.Name = "TGProducts" Then
                                    Me.Properties("Runtime_CalcSettingsStockProducts").Value = GetSettingsString(companyId, companySiteId, warehouseId, startDate, endDate)
                                    Me.Properties("Runtime_TotalStockValue").Value = CDec(Portal.Cache.GetItemText(calculatedPriceId, "[{InventoryPriceCalculation_TotalStockValue}]"))
                                Else
                                    Me.Properties("Runtime_CalcSettingsNonStockProducts").Value = GetSettingsString(companyId, companySiteId, warehouseId, startDate, endDate)
                                End If

                                ' One calculation record is enough; the rows are expected to share
                                ' the calculation written by the last save.
                                Exit For
                            End If
                        Next
                    End If
                End If
            Finally
                ' Cleared in Finally so later grid refreshes can again reach UpdateGrid.
                updatingGrid = False
            End Try
		End Sub

		''' <summary>
		''' Saves in four steps: create a calculation record, reset all calculated-price rows of
		''' this product kind to point at it, write each result in batches of 100, then delete
		''' calculation records no row refers to any more. Nothing is done for Nothing results, and
		''' any error is logged and shown.
		''' </summary>
		Private Sub SavePrices(products As ProductInfoDictionary)
			If products IsNot Nothing Then
				ts.TraceEvent(TraceEventType.Information, 0, "Updating average price information for {0} products....", products.Count)

				Try
					Dim calculationBO As BusinessItem = CreateItem("46de2070-9f91-4565-94eb-c6630855b7e8", False)
					calculationBO.Properties("InventoryPriceCalculation_Company_ID").Value = products.CompanyId
					calculationBO.Properties("InventoryPriceCalculation_CompanySite_ID").Value = products.CompanySiteId
					calculationBO.Properties("InventoryPriceCalculation_Warehouse_ID").Value = products.WarehouseId
					' The calculation is recorded in the base currency, the same currency whose
					' decimal places the Calculate methods round to.
					calculationBO.Properties("InventoryPriceCalculation_Currency_ID").Value = Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id
					calculationBO.Properties("InventoryPriceCalculation_DateFrom").Value = products.StartDate
					calculationBO.Properties("InventoryPriceCalculation_DateTo").Value = products.EndDate
					calculationBO.Properties("InventoryPriceCalculation_Date").Value = Now.Date
					calculationBO.Properties("InventoryPriceCalculation_TotalStockValue").Value = products.TotalStockValue
					' The ID is read after SaveAndClose; 0 means the record was not stored, and
					' the exception sends control to the Catch before any price row is touched.
					calculationBO.SaveAndClose()

					Dim calculationId As Long = calculationBO.ID

					If calculationId = 0 Then
						Throw New InvalidOperationException("New calculation cannot be saved")
					End If

                    Using dbs = Portal.CreateDBScript
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()
                        ' Every calculated-price row of this kind gets a selling price and
                        ' quantity of 0 and the new calculation ID, so variants missing from the
                        ' results show zeros afterwards. Purchase prices are not reset.
                        Dim sqlstring As String = "UPDATE twofProductsVariantsCalculatedPrices SET ProductVariantCalculatedPrice_AverageSellingPrice = 0,"
                        sqlstring += " ProductVariantCalculatedPrice_QuantityOnStock = 0, "
                        sqlstring += " ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = " & calculationId.ToString
                        sqlstring += " FROM twofProductsVariantsCalculatedPrices"
                        sqlstring += " JOIN terpProductsVariants ON ProductVariant_ID = ProductVariantCalculatedPrice_ID"
                        sqlstring += " WHERE ProductVariant_WarehouseManaged = "
                        ' Dictionary does not override Equals, so this is a reference test: only
                        ' the object held in stockProducts selects warehouse-managed variants (1);
                        ' any other dictionary selects the rest (0).
                        If products.Equals(stockProducts) Then
                            sqlstring += "1"
                        Else
                            sqlstring += "0"
                        End If
                        dbs.AddSQL(sqlstring)
                        dbs.Execute()

                    End Using

                    ' Results are copied to an array so they can be processed in index ranges.
                    ' Example: 250 entries give batches of 100, 100 and 50, and Ceiling(250 / 100)
                    ' = 3 is logged.
                    Dim source() As ProductInfo = products.Values.ToArray
                    Dim pos As Integer = 0
                    Dim count As Integer = 100

                    ts.TraceEvent(TraceEventType.Information, 0, "Products are updated in {0} batches of {1} records.", Math.Ceiling(source.Length / CDec(count)), count)


                    Do While pos < source.Length

                        ' Shrinks the last batch to the remaining entries so the inner loop never
                        ' indexes past the array.
                        If count > (source.Length - pos) Then
                            count = (source.Length - pos)
                        End If

                        ' Each batch is a separate script with its own transaction, committed when
                        ' Execute runs, before the next batch is built.
                        Using dbs = BW2Browser.Portal.CurrentInstance.CreateDBScript
                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()


                            For i As Integer = pos To pos + count - 1
                                Dim priceInfo As ProductInfo = source(i)

                                Dim sql As New Text.StringBuilder
                                sql.Append("UPDATE twofProductsVariantsCalculatedPrices SET ProductVariantCalculatedPrice_AverageSellingPrice = ")
                                sql.Append(CDBStr(priceInfo.AverageSellingPrice))
                                sql.Append(", ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = ").Append(calculationId)
                                sql.Append(", ProductVariantCalculatedPrice_QuantityOnStock = ")
                                sql.Append(CDBStr(priceInfo.ItemsOnStock))

                                ' A purchase price is written only when above 0, so a variant with
                                ' no purchases in the period keeps its stored price, in line with
                                ' UpdateGrid.
                                If priceInfo.AveragePurchasePrice > 0 Then
                                    sql.Append(", ProductVariantCalculatedPrice_AveragePurchasePrice = ").Append(CDBStr(priceInfo.AveragePurchasePrice))
                                End If

                                ' Rows are matched by variant ID, which is also the key of the
                                ' calculated-prices table; a variant with no row there is not
                                ' updated.
                                sql.Append(" WHERE ProductVariantCalculatedPrice_ID = ").Append(priceInfo.Key.ProductVariantId)

                                dbs.AddSQL(sql.ToString)
                            Next
                            dbs.Execute()

                        End Using

                        pos += count
                    Loop

                    ' After the reset and the updates, calculations that no price row refers to
                    ' any more, often the previous one for this kind, are deleted as items of the
                    ' calculation business object.
                    Using dbs = Portal.CreateDBScript
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()

                        Dim sqlstring As String = "SELECT InventoryPriceCalculation_ID FROM twofInventoryPriceCalculations"
                        sqlstring += " WHERE NOT EXISTS(SELECT 1 FROM twofProductsVariantsCalculatedPrices WHERE"
                        sqlstring &= " ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = InventoryPriceCalculation_ID)"
                        dbs.AddDeleteItemsUnchecked(sqlstring, Portal.GetItemIDbyGUID("46de2070-9f91-4565-94eb-c6630855b7e8"))
                        dbs.Execute()
                    End Using
                Catch ex As Exception
                    ' A failure after the calculation record was created leaves that record and
                    ' any batches already committed in place.
                    Portal.Trace.Log(ex, "Failed to update product average purchase and selling prices", Me)
                    Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                End Try
			End If
		End Sub

		''' <summary>
		''' Stock results come from three queries: weighted average purchase prices, weighted
		''' average selling prices, then quantities in stock with stored prices as fallback.
		''' Progress is set to 30 and 60 between them. The result's filter fields are set before the
		''' company check.
		''' </summary>
		Private Function CalculatePricesForStockProducts(companyId As Long, companySiteId As Long, warehouseId As Long, fromDate As Date, toDate As Date) As ProductInfoDictionary
			Dim sqlstring As String = Nothing

            Dim result As New ProductInfoDictionary
            result.CompanyId = companyId
            result.CompanySiteId = companySiteId
            result.WarehouseId = warehouseId
            result.StartDate = fromDate
            result.EndDate = toDate

            ' A company is required; the exception is caught and shown by OnMenuItemClick.
            If companyId = 0 Then
                Throw New ArgumentException("CompanyId should not be 0")
            End If

            ' Calculate average purchase prices
            sqlstring = "SELECT PurchaseDocumentItem_Product_ID, PurchaseDocumentItem_ProductVariant_ID,"
            ' Sum of amounts divided by sum of quantities is a weighted average. Example: 10 units
            ' costing 100 and 30 units costing 360 give 460 / 40 = 11.50.
            sqlstring &= " SUM(PurchaseDocumentItem_AmountBC) / SUM (PurchaseDocumentItem_Quantity) AS AveragePrice FROM terpPurchaseDocumentsItems"
            sqlstring &= " JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID"
            sqlstring &= " JOIN terpProductsVariants ON PurchaseDocumentItem_ProductVariant_ID = ProductVariant_ID AND ProductVariant_WarehouseManaged = 1"
            ' The [{...}] placeholder limits rows to one document business object; ReplaceSQL
            ' below turns it into an ID.
            sqlstring &= " WHERE PurchaseDocument_BOID = [{GetItemIDByGUID(d2fd71e9-0b3c-4034-be4f-813c62e54ca8)}]"

            sqlstring += " AND PurchaseDocument_Date >= " + BusinessProperty.GetTimeStamp(fromDate.Date, DateFormat.GeneralDate)
            ' The end day counts in full: the bound is below midnight of the following day, which
            ' also covers documents with a time of day.
            sqlstring += " AND PurchaseDocument_Date < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate)

            sqlstring &= " AND PurchaseDocument_ExcludedFromAveragePrice = 0"

            ' Only lines with positive quantities are summed, which keeps each group's divisor
            ' above 0.
            sqlstring &= " AND PurchaseDocumentItem_Quantity > 0"

            ' Scope: a warehouse (only when a site is also chosen) matches purchases whose arrival
            ' was placed in that warehouse; otherwise the site, or with no site the whole company.
            ' A warehouse without a site is ignored.
            If companySiteId <> 0 Then
                If warehouseId <> 0 Then
                    sqlstring += " AND EXISTS (SELECT 1 FROM terpWarehousesPlacesItems WHERE"
                    sqlstring += " WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID = PurchaseDocumentItem_ID"
                    sqlstring += " AND WarehousePlaceItem_Warehouse_ID = " + CStr(warehouseId) + ")"
                Else
                    sqlstring += " AND PurchaseDocument_CompanySite_ID = " + companySiteId.ToString
                End If
            Else
                sqlstring += " AND PurchaseDocument_Company_ID = " + companyId.ToString
            End If

            sqlstring += " GROUP BY PurchaseDocumentItem_Product_ID, PurchaseDocumentItem_ProductVariant_ID"

            ' Expands the placeholders before the query runs; this query is not cached.
            sqlstring = BW2Browser.Portal.CurrentInstance.Application.StartItem.ReplaceSQL(sqlstring, False, Nothing, False)
            Dim tableProducts As OblaTec.BW2Browser.Tools.Table = BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate(sqlstring)
            If Not tableProducts Is Nothing AndAlso tableProducts.RowCount > 0 Then
                For rowIndex As Integer = 0 To tableProducts.RowCount - 1
                    Dim productId As Long = CLng(tableProducts.GetValue(rowIndex, "PurchaseDocumentItem_Product_ID"))
                    Dim productVariantId As Long = CLng(tableProducts.GetValue(rowIndex, "PurchaseDocumentItem_ProductVariant_ID"))

                    Dim priceInfo = result.GetProductInfo(productId, productVariantId, True)

                    ' Rounded to the base currency's decimal places, e.g. 11.4567 becomes 11.46
                    ' with two places.
                    priceInfo.AveragePurchasePrice = Math.Round(CDec(tableProducts.GetValue(rowIndex, "AveragePrice")), Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.DecimalPlaces)
                Next
            End If

            ts.TraceEvent(TraceEventType.Information, 0, "Price calculation found arrival documents for {0} products in the estimated date rage [{1:yyyy-MM-dd}, {2:yyyy-MM-dd}]. Company site filter {3}, warehouse filter {4}", tableProducts.RowCount, fromDate, toDate, companySiteId, warehouseId)

			Me.ProgressBarPercent = 30

			' Calculate average selling prices
			Dim sqlSubPart As String
			' Shared prefix for the three sales branches: sums per variant, warehouse-managed
			' only, date range and site or company scope. It ends inside the WHERE clause, so each
			' branch can append its own AND conditions.
			sqlSubPart = "SELECT SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID" +
						 ", SUM(SalesDocumentItem_AmountBC) AS TotalAmount, SUM(SalesDocumentItem_Quantity) AS TotalQuantity" +
						 " FROM terpSalesDocumentsItems" +
						 " JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID" +
						 " JOIN terpProductsVariants ON SalesDocumentItem_ProductVariant_ID = ProductVariant_ID AND ProductVariant_WarehouseManaged = 1" +
						 " WHERE SalesDocument_Date >= " + BusinessProperty.GetTimeStamp(fromDate.Date, DateFormat.GeneralDate)


			sqlSubPart += " AND SalesDocument_Date < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate)

			If companySiteId <> 0 Then
				sqlSubPart += " AND SalesDocument_CompanySite_ID = " + companySiteId.ToString
			Else
				sqlSubPart += " AND SalesDocument_Company_ID = " + companyId.ToString
			End If

			' CTE with three UNION ALL branches that count sales lines linked to warehouse items
			' by delivery note, invoice or goods issue, each limited by a status. The outer query
			' adds the branch totals per variant before dividing. Example: 5 units for 60 plus 3
			' units for 36 give 96 / 8 = 12.00. HAVING drops a zero total quantity so the division
			' cannot be by zero.
			sqlstring = "WITH articleData AS ("
            sqlstring += sqlSubPart
            sqlstring += " AND SalesDocument_BOID = [{GetItemIDByGUID(4bf5a123-8cee-46fa-b135-6c2ea558c3fc)}]"
            sqlstring += " AND EXISTS (SELECT 1 FROM terpWarehousesPlacesItems "
            sqlstring += " WHERE WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID = SalesDocumentItem_ID"
            sqlstring += " AND WarehousePlaceItem_Status_Dimension_ID = [{GetItemIDByGUID(68C1A029-B8AE-45BD-B2C7-EF910461B5E6)}]"
            ' The warehouse filter applies here even without a site, unlike the purchase query.
            If warehouseId <> 0 Then
                sqlstring += " AND WarehousePlaceItem_Warehouse_ID = " + CStr(warehouseId)
            End If
            sqlstring += ") GROUP BY SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID"
            sqlstring += " UNION ALL "
            sqlstring += sqlSubPart
            sqlstring += " AND SalesDocument_BOID = [{GetItemIDByGUID(7265cc81-e817-4790-a3eb-3a7a048498ce)}]"
            sqlstring += " AND EXISTS (SELECT 1 FROM terpWarehousesPlacesItems "
            sqlstring += " WHERE WarehousePlaceItem_Invoice_SalesDocumentItem_ID = SalesDocumentItem_ID"
            sqlstring += " AND WarehousePlaceItem_Status_Dimension_ID = [{GetItemIDByGUID(68C1A029-B8AE-45BD-B2C7-EF910461B5E6)}]"
            If warehouseId <> 0 Then
                sqlstring += " AND WarehousePlaceItem_Warehouse_ID = " + CStr(warehouseId)
            End If
            sqlstring += ") GROUP BY SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID"
            sqlstring += " UNION ALL "
            sqlstring += sqlSubPart
            ' Unlike the first two branches, this one has no document business object filter; the
            ' goods-issue link and its status alone decide.
            sqlstring += " AND EXISTS (SELECT 1 FROM terpWarehousesPlacesItems "
            sqlstring += " WHERE WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID = SalesDocumentItem_ID"
            sqlstring += " AND WarehousePlaceItem_Status_Dimension_ID = [{GetItemIDByGUID(7b993d00-5e9e-4f58-b525-bd89c66a3ac4)}]"
            If warehouseId <> 0 Then
                sqlstring += " AND WarehousePlaceItem_Warehouse_ID = " + CStr(warehouseId)
            End If
            sqlstring += ") GROUP BY SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID"
            sqlstring += ")"
            sqlstring += " SELECT SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID,"
            sqlstring += " SUM(TotalAmount) / SUM(TotalQuantity)  AS AveragePrice"
            sqlstring += " FROM articleData"
            sqlstring += " GROUP BY SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID"
            sqlstring += " HAVING SUM(TotalQuantity) <> 0"

            ' Resolves the business object and status placeholders in all three branches.
            sqlstring = BW2Browser.Portal.CurrentInstance.Application.StartItem.ReplaceSQL(sqlstring, False, Nothing, False)
            tableProducts = BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate(sqlstring)
			If Not tableProducts Is Nothing AndAlso tableProducts.RowCount > 0 Then
				For rowIndex As Integer = 0 To tableProducts.RowCount - 1
					Dim productId As Long = CLng(tableProducts.GetValue(rowIndex, "SalesDocumentItem_Product_ID"))
					Dim productVariantId As Long = CLng(tableProducts.GetValue(rowIndex, "SalesDocumentItem_ProductVariant_ID"))

					Dim priceInfo = result.GetProductInfo(productId, productVariantId, True)

					priceInfo.AverageSellingPrice = Math.Round(CDec(tableProducts.GetValue(rowIndex, "AveragePrice")), Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.DecimalPlaces)
				Next
			End If

            ts.TraceEvent(TraceEventType.Information, 0, "Price calculation found sales documents for {0} products in the estimated date rage [{1:yyyy-MM-dd}, {2:yyyy-MM-dd}]. Company site filter {3}, warehouse filter {4}", tableProducts.RowCount, fromDate, toDate, companySiteId, warehouseId)

            'availble product
			Me.ProgressBarPercent = 60

			' Items count as in stock when they arrived before the day after toDate and were
			' neither sold nor reserved for assembly by a document dated before then. Quantities
			' are summed per variant, and the stored average prices, or 0.0 when absent, come
			' along as fallback. The inner join to the calculated-prices table leaves out variants
			' without a row there.
			sqlstring = "SELECT WarehousePlaceItem_Product_ID, WarehousePlaceItem_ProductVariant_ID, SUM(WarehousePlaceItem_Quantity) AS ItemsOnStock" +
						", COALESCE(MIN(ProductVariantCalculatedPrice_AveragePurchasePrice), 0.0) AS AveragePurchasePrice" +
						", COALESCE(MIN(ProductVariantCalculatedPrice_AverageSellingPrice), 0.0) As AverageSellingPrice" +
						" FROM terpWarehousesPlacesItems" +
						" JOIN terpProductsVariants ON WarehousePlaceItem_ProductVariant_ID = ProductVariant_ID" +
						" JOIN twofProductsVariantsCalculatedPrices ON ProductVariant_ID = ProductVariantCalculatedPrice_ID" +
						" WHERE WarehousePlaceItem_DateIn < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate) +
						" AND NOT EXISTS (SELECT 1 FROM terpSalesDocumentsItems JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID WHERE SalesDocument_Date < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate) +
						 " AND (WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID = SalesDocumentItem_ID OR WarehousePlaceItem_Invoice_SalesDocumentItem_ID = SalesDocumentItem_ID OR WarehousePlaceItem_GoodsIssue_SalesDocumentItem_ID = SalesDocumentItem_ID))" +
						" AND NOT EXISTS (SELECT 1 FROM twofAssemblingDocumentsItems JOIN twofAssemblingDocuments ON AssemblingDocumentItem_AssemblingDocument_ID = AssemblingDocument_ID WHERE AssemblingDocument_Date < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate) +
						 " AND WarehousePlaceItem_ReservedBy_AssemblingDocumentItem_ID = AssemblingDocumentItem_ID)"

			' Same scope rules as the purchase query: warehouse when a site is chosen, else site,
			' else company.
			If companySiteId <> 0 Then
				If warehouseId <> 0 Then
					sqlstring += " AND WarehousePlaceItem_Warehouse_ID = " + CStr(warehouseId)
				Else
					sqlstring += " AND WarehousePlaceItem_CompanySite_ID = " + companySiteId.ToString
				End If
			Else
				sqlstring += " AND WarehousePlaceItem_Company_ID = " + companyId.ToString
			End If

			sqlstring += " GROUP BY WarehousePlaceItem_Product_ID, WarehousePlaceItem_ProductVariant_ID"

			' This query has no placeholders, so it is not passed through ReplaceSQL.
			tableProducts = BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate(sqlstring)
            ts.TraceEvent(TraceEventType.Information, 0, "Price calculation found warehouse items for {0} products in the estimated date rage [{1:yyyy-MM-dd}, {2:yyyy-MM-dd}]. Company site filter {3}, warehouse filter {4}", tableProducts.RowCount, fromDate, toDate, companySiteId, warehouseId)

            ' Counts variants that appear only in stock, with neither purchases nor sales in the
            ' period.
            Dim count As Integer = 0
			If Not tableProducts Is Nothing AndAlso tableProducts.RowCount > 0 Then
				For rowIndex As Integer = 0 To tableProducts.RowCount - 1
					Dim productId As Long = CLng(tableProducts.GetValue(rowIndex, "WarehousePlaceItem_Product_ID"))
					Dim productVariantId As Long = CLng(tableProducts.GetValue(rowIndex, "WarehousePlaceItem_ProductVariant_ID"))

					' A variant not yet in the results is added with its stored prices, taken as
					' they are and not rounded; a variant already present keeps its calculated
					' selling price.
					Dim priceInfo = result.GetProductInfo(productId, productVariantId, False)

					If priceInfo Is Nothing Then
                        priceInfo = result.GetProductInfo(productId, productVariantId, True)
                        priceInfo.AveragePurchasePrice = CDec(tableProducts.GetValue(rowIndex, "AveragePurchasePrice"))
                        priceInfo.AverageSellingPrice = CDec(tableProducts.GetValue(rowIndex, "AverageSellingPrice"))
                        count += 1
                    End If

					' Quantities come only from this query, so variants with purchases or sales
					' but no stock keep 0 items and a stock value of 0. A calculated purchase
					' price of 0 or below is replaced by the stored one.
					priceInfo.ItemsOnStock = CDec(tableProducts.GetValue(rowIndex, "ItemsOnStock"))
					If priceInfo.AveragePurchasePrice <= 0 Then
						priceInfo.AveragePurchasePrice = CDec(tableProducts.GetValue(rowIndex, "AveragePurchasePrice"))
					End If
				Next
            End If
            ts.TraceEvent(TraceEventType.Information, 0, "Price calculation found warehouse items for {0} products that have neither goods arrivals nor goods issues in the estimated date rage", count)

            ts.TraceEvent(TraceEventType.Information, 0, "Price calculation loaded information on {0} products in the estimated date rage [{1:yyyy-MM-dd}, {2:yyyy-MM-dd}]", result.Count, fromDate, toDate)
			Return result
		End Function

        ''' <summary>
        ''' Non-stock results come from two queries, purchase and selling averages, limited to
        ''' variants that are not warehouse-managed. No quantities are loaded, so ItemsOnStock and
        ''' StockValue stay 0, and there is no warehouse scope. Progress is set to 50 in between.
        ''' </summary>
        Private Function CalculatePricesForNonStockProducts(companyId As Long, companySiteId As Long, fromDate As Date, toDate As Date) As ProductInfoDictionary
            Dim result As ProductInfoDictionary = Nothing
            Dim sqlstring As String = String.Empty

            result = New ProductInfoDictionary
            result.CompanyId = companyId
            result.CompanySiteId = companySiteId
            result.StartDate = fromDate
            result.EndDate = toDate

            If companyId = 0 Then
                Throw New ArgumentException("CompanyId should not be 0")
            End If

            ' Calculate average purchase prices
            sqlstring = "SELECT PurchaseDocumentItem_Product_ID, PurchaseDocumentItem_ProductVariant_ID,"
            sqlstring &= " SUM(PurchaseDocumentItem_AmountBC) / SUM (PurchaseDocumentItem_Quantity) AS AveragePrice FROM terpPurchaseDocumentsItems"
            sqlstring &= " JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID"
            ' Non-stock purchases come from a different document business object and must have the
            ' status given by the second placeholder.
            sqlstring &= " JOIN terpProductsVariants ON PurchaseDocumentItem_ProductVariant_ID = ProductVariant_ID AND ProductVariant_WarehouseManaged = 0"
            sqlstring &= " WHERE PurchaseDocument_BOID = [{GetItemIDByGUID(21fdb334-c54e-4728-8d08-e2ae00d24156)}]"
            sqlstring &= " AND PurchaseDocument_Status_Dimension_ID = [{GetItemIDByGUID(d9ca7285-0bdd-4e66-b529-3e7829b494d8)}]"

            sqlstring += " AND PurchaseDocument_Date >= " + BusinessProperty.GetTimeStamp(fromDate.Date, DateFormat.GeneralDate)
            sqlstring += " AND PurchaseDocument_Date < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate)

            sqlstring &= " AND PurchaseDocument_ExcludedFromAveragePrice = 0 "

            sqlstring &= " AND PurchaseDocumentItem_Quantity > 0"

            ' Scope is the site when one is chosen, otherwise the whole company.
            If companySiteId <> 0 Then
                sqlstring += " AND PurchaseDocument_CompanySite_ID = " + companySiteId.ToString
            Else
                sqlstring += " AND PurchaseDocument_Company_ID = " + companyId.ToString
            End If

            sqlstring += " GROUP BY PurchaseDocumentItem_Product_ID, PurchaseDocumentItem_ProductVariant_ID"

            sqlstring = BW2Browser.Portal.CurrentInstance.Application.StartItem.ReplaceSQL(sqlstring, False, Nothing, False)
            Dim tableProducts As OblaTec.BW2Browser.Tools.Table = BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate(sqlstring)
            If Not tableProducts Is Nothing AndAlso tableProducts.RowCount > 0 Then
                For rowIndex As Integer = 0 To tableProducts.RowCount - 1
                    Dim productId As Long = CLng(tableProducts.GetValue(rowIndex, "PurchaseDocumentItem_Product_ID"))
                    Dim productVariantId As Long = CLng(tableProducts.GetValue(rowIndex, "PurchaseDocumentItem_ProductVariant_ID"))

                    Dim priceInfo = result.GetProductInfo(productId, productVariantId, True)

                    priceInfo.AveragePurchasePrice = Math.Round(CDec(tableProducts.GetValue(rowIndex, "AveragePrice")), Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.DecimalPlaces)
                Next
            End If

            Me.ProgressBarPercent = 50

            ' Calculate average selling prices
            sqlstring = "SELECT SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID,"
            ' Same weighted average as for purchases, from sales lines of one business object in
            ' one status; the positive-quantity filter below keeps each divisor above 0.
            sqlstring &= " SUM(SalesDocumentItem_AmountBC) / SUM (SalesDocumentItem_Quantity) AS AveragePrice FROM terpSalesDocumentsItems"
            sqlstring &= " JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID"
            sqlstring &= " JOIN terpProductsVariants ON SalesDocumentItem_ProductVariant_ID = ProductVariant_ID AND ProductVariant_WarehouseManaged = 0"
            sqlstring &= " WHERE SalesDocument_BOID = [{GetItemIDByGUID(7265cc81-e817-4790-a3eb-3a7a048498ce)}]"
            sqlstring &= " AND SalesDocument_Status_Dimension_ID = [{GetItemIDByGUID(b255a3d1-216c-43ec-9466-9b1942cd32de)}]"

            sqlstring += " AND SalesDocument_Date >= " + BusinessProperty.GetTimeStamp(fromDate.Date, DateFormat.GeneralDate)
            sqlstring += " AND SalesDocument_Date < " + BusinessProperty.GetTimeStamp(toDate.Date.AddDays(1), DateFormat.GeneralDate)

            If companySiteId <> 0 Then
                sqlstring += " AND SalesDocument_CompanySite_ID = " + companySiteId.ToString
            Else
                sqlstring += " AND SalesDocument_Company_ID = " + companyId.ToString
            End If

            sqlstring &= " AND SalesDocumentItem_Quantity > 0"

            sqlstring += " GROUP BY SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID"

            sqlstring = BW2Browser.Portal.CurrentInstance.Application.StartItem.ReplaceSQL(sqlstring, False, Nothing, False)
            tableProducts = BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate(sqlstring)
            If Not tableProducts Is Nothing AndAlso tableProducts.RowCount > 0 Then
                For rowIndex As Integer = 0 To tableProducts.RowCount - 1
                    Dim productId As Long = CLng(tableProducts.GetValue(rowIndex, "SalesDocumentItem_Product_ID"))
                    Dim productVariantId As Long = CLng(tableProducts.GetValue(rowIndex, "SalesDocumentItem_ProductVariant_ID"))

                    Dim priceInfo = result.GetProductInfo(productId, productVariantId, True)

                    ' Rounded to the base currency's decimal places like the other averages.
                    priceInfo.AverageSellingPrice = Math.Round(CDec(tableProducts.GetValue(rowIndex, "AveragePrice")), Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.DecimalPlaces)
                Next
            End If

            Return result
        End Function


        ''' <summary>
        ''' The item itself serves as the menu provider through the IMenuProvider implementation
        ''' below.
        ''' </summary>
        Public Overloads Overrides Function GetMenuProvider() As IMenuProvider
            Return Me
        End Function

        ''' <summary>
        ''' Providers wrapping the two grids; they are built in OnLayoutComplete, and their
        ''' MenuChanged events are passed on as this item's own.
        ''' </summary>
        Private WithEvents m_TGStockProductsMenuProvider As TreeGridMenuProvider
        Private WithEvents m_TGNonStockProductsMenuProvider As TreeGridMenuProvider

        ''' <summary>
        ''' When a grid's menu changes, MenuChanged is raised again with this item as sender, so the
        ''' host asks this provider again.
        ''' </summary>
        Private Sub m_TGMenuProvider_MenuChanged(sender As Object, args As EventArgs) Handles m_TGNonStockProductsMenuProvider.MenuChanged, m_TGStockProductsMenuProvider.MenuChanged
            RaiseEvent MenuChanged(Me, args)
        End Sub

        ''' <summary>
        ''' Gives the menu for the active page: the stock page gets calculate, save, the grid's
        ''' first menu item and the report, the non-stock page the same without the report, any
        ''' other page nothing. A closed item throws, and an empty grid menu adds a Nothing entry.
        ''' </summary>
        Public Function GetMenus() As IEnumerable(Of MenuItem) Implements IMenuProvider.GetMenus
            If Me.IsClosed Then
                Throw New BW2CancelledException("Item was closed", Nothing)
            End If

            Dim result As IEnumerable(Of MenuItem)

            If Me.Host.Page("MainContainer", "pageStockProducts").Active Then
                result = New MenuItem() {Me.Menus(ActionInventoryCalculate), Me.Menus(ActionInventorySaveResults), m_TGStockProductsMenuProvider.GetMenus().FirstOrDefault(), Me.Menus(ActionInventoryReport)}
            ElseIf Me.Host.Page("MainContainer", "pageNonStockProducts").Active Then
                result = New MenuItem() {Me.Menus(ActionInventoryCalculateNonStock), Me.Menus(ActionInventorySaveResultsNonStock), m_TGNonStockProductsMenuProvider.GetMenus().FirstOrDefault()}
            Else
                result = New MenuItem() {}
            End If

            Return result
        End Function

        ''' <summary>
        ''' Raised on page activation, after each menu action and when a grid menu changes, so the
        ''' host can reload GetMenus.
        ''' </summary>
        Public Event MenuChanged As IMenuProvider.MenuChangedEventHandler Implements IMenuProvider.MenuChanged
        ''' <summary>
        ''' "ObjectActions" together with all six action keys; every key handled in OnMenuItemClick
        ''' appears here.
        ''' </summary>
        Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
            Return New String() {"ObjectActions", ActionInventoryCalculate, ActionInventorySaveResults, ActionInventoryReport, ActionInventoryCalculateNonStock, ActionInventorySaveResultsNonStock}
        End Function

        ''' <summary>
        ''' Names the business object this provider belongs to, taken from the item's own business
        ''' object.
        ''' </summary>
        Public Overloads Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
            Return Me.BusinessObject.GUID
        End Function
    End Class
End Namespace
