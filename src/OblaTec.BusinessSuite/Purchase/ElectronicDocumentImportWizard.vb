' A wizard that turns an e-billing XML document, passed in through runtime properties together
' with an account and an attachment, into a purchase invoice or credit note. During layout it
' parses the XML, fixes the document type from the sign of the total, and fills two grids: header
' fields and item lines. Each line is matched to a product variant in the ProductVariants array,
' which runs parallel to the parsed rows and is shared by grid filling, the popup menus and the
' import. Popup menus open browse dialogs that change the account, company, site, project or a
' line's product. ImportAndSave then writes the document, its lines, an optional payment detail
' and new product/account relations into one transactional script that runs only at the end.
Imports Nortavex
Imports Nortavex.ObjectModel
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.BW2Client.Extensions
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Purchase.Documents
Imports Nortavex.Business
Imports Nortavex.Business.Taxes
Imports Nortavex.Connectivity.eBilling.Interfaces
Imports OblaTec.BusinessSuite.Purchase.Search.Operations

Namespace Purchase
	''' <summary>
	''' Wizard form: the caller sets the Runtime_* properties, then layout parses the XML, and the
	''' import runs from the ImportAndSave menu item.
	''' </summary>
	Public Class ElectronicDocumentImportWizard
		Inherits BusinessSuiteBase

		''' <summary>
		''' Used only by ImportAndSave, to trace a user cancellation or a failed import.
		''' </summary>
		Private Shared ReadOnly ts As New TraceSource("Business.Logistics")

		''' <summary>
		''' Account of the document; 0 means none is chosen yet. ImportAndSave refuses 0, and
		''' product resolution needs it to be non-zero.
		''' </summary>
		Private m_AccountId As Long
		''' <summary>
		''' Id of the attachment document holding the original file. ImportAndSave copies it onto
		''' the new document.
		''' </summary>
		Private m_AttachmentId As Long
		''' <summary>
		''' 0 until resolved from the user's companies or picked through the SelectCompany menu.
		''' ImportAndSave refuses 0.
		''' </summary>
		Private m_CompanyId As Long
		''' <summary>
		''' Tied to m_CompanyId: changing the company re-resolves the site, and the site browse is
		''' limited to the current company.
		''' </summary>
		Private m_CompanySiteId As Long
		''' <summary>
		''' Optional. It is written to the document only when non-zero.
		''' </summary>
		Private m_ProjectId As Long


		''' <summary>
		''' Set by SetEDocumentType. Only the Invoice value makes ImportAndSave look up or create an
		''' IBAN payment detail.
		''' </summary>
		Private m_EDocumentType As ElectronicDocumentType
		''' <summary>
		''' Parsed XML data. Its Rows are indexed in step with ProductVariants and with the line
		''' grid rows, except in account-product mode.
		''' </summary>
		Private m_Data As EBillingData

		''' <summary>
		''' Property defines use of Account_Purchase_Product_ID and Account_Purchase_ProductVariant_ID. If Account_Purchase_Product_ID = 0, this value is False
		''' </summary>
		Private m_UseAccountPurchaseProductID As Boolean

		''' <summary>
		''' Created in OnCreate, so it exists before SetEDocumentType changes its caption during
		''' OnLayoutComplete.
		''' </summary>
		Private m_CreateMenuItem As BW2Browser.Tools.MenuItem
		''' <summary>
		''' Object GUID of the invoice or credit note to create. SetEDocumentType chooses it.
		''' </summary>
		Private m_DocumentToBeCreatedGuid As String
		''' <summary>
		''' Both calculators come from the container when the wizard is constructed. They are used
		''' for tax-inclusive checks and for currency rounding.
		''' </summary>
		Private ReadOnly taxCalculator As ITaxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)
		Private ReadOnly currencyCalculator As ICurrencyCalculator = ContainerFactory.GetItem(Of ICurrencyCalculator)
		''' <summary>
		''' Itemidx, ProductId, ProductVariantId, TaxCodeId
		''' </summary>
		Private ProductVariants() As (productId As Long, productVariantId As Long, taxCodeId As Long)

		''' <summary>
		''' Currency id resolved from the parsed currency code. Every price and amount rounding uses
		''' it.
		''' </summary>
		Private m_currencyId As Long

		''' <summary>
		''' Assigned in OnLayout. Every later grid method assumes both grids already exist.
		''' </summary>
		Private headerTreeGrid As TreeGrid
		Private linesTreeGrid As TreeGrid

		''' <summary>
		''' Registers the runtime properties the caller fills before layout, plus the menu items
		''' that the popups and the toolbar use.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			Properties.Add("Runtime_XML",
				   BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_Account_ID",
				   BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_Activity_ID",
				   BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_Attachment_ID",
				   BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)

			'Menu
			Menus.Add("SelectCompany", "SelectCompany", "Browse_Form")
			' These browse menus are never shown directly. OnControlEvent adds them to grid
			' popups, and OnMenuItemClick handles their keys.
			Menus.Add("SelectCompanySite", "SelectCompanySite", "Browse_Form")
			Menus.Add("SelectAccount", "SelectAccount", "Browse_Form")
			Menus.Add("SelectProject", "SelectProject", "Browse_Form")
			Menus.Add("SelectProductVariant", "SelectProductVariant", "Browse_Form")
			Menus.Add("SelectProduct", "SelectProduct", "Browse_Form")

			'General Menues
			m_CreateMenuItem = Menus.Add("ImportAndSave", "CreateInvoice", "folder_saveto")


			' Starts with no selection. OnLayoutComplete later resolves the real company and site.
			m_CompanyId = 0
			m_CompanySiteId = 0
			m_ProjectId = 0

		End Sub

		''' <summary>
		''' Caches the two grids and turns off their built-in actions, so only the popups built in
		''' OnControlEvent offer commands.
		''' </summary>
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			headerTreeGrid = DirectCast(Host.Control("TGHeader"), TreeGrid)
			headerTreeGrid.EnableActions = False
			linesTreeGrid = DirectCast(Host.Control("TGLines"), TreeGrid)
			linesTreeGrid.EnableActions = False
		End Sub

		''' <summary>
		''' Order matters here. The runtime properties must be read before parsing. SetEDocumentType
		''' needs the parsed total. The grid columns must exist before any row is filled.
		''' OnAccountIdChanged must size ProductVariants before the line rows, which index it, are
		''' filled.
		''' </summary>
		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()
			m_AccountId = CType(Properties("Runtime_Account_ID").Value, Long)
			m_AttachmentId = CType(Properties("Runtime_Attachment_ID").Value, Long)

			' The company comes from the current user and the site from that company. Either may
			' stay 0 when there is no unambiguous choice, and the user must then pick one.
			m_CompanyId = GetCompany(Portal.CurrentInstance.User.ID)
			m_CompanySiteId = GetCompanySite(m_CompanyId)
			m_ProjectId = 0

			Dim importXml As String = CType(Properties("Runtime_XML").Value, String)
			m_Data = ParseEBillingXml(importXml)
			' The currency must be known before the lines are filled, because GetPriceAndDiscount
			' rounds with it.
			m_currencyId = currencyCalculator.GetCurrency(m_Data.CurrencyCode).Id

			SetEDocumentType(m_Data)
			CreateLayoutTreeGrids()
			FillHeaderTreeGrid(m_Data)
			' Resolves products for the initial account and fills the line grid in the same call.
			OnAccountIdChanged()

			' The preview form may not be hosted yet. LoadAttachment is also called from the
			' preview's own layout, so whichever layout finishes later loads the file.
			If (ScanPreview IsNot Nothing) Then
				ScanPreview.LoadAttachment()
			End If
		End Sub

		''' <summary>
		''' The factory picks a parser for this particular XML, and that parser then parses the same
		''' string.
		''' </summary>
		Private Function ParseEBillingXml(xml As String) As EBillingData
			Return ContainerFactory.GetItem(Of IZugferdParserFactory)().GetZugferdParser(xml).ParseEBillingXml(xml)
		End Function

		''' <summary>
		''' Writes twelve fixed rows. OnMenuItemClick updates rows 0 to 3 by index (account,
		''' company, site, project), so those positions must not move.
		''' </summary>
		Private Sub FillHeaderTreeGrid(data As EBillingData)
			If data Is Nothing Then Return

			Dim t As Table = headerTreeGrid.InnerTable
			t.Rows.Add(12)
			' For the account, the parsed and selected values are the same name. For company, site
			' and project the parsed value stays empty because the XML does not supply them.
			FillHeaderTableRow(t, 0, "Account_ID", Portal.Cache.GetItemTextMedium(m_AccountId), Portal.Cache.GetItemTextMedium(m_AccountId))
			FillHeaderTableRow(t, 1, "Company_ID", "", Portal.Cache.GetItemTextMedium(m_CompanyId))
			FillHeaderTableRow(t, 2, "CompanySite_ID", "", Portal.Cache.GetItemTextMedium(m_CompanySiteId))
			FillHeaderTableRow(t, 3, "Project_ID", "", Portal.Cache.GetItemTextMedium(m_ProjectId))
			FillHeaderTableRow(t, 4, "DocumentDate", data.DocumentDate, data.DocumentDate)
			FillHeaderTableRow(t, 5, "DateDue", data.DateDue, data.DateDue)
			FillHeaderTableRow(t, 6, "SWIFTBIC", data.CreditorBic, data.CreditorBic)
			FillHeaderTableRow(t, 7, "IbanNumber", data.CreditorIban, data.CreditorIban)
			FillHeaderTableRow(t, 8, "ClearingNumber", data.CreditorClearingNumber, data.CreditorClearingNumber)
			' Amounts are shown as absolute values with two decimals, so a credit note's negative
			' total appears as a positive number.
			FillHeaderTableRow(t, 9, "Amount", data.Amount, data.Amount, True)
			FillHeaderTableRow(t, 10, "AmountTax", data.AmountTax, data.AmountTax, True)
			FillHeaderTableRow(t, 11, "_Currency_Id", data.CurrencyCode, data.CurrencyCode)
		End Sub

		''' <summary>
		''' Rebuilds the row set only when the count changes, then overwrites every row. Each row
		''' reads ProductVariants at the same index, so that array must already have been sized by
		''' OnAccountIdChanged.
		''' </summary>
		Private Sub FillLinesTreeGrid(data As EBillingData)
			Dim t As Table = linesTreeGrid.InnerTable
			' In account-product mode the whole document becomes one summary line: quantity 1, net
			' = total − tax, and a price equal to that net.
			If m_UseAccountPurchaseProductID Then
				'If we take data from account, lines must be in one line with summary information 
				If t.Rows.Count <> 1 Then
					t.DeleteAllRows()
					t.Rows.Add(1)
				End If

				Dim row = New EBillingDataRow
				' Example: total 119 and tax 19 give net 100 and a price of 100.
				row.AmountNet = data.Amount - data.AmountTax
				row.AmountTax = data.AmountTax
				row.PriceNetBeforeDiscount = data.Amount - data.AmountTax
				row.Quantity = 1

				FillLinesTableRow(t, 0, row)
			Else
				' A missing data object or missing rows gives zero lines instead of an error.
				Dim rowCount = If(data?.Rows IsNot Nothing, data.Rows.Count(), 0)
				If t.Rows.Count <> rowCount Then
					t.DeleteAllRows()
					t.Rows.Add(rowCount)
				End If
				For rowIndex As Integer = 0 To rowCount - 1
					FillLinesTableRow(t, rowIndex, data.Rows(rowIndex))
				Next
			End If
			' Pushes the changed inner table to the visible grid.
			linesTreeGrid.RefreshDataLocal()
		End Sub

		''' <summary>
		''' Defines the columns once. The fill methods and OnControlEvent (which reads Field_Code)
		''' rely on these exact names.
		''' </summary>
		Private Sub CreateLayoutTreeGrids()
			Dim ht As Table = headerTreeGrid.InnerTable
			Dim lt As Table = linesTreeGrid.InnerTable
			'Header TreeGrid (Table name: TGHeader)
			ht.Columns.Add("Field_Id", DataTypeEnum.tLong)
			' Field_Code holds the raw field key that the popup handler compares against.
			' Field_Name holds its translated caption.
			ht.Columns.Add("Field_Name", DataTypeEnum.tString)
			ht.Columns.Add("Field_Code", DataTypeEnum.tString)
			ht.Columns.Add("Field_ParsedValue", DataTypeEnum.tString)
			ht.Columns.Add("Field_SelectedValue", DataTypeEnum.tString)

			'Lines TreeGrid (Table name: TGLines)
			lt.Columns.Add("Field_Id", DataTypeEnum.tLong)
			' The product id columns show the resolved ids from ProductVariants next to the codes
			' parsed from the XML.
			lt.Columns.Add("Field_ProductCode", DataTypeEnum.tString)
			lt.Columns.Add("Field_ProductVariantCode", DataTypeEnum.tString)
			lt.Columns.Add("Field_Product_Id", DataTypeEnum.tLong)
			lt.Columns.Add("Field_ProductVariant_Id", DataTypeEnum.tLong)
			lt.Columns.Add("Field_UnitCode", DataTypeEnum.tString)
			lt.Columns.Add("Field_Quantity", DataTypeEnum.tDouble)
			lt.Columns.Add("Field_Prize", DataTypeEnum.tDouble)
			lt.Columns.Add("Field_DiscountPercent", DataTypeEnum.tDouble)
			lt.Columns.Add("Field_Amount", DataTypeEnum.tDouble)
			lt.Columns.Add("Field_AmountTax", DataTypeEnum.tDouble)
			lt.Columns.Add("Field_TaxPercent", DataTypeEnum.tDouble)
			lt.Columns.Add("Field_Text", DataTypeEnum.tString)

		End Sub

		''' <summary>
		''' Field_Id equals the row number, which is the position that OnMenuItemClick writes back
		''' to.
		''' </summary>
		Private Sub FillHeaderTableRow(t As Table, rowNumber As Integer, fieldName As String, parsedValue As Object, selectedValue As Object, Optional isDecimal As Boolean = False)
			t.SetValue(rowNumber, "Field_Id", rowNumber)
			t.SetValue(rowNumber, "Field_Code", fieldName)
			t.SetValue(rowNumber, "Field_Name", Portal.Translation.GetFieldCaption(fieldName, Portal.User.CurrentLanguage))
			If isDecimal Then
				' CDec followed by Abs and "N2": a parsed −119.5 is shown as 119.50, with the
				' current culture's separators.
				t.SetValue(rowNumber, "Field_ParsedValue", Math.Abs(CDec(parsedValue)).ToString("N2"))
				t.SetValue(rowNumber, "Field_SelectedValue", Math.Abs(CDec(selectedValue)).ToString("N2"))
			Else
				t.SetValue(rowNumber, "Field_ParsedValue", parsedValue)
				t.SetValue(rowNumber, "Field_SelectedValue", selectedValue)
			End If
		End Sub

		''' <summary>
		''' Price and discount come from GetPriceAndDiscount, using the line's tax code. Amounts are
		''' shown as absolute values, so credit-note lines show positive figures.
		''' </summary>
		Private Sub FillLinesTableRow(t As Table, rowNumber As Integer, rowData As EBillingDataRow)
			Dim fromPriceAndDiscount = GetPriceAndDiscount(rowData, ProductVariants(rowNumber).taxCodeId)
			t.SetValue(rowNumber, "Field_Id", rowNumber)
			t.SetValue(rowNumber, "Field_ProductCode", rowData.ProductCode)
			t.SetValue(rowNumber, "Field_ProductVariantCode", rowData.ProductVariantCode)
			t.SetValue(rowNumber, "Field_Product_Id", ProductVariants(rowNumber).productId)
			t.SetValue(rowNumber, "Field_ProductVariant_Id", ProductVariants(rowNumber).productVariantId)
			t.SetValue(rowNumber, "Field_UnitCode", rowData.UnitCode)
			t.SetValue(rowNumber, "Field_Quantity", rowData.Quantity)
			t.SetValue(rowNumber, "Field_Prize", fromPriceAndDiscount.Item1)
			t.SetValue(rowNumber, "Field_DiscountPercent", fromPriceAndDiscount.Item2)
			t.SetValue(rowNumber, "Field_Amount", Math.Abs(rowData.AmountNet))
			t.SetValue(rowNumber, "Field_AmountTax", Math.Abs(rowData.AmountTax))
			t.SetValue(rowNumber, "Field_TaxPercent", rowData.TaxPercent)
			t.SetValue(rowNumber, "Field_Text", rowData.Text)
		End Sub

		''' <summary>
		''' Returns the unit price as the invoice line will carry it, and the discount as a
		''' percentage of that price. The percentage is compared later against the values recomputed
		''' in CreateLineToDbScript.
		''' </summary>
		Private Function GetPriceAndDiscount(itemData As EBillingDataRow, taxCodeId As Long) _
			As (price As Decimal, priceDiscount As Decimal)
			Dim r As New Func(Of Decimal)(Function()
				' For a tax-inclusive code, the net tax on the discounted price (x −
				' PriceDiscount) is added on top of the net price. The result is then rounded to
				' purchase precision in the document currency.
				Dim x As Decimal = Math.Abs(itemData.PriceNetBeforeDiscount)
				Dim result As Decimal = If(taxCalculator.IsInclusive(taxCodeId),
											x + taxCalculator.GetTaxNet(taxCodeId, x - itemData.PriceDiscount),
											x)
				Return currencyCalculator.RoundPurchaseAmount(result, m_currencyId).Value
			End Function)

			Dim a As Decimal = r()
			' Example: price 50 and PriceDiscount 5 give 10 percent. A price of 0 gives 0 percent
			' instead of dividing by zero.
			Dim d As Decimal = If(a = 0, 0, 100 * itemData.PriceDiscount / a)
			Return (a, d)
		End Function

		Protected Overrides Sub OnFillToolBar()
			MyBase.OnFillToolBar()
			' Places the create-invoice/credit-note item on the wizard toolbar.
			Host.ToolBar.Add(m_CreateMenuItem, True)
		End Sub

		''' <summary>
		''' Builds context menus for the two grids. Only events from other controls, or other event
		''' types, reach the base handler.
		''' </summary>
		Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
			If sender.Name = "TGHeader" AndAlso TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
				Dim tg As TreeGrid = CType(sender, TreeGrid)
				Dim args As OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu)
				' RowIndex is −1 when the click is outside any row, so no menu is added then.
				If args.RowIndex > -1 AndAlso args.RowIndex < tg.InnerTable.RowCount Then
					' The menu is chosen from the row's Field_Code rather than its position, so
					' the translated captions do not matter.
					Dim fieldName = CStr(tg.InnerTable.GetValue(args.RowIndex, "Field_Code"))
					If "Company_ID".Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) Then
						args.MenuBar.AddSeparator()
						args.MenuBar.Add(Menus("SelectCompany"))
					ElseIf "CompanySite_ID".Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) Then
						args.MenuBar.AddSeparator()
						args.MenuBar.Add(Menus("SelectCompanySite"))
					ElseIf "Account_ID".Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) Then
						args.MenuBar.AddSeparator()
						args.MenuBar.Add(Menus("SelectAccount"))
					ElseIf "Project_ID".Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) Then
						args.MenuBar.AddSeparator()
						args.MenuBar.Add(Menus("SelectProject"))
					End If
				End If
			ElseIf sender.Name = "TGLines" AndAlso TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
				' In account-product mode the single summary line has no product choice, so its
				' popup gets no product items. This also keeps the product menus from being used
				' on that line.
				If Not m_UseAccountPurchaseProductID Then
					Dim tg As TreeGrid = CType(sender, TreeGrid)
					Dim args = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu)
					If args.RowIndex > -1 AndAlso args.RowIndex < tg.InnerTable.RowCount Then
						args.MenuBar.AddSeparator()
						args.MenuBar.Add(Menus("SelectProduct"))
						args.MenuBar.Add(Menus("SelectProductVariant"))
						' Marks the popup as handled after adding the product items. The header
						' branch leaves Handled unset.
						args.Handled = True
					End If
				End If
			Else
				MyBase.OnControlEvent(sender, e)
			End If
		End Sub

		''' <summary>
		''' Decides between two modes. If the account has no purchase product, each line is matched
		''' to a product from its own codes. Otherwise one line uses the account's product. Either
		''' way the arrays and the grid are rebuilt, so earlier manual picks are discarded.
		''' </summary>
		Private Sub OnAccountIdChanged()
			Dim accountPurchaseProduct = GetAccountPurchaseProduct()
			If accountPurchaseProduct.productId = 0 AndAlso accountPurchaseProduct.productVariantId = 0 Then
				' With no rows, rowCount is 0 and ReDim to −1 produces an empty array.
				Dim rowCount As Integer = If(m_Data?.Rows?.Count(), 0)
				ReDim ProductVariants(rowCount - 1)
				For i As Integer = 0 To rowCount - 1
					' Lines without a variant code are matched by product code alone.
					' updateGridValue is False because the whole grid is refilled at the end.
					If String.IsNullOrEmpty(m_Data.Rows(i).ProductVariantCode) Then
						SetProductId(i, GetProductByReference(m_Data.Rows(i).ProductCode, m_AccountId), False)
					Else
						SetProductVariantId(i, GetProductVariantByReference(m_Data.Rows(i).ProductCode, m_Data.Rows(i).ProductVariantCode, m_AccountId), False)
					End If
				Next i

				m_UseAccountPurchaseProductID = False
			Else
				' A single entry for the summary line. A configured variant takes precedence over
				' the product.
				ReDim ProductVariants(0)
				If accountPurchaseProduct.productVariantId <> 0 Then
					SetProductVariantId(0, accountPurchaseProduct.productVariantId, False)

				Else
					SetProductId(0, accountPurchaseProduct.productId, False)
				End If
				m_UseAccountPurchaseProductID = True
			End If
			FillLinesTreeGrid(m_Data)
		End Sub

		''' <summary>
		''' The base handler runs first, then the wizard's own keys. Each selection takes effect
		''' only when the browse returns a non-zero id that differs from the current one.
		''' </summary>
		Protected Overrides Sub OnMenuItemClick(key As String, button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClick(key, button)

			Select Case key
				Case "SelectAccount"
					Dim accountId As Long = Browse(Nortavex.Business.Constants.Accounts.Groups.Accounts.Guid)
					If accountId <> 0 AndAlso m_AccountId <> accountId Then
						' Row 0 of the header grid is the account row. A new account re-runs
						' product matching and may switch between per-line and account-product
						' mode.
						headerTreeGrid.InnerTable.SetValue(0, "Field_SelectedValue", Portal.Cache.GetItemTextMedium(accountId))
						m_AccountId = accountId
						OnAccountIdChanged()
					End If

				Case "SelectCompany"
					Dim personnelId = Portal.User.ID
					' Limits the browse to active companies linked to the user, either directly on
					' the personnel record or through the personnel/company table. GetCompany uses
					' the same condition.
					Dim objectFilter = "Company_Active=1 AND Company_ID IN (SELECT Personnel_Company_ID AS Company_ID FROM terpPersonnels WHERE Personnel_ID = " & personnelId & " UNION  " &
									   "SELECT PersonnelCompany_Company_ID AS Company_ID FROM terpPersonnelsCompanies WHERE PersonnelCompany_Personnel_ID = " & personnelId & ")"
					Dim companyId As Long = Browse(Nortavex.Business.Constants.Organization.Groups.Companies.Guid, 0, objectFilter)
					If companyId <> 0 AndAlso m_CompanyId <> companyId Then
						headerTreeGrid.InnerTable.SetValue(1, "Field_SelectedValue", Portal.Cache.GetItemTextMedium(companyId))
						m_CompanyId = companyId
						' A new company invalidates the site. The re-resolved site may be 0 if the
						' company has no active site or has several, and row 2 is updated to
						' match.
						m_CompanySiteId = GetCompanySite(m_CompanyId)
						headerTreeGrid.InnerTable.SetValue(2, "Field_SelectedValue", Portal.Cache.GetItemTextMedium(m_CompanySiteId))
					End If

				Case "SelectCompanySite"
					' Offers only the active sites of the currently selected company.
					Dim objectFilter As String = "CompanySite_Active=1 AND CompanySite_Company_Id=" & m_CompanyId
					Dim companySiteId As Long = Browse(Nortavex.Business.Constants.Organization.Groups.CompanySites.Guid, 0, objectFilter)
					If companySiteId <> 0 AndAlso m_CompanySiteId <> companySiteId Then
						headerTreeGrid.InnerTable.SetValue(2, "Field_SelectedValue", Portal.Cache.GetItemTextMedium(companySiteId))
						m_CompanySiteId = companySiteId
					End If

				Case "SelectProject"
					Dim projectFilters As New List(Of BusinessObjects.SimpleSQLFilter)
					Dim filter As New BusinessObjects.SimpleSQLFilter()

					' Recommended filter: projects of the account, projects related to it through
					' additional relations, or projects listed for it in the project/account
					' table. The trailing "= 0" term makes the filter match every project when no
					' account is set.
					Dim projectlist As String = _
						"(Project_Account_ID=" & m_AccountId & " " & vbCrLf &
							" OR Project_ID IN (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations " & vbCrLf &
								" WHERE ItemAdditionalRelation_Related_Item_ID=" & m_AccountId & ")" & vbCrLf &
							" OR Project_ID IN (SELECT ProjectAccount_Project_ID from terpProjectsAccounts " & vbCrLf &
								" WHERE ProjectAccount_Account_ID = " & m_AccountId & ") " & vbCrLf &
							" OR " & m_AccountId & "=0)"

					filter.Caption = Portal.Cache.GetItemTextMedium(m_AccountId)
					filter.PictureKey = "accounts"
					filter.PictureKeyOverlay = "favorites_small"
					filter.SQLRestriction = projectlist
					filter.FilterType = BW2Browser.BusinessObjects.FilterType.Custom
					filter.ExtKey = "RecommendedFilter"
					' The filter is offered only for this browse and is not kept in the filter
					' history.
					filter.TemporaryFilterWithoutHistory = True

					projectFilters.Add(filter)

					Dim projectId As Long = Browse(
												"",
												Nortavex.Business.Constants.Projects.Groups.Projects.Guid,
												0,
												"",
												"",
												Nothing,
												projectFilters)
					If projectId <> 0 AndAlso m_ProjectId <> projectId Then
						headerTreeGrid.InnerTable.SetValue(3, "Field_SelectedValue", Portal.Cache.GetItemTextMedium(projectId))
						m_ProjectId = projectId
					End If

				Case "SelectProduct"
					Dim productId As Long = Browse(Nortavex.Business.Constants.Products.Groups.ProductsAndVariants.Guid)
					' The selected item id is used as the line index, which works because
					' FillLinesTableRow writes the row index into Field_Id.
					Dim lineNumber As Integer = linesTreeGrid.SelectedItemID
					If productId <> 0 AndAlso ProductVariants(lineNumber).productId <> productId Then
						' Passing True redraws this line's grid row with the new product, variant
						' and tax-based price.
						SetProductId(lineNumber, productId, True)
					End If

				Case "SelectProductVariant"

					Dim lineNumber As Integer = linesTreeGrid.SelectedItemID
					Dim objectFilter As String = ""
					' Once the line's product is known, the variant browse is limited to variants
					' of that product. Otherwise all variants are offered.
					If ProductVariants(lineNumber).productId <> 0 Then
						objectFilter = "ProductVariant_Product_ID = " & ProductVariants(lineNumber).productId
					End If

					Dim productVariantId As Long = Browse(Nortavex.Business.Constants.Products.Groups.ProductVariants.Guid, 0, objectFilter)
					If productVariantId <> 0 AndAlso ProductVariants(lineNumber).productVariantId <> productVariantId Then
						SetProductVariantId(lineNumber, productVariantId, True)
					End If

				Case "ImportAndSave"
					ImportAndSave()

			End Select
		End Sub

		''' <summary>
		''' Checks the required selections, then builds the document, its lines and the related
		''' records into one transactional script. Before executing it, the user may be asked to
		''' accept amount differences. Afterwards the saved document is opened and any logged
		''' messages are sent to the user as a notification.
		''' </summary>
		Private Sub ImportAndSave()
			If m_AccountId = 0 Then
				Throw New LocalizableException("AccountFieldEmpty")
			End If
			If m_CompanyId = 0 Then
				Throw New LocalizableException("CompanyFieldEmpty")
			End If
			If m_CompanySiteId = 0 Then
				Throw New LocalizableException("CompanySiteFieldEmpty")
			End If
			' A 0 variant means a line still points to a product that has variants, or that
			' matched nothing. The import is blocked until the user picks a variant.
			If ProductVariants.Any(Function(x) x.productVariantId = 0) Then
				Throw New LocalizableException("ProductVariantFieldEmpty")
			End If
			' documentAttachment is required for creation of e-invoices
			Dim documentAttachment As Global.OblaTec.BusinessSuite.Documents.DocumentBase = Portal.OpenTypedItem(Of Global.OblaTec.BusinessSuite.Documents.DocumentBase)(m_AttachmentId, Nortavex.Business.Constants.DocumentManagement.Objects.Document.Id, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)

			Dim importLog = New List(Of LocalizableMessage)
			Try
				Dim document As Documents.DocumentBase
				Using dbs = Portal.CreateTransactionalDBScript()
					Dim accountPaymentDetailResolveId As Object = Nothing
					Dim accountPaymentDetailId As Long = 0
					' Credit notes skip this block and keep a payment detail value of Nothing.
					' Invoices reuse an existing IBAN detail of the account, or create one that is
					' saved with the script.
					If m_EDocumentType = ElectronicDocumentType.Invoice Then
						'Check account payment detail exist
						If Not GetAccountPaymentDetail(accountPaymentDetailId, m_Data.CreditorIban, m_AccountId) Then
							Dim biAccountPaymentDetail As BusinessItem = CreateAccountPaymentDetail()
							' A ResolveID stands in for the id of a record that exists only in the
							' script, so the document can reference it before execution.
							accountPaymentDetailResolveId = New ResolveID(biAccountPaymentDetail.UniqueID)
							biAccountPaymentDetail.SaveAndCloseToDBScript(dbs)
						Else
							accountPaymentDetailResolveId = accountPaymentDetailId
						End If
					End If

					' The total is rounded to accounting precision in the document currency. Any
					' rounding difference is logged with four decimals so that the change stays
					' visible.
					Dim roundedAmount = currencyCalculator.RoundAccountingAmount(Math.Abs(m_Data.Amount), m_currencyId)
					' zero amount or, if non-zero, message about de-rounding within currency precision
					If roundedAmount.Difference <> 0 Then
						Dim m = New LocalizableMessage("ZugferdImportTotalAmount", "Document total amount [{totalAmount:f4}] has been rounded to [{totalAmountRounded:f2}] with [{totalAmountDifference:f4}] difference.")
						m.SetDecimal("totalAmount", Math.Abs(m_Data.Amount))
						m.SetDecimal("totalAmountRounded", roundedAmount.Value)
						m.SetDecimal("totalAmountDifference", roundedAmount.Difference)
						importLog.Add(m)
					End If

					Dim objectGuid = m_DocumentToBeCreatedGuid
					document = Portal.CurrentInstance.CreateTypedItem(Of Documents.DocumentBase)(objectGuid)
					' GetInvoiceNumber adds a "-n" suffix when the parsed number is already used
					' by a purchase document.
					document.Properties("PurchaseDocument_Number").Value = GetInvoiceNumber(m_Data.Number)
					document.Properties("PurchaseDocument_Company_ID").Value = m_CompanyId
					document.Properties("PurchaseDocument_CompanySite_ID").Value = m_CompanySiteId
					document.Properties("PurchaseDocument_Account_ID").Value = m_AccountId
					document.Properties("PurchaseDocument_Currency_ID").Value = m_currencyId
					document.Properties("PurchaseDocument_InvoiceTotal").ManagedValue = roundedAmount.Value
					'Create account Payment Detail
					document.Properties("PurchaseDocument_AccountPaymentDetail_ID").Value = accountPaymentDetailResolveId
					document.Properties("PurchaseDocument_Date").Value = m_Data.DocumentDate.Date
					document.Properties("PurchaseDocument_DateDue").Value = m_Data.DateDue.Date

					If m_ProjectId <> 0 Then document.Properties("PurchaseDocument_Project_ID").Value = m_ProjectId


					Dim invoiceDocument As Invoice = TryCast(document, Invoice)
					' Invoices get the file attached with a preview before saving. Other document
					' types are saved first and then get a copy attached through the script.
					If invoiceDocument IsNot Nothing Then
						Dim tmpPath = documentAttachment.GetDocumentCopy()
						invoiceDocument.AttachFileWithPreview(tmpPath)
						document.SaveToDBScript(dbs)
					Else
						document.SaveToDBScript(dbs)
						document.AddDocumentCopyAsAttachment(dbs, documentAttachment, True)
					End If

					' Unlike to E-Invoice import from the Mail Task, the Import Wizard can create credit notes.

					Dim postImportWarningValue = New List(Of (Decimal, Decimal))
					' Each line returns its amount and tax difference against the XML. Only
					' non-zero pairs are kept for the confirmation question.
					If m_UseAccountPurchaseProductID Then
						Dim warningValue = CreateAccountPurchaseProductLineToDbScript(dbs, document, Math.Abs(m_Data.Amount), Math.Abs(m_Data.AmountTax), ProductVariants(0))
						If warningValue.Item1 <> 0 OrElse warningValue.Item2 <> 0 Then
							postImportWarningValue.Add(warningValue)
						End If
					Else
						' Line numbers start at 1 and become each line's node order and the number
						' shown in log messages. Skipped lines keep their number.
						For rowIndex As Integer = 0 To m_Data.Rows.Count - 1
							Dim warningValue = CreateLineToDbScript(dbs, document, m_Data.Rows(rowIndex), rowIndex + 1, ProductVariants(rowIndex), importLog)
							If warningValue.Item1 <> 0 OrElse warningValue.Item2 <> 0 Then
								postImportWarningValue.Add(warningValue)
							End If
						Next
					End If

					If postImportWarningValue.Any() Then
						Dim diffMsg = New LocalizableMessage("PurchaseInvoiceImportItemAmountOrTaxWarning", "Item lines have total difference of [{amount:f2}] in amounts and [{tax:f2}] in taxes. Do you want to continue?")
						' Differences are summed as absolute values, so lines that differ in
						' opposite directions do not cancel each other out.
						diffMsg.SetDecimal("amount", postImportWarningValue.Sum(Function(x) Math.Abs(x.Item1)))
						diffMsg.SetDecimal("tax", postImportWarningValue.Sum(Function(x) Math.Abs(x.Item2)))
						If Ask(Of IInteractive)(YesNoResult.Yes, LocalizableMessageTranslator.Translate(diffMsg)) <> YesNoResult.Yes Then
							' Declining throws a cancellation before Execute runs, so the Using
							' block disposes the script and nothing is written. The matching catch
							' only traces the cancellation.
							Throw New BW2CancelledByUserException(diffMsg.ToString(), Nothing)
						End If
					End If

					' The document is closed into the script after its lines, and the product
					' relations are added last, all before the single Execute.
					document.CloseToDBScript(dbs)

					CreateProductVariantAccountRelationToDbScript(dbs)

					dbs.Execute()


				End Using
				If document IsNot Nothing Then
					' Reopens the saved document by GUID so the comparison below reads the stored
					' totals. A mismatch between the invoice total and the line total is reported
					' through the notification, not as an error.
					document = CType(Portal.OpenItem(document.GUID, BusinessObjects.BusinessItem.OpenStyle.Normal), Documents.DocumentBase)
					document.Show()
					If CDec(document.Properties("PurchaseDocument_InvoiceTotal").Value) <> CDec(document.Properties("PurchaseDocument_AmountTotal").Value) Then
						Dim msg = New LocalizableMessage("PurchaseInvoiceImportAmountTotalNotEqualToInvoiceTotalError", "The total of all line items in the invoice differs from the invoice amount. Check the account allocation in order to balance the document")
						importLog.Add(msg)
					End If
					CreateCurrentUserNotification(document.UniqueID, importLog)
					' The wizard closes only after a successful save. After an error it stays open
					' with the user's selections intact.
					Close()
				End If
			Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2CancelledByUserException
				ts.Error1(ex, "Invoice is not created")
			Catch ex As Exception
				' Other failures are traced and shown to the user. The script was not executed, so
				' nothing is written.
				ts.Error1(ex, "Failed to create invoice")
				ShowInformation(Of IInteractive)(ex.Message)
			Finally
				'Close attachment to avoid internal error on close wizard
				BusinessItem.CloseItemIfOpen(documentAttachment)
			End Try
		End Sub

		''' <summary>
		''' Does nothing when the log is empty. Otherwise it translates each message into the user's
		''' current language and sends them as one notification, one message per line, tied to the
		''' new document.
		''' </summary>
		Private Sub CreateCurrentUserNotification(invoiceId As ItemUniqueId, importLog As List(Of LocalizableMessage))
			If Not importLog.Any() Then Return

			Dim languageNumber = Portal.User.CurrentLanguageNumber
			Dim subject = GetCaptionByKey("ZugferdImportErrorsSubject", languageNumber)
			Dim localizedLines = importLog.Select(Function(x) LocalizableMessageTranslator.Translate(x, languageNumber)).ToArray()
			Dim messageText = String.Join(Environment.NewLine, localizedLines)

			Dim notificationService = ContainerFactory.GetItem(Of OblaTec.BW2Browser.Tools.INotificationService)()
			Dim par = New NotificationParameters(invoiceId, subject, messageText)
			notificationService.TryCreateCurrentUserNotification(par)
		End Sub

		''' <summary>
		''' Builds the single line used in account-product mode. Tax-inclusive codes are priced at
		''' the gross total, other codes at the net total. For gross 119 and tax 19 this gives 119
		''' or 100, at quantity 1 with no discount.
		''' </summary>
		Private Function CreateAccountPurchaseProductLineToDbScript(dbs As Database.DBScript, biDocument As Documents.DocumentBase, invoiceGrossAmount As Decimal, invoiceTaxAmount As Decimal,
			accountProduct As (productId As Long, productVariantId As Long, taxCodeId As Long)) As (Decimal, Decimal)
			Dim benchAmount As Decimal = If(taxCalculator.IsInclusive(accountProduct.taxCodeId),
											  currencyCalculator.RoundPurchaseAmount(invoiceGrossAmount, m_currencyId).Value,
											  currencyCalculator.RoundPurchaseAmount(invoiceGrossAmount - invoiceTaxAmount, m_currencyId).Value)
			Dim biInvoiceLine = CreateInvoiceItem(biDocument, accountProduct.productVariantId, 1, benchAmount, 1, Nothing, 0)
			' The line is compared with net = gross − tax and with the XML tax. The line is
			' created with the computed values in any case.
			Dim result = GetItemAmountDifferences(biInvoiceLine, invoiceGrossAmount - invoiceTaxAmount, invoiceTaxAmount)

			biInvoiceLine.SaveAndCloseToDBScript(dbs)
			Return result
		End Function


		''' <summary>
		''' Creates one invoice line from a parsed row, recomputing the unit price and discount from
		''' the row's amounts. It logs any disagreement with the XML price, discount, amount or tax,
		''' and returns the amount and tax differences.
		''' </summary>
		Private Function CreateLineToDbScript(dbs As Database.DBScript, biDocument As Documents.DocumentBase, itemData As EBillingDataRow,
				lineNumber As Integer,
				productData As (productId As Long, productVariantId As Long, taxCodeId As Long),
				importLog As List(Of LocalizableMessage)) _
				As (Decimal, Decimal)
			' Zero or negative quantities cannot be priced per unit. The line is logged and
			' skipped, and the returned pair is (0, 0), so it adds no warning.
			If itemData.Quantity <= 0 Then
				Dim msg = New LocalizableMessage("ZugferdImportLineQuantity", "Product [{productVariantId:short}] on line [{lineNumber}] has an unsupported quantity of [{quantity}].  The line has been skipped.")
				msg.SetId("productVariantId", productData.productVariantId)
				msg.SetInt32("lineNumber", lineNumber)
				msg.SetDecimal("quantity", itemData.Quantity)
				importLog.Add(msg)
				Return (Nothing, Nothing)
			End If

			Dim taxCodeId As Long = productData.taxCodeId
			Dim isInclusive = taxCalculator.IsInclusive(taxCodeId)
			Dim expectedPrice = GetPriceAndDiscount(itemData, taxCodeId)
			Dim expectedAmount = Math.Abs(itemData.AmountNet)
			Dim expectedTax = Math.Abs(itemData.AmountTax)
			Dim expectedDiscount = Math.Abs(itemData.DiscountAmount)
			' Example: net 90, discount 10, tax 19, quantity 2. Without inclusive tax the base is
			' 100, the price 50 and the discount 10%. With inclusive tax the base is 119, the
			' price 59.5 and the discount about 8.40%.
			Dim baseNetAmount = If(isInclusive, expectedAmount + expectedTax + expectedDiscount, expectedAmount + expectedDiscount)

			'Calculate Prize from rounded AmountNet
			Dim productPrice = currencyCalculator.RoundPurchaseAmount(baseNetAmount / itemData.Quantity, m_currencyId).Value

			productPrice = currencyCalculator.RoundPurchaseAmount(productPrice, m_currencyId).Value
			Dim discountPercent As Decimal = 100
			' A zero base keeps the discount at 100 percent instead of dividing by zero.
			If baseNetAmount <> 0 Then
				discountPercent = 100 * expectedDiscount / baseNetAmount
			End If


			' Both comparisons only log the difference. The values recomputed from the amounts are
			' the ones written to the line.
			If productPrice <> expectedPrice.price Then
				importLog.Add(GetLineErrorMessage("ZugferdImportLinePrice",
					"For product [{productVariantId:short}] on line [{lineNumber}] calculated price [{importedValue:f2}] differs from ZUGFERD line price [{zugferdValue:f2}]. The calculated price will be used.",
					productData.productVariantId, lineNumber, productPrice, expectedPrice.price))
			End If

			If discountPercent <> expectedPrice.priceDiscount Then
				importLog.Add(GetLineErrorMessage("ZugferdImportLineDiscount",
					"For product [{productVariantId:short}] on line [{lineNumber}] calculated discount [{importedValue:f2}]% differs from ZUGFERD line discount [{zugferdValue:f2}]%. The calculated discount will be used.",
					productData.productVariantId, lineNumber, discountPercent, expectedPrice.priceDiscount))
			End If

			Dim biInvoiceLine = CreateInvoiceItem(biDocument, productData.productVariantId, itemData.Quantity, productPrice, lineNumber, itemData.Text, discountPercent)
			' Amounts are compared after creating the line, using the values the line item itself
			' holds for amount and tax.
			Dim result = GetItemAmountDifferences(biInvoiceLine, expectedAmount, expectedTax)

			If result.Item1 <> 0 Then
				importLog.Add(GetLineErrorMessage("ZugferdImportLineAmount",
					"For product [{productVariantId:short}] on line [{lineNumber}] amount [{importedValue:f2}] differs from ZUGFERD line amount [{zugferdValue:f2}].",
					productData.productVariantId, lineNumber,
					biInvoiceLine.Properties("PurchaseDocumentItem_Amount").ValueAsDecimal, expectedAmount))
			End If

			If result.Item2 <> 0 Then
				importLog.Add(GetLineErrorMessage("ZugferdImportLineTax",
				"For product [{productVariantId:short}] on line [{lineNumber}] tax amount [{importedValue:f2}] differs from ZUGFERD line tax amount [{zugferdValue:f2}].",
				productData.productVariantId, lineNumber,
				biInvoiceLine.Properties("PurchaseDocumentItem_AmountTax").ValueAsDecimal, expectedTax))
			End If

			biInvoiceLine.SaveAndCloseToDBScript(dbs)
			Return result
		End Function

		''' <summary>
		''' Fills the shared placeholders used by the four per-line comparison messages: variant,
		''' line number, imported value and XML value.
		''' </summary>
		Private Function GetLineErrorMessage(
			key As String, format As String,
			productVariantId As Long, lineNumber As Integer,
			importedValue As Decimal, zugferdValue As Decimal) As LocalizableMessage

			Dim message = New LocalizableMessage(key, format)
			message.SetId("productVariantId", productVariantId)
			message.SetInt32("lineNumber", lineNumber)
			message.SetDecimal("importedValue", importedValue)
			message.SetDecimal("zugferdValue", zugferdValue)
			Return message

		End Function

		''' <returns>Item1 - amount; Item2 - tax difference</returns>
		Private Function GetItemAmountDifferences(biInvoiceLine As BusinessItem, expectedAmount As Decimal, expectedTax As Decimal) As (Decimal, Decimal)
			' Both differences are the line's own value minus the expected value. For example,
			' 100.01 against 100 gives an amount difference of 0.01.
			Return (biInvoiceLine.Properties("PurchaseDocumentItem_Amount").ValueAsDecimal - expectedAmount, biInvoiceLine.Properties("PurchaseDocumentItem_AmountTax").ValueAsDecimal - expectedTax)
		End Function

		''' <summary>
		''' Creates a product line under the document, linked by ResolveID so it can be saved before
		''' the document has a real id. Explicit pricing is set together with the price.
		''' </summary>
		Private Function CreateInvoiceItem(biInvoice As Documents.DocumentBase, productVariantId As Long, quantity As Decimal, price As Decimal, nodeOrder As Integer, text As String, discountPercent As Decimal) As BusinessItem
			Dim biInvoiceLine = biInvoice.CreateItem(Nortavex.Business.Constants.Purchase.Objects.ProductLine.Guid)
			biInvoiceLine.Properties("PurchaseDocumentItem_PurchaseDocument_ID").Value = New ResolveID(biInvoice.UniqueID)
			biInvoiceLine.Properties("PurchaseDocumentItem_ProductVariant_ID").Value = productVariantId
			biInvoiceLine.Properties("PurchaseDocumentItem_Prize").Value = price
			biInvoiceLine.Properties("PurchaseDocumentItem_ExplicitPrizing").Value = True
			biInvoiceLine.Properties("PurchaseDocumentItem_Quantity").Value = quantity
			biInvoiceLine.Properties("PurchaseDocumentItem_NodeOrder").Value = nodeOrder
			biInvoiceLine.Properties("PurchaseDocumentItem_Name").Value = text
			biInvoiceLine.Properties("PurchaseDocumentItem_DiscountPercent").Value = discountPercent

			Return biInvoiceLine
		End Function

		''' <summary>
		''' Creates an IBAN payment detail for the account from the creditor IBAN and BIC. The
		''' caller saves it into the script.
		''' </summary>
		Private Function CreateAccountPaymentDetail() As BusinessItem
			Dim paymentDetailBi As BusinessItem = Portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.PaymentDetailIban.Guid)
			paymentDetailBi.Properties("AccountPaymentDetail_PaymentMethod_ID").ManagedValue = Nortavex.Business.Constants.Finance.Dimensions.PaymentModeIban.Id
			paymentDetailBi.Properties("AccountPaymentDetail_AccountNumber").ManagedValue = m_Data.CreditorIban
			paymentDetailBi.Properties("AccountPaymentDetail_BankIdentifierCode").ManagedValue = m_Data.CreditorBic
			paymentDetailBi.Properties("AccountPaymentDetail_Account_ID").ManagedValue = m_AccountId
			Return paymentDetailBi
		End Function

		''' <summary>
		''' Skipped in account-product mode. Otherwise it finds which line variants are not yet
		''' linked to the account and creates a relation for each one, storing the supplier's
		''' product and variant codes so later imports find them in the first lookup.
		''' </summary>
		Private Sub CreateProductVariantAccountRelationToDbScript(dbs As Database.DBScript)
			If m_UseAccountPurchaseProductID Then Return
			'Check relation
			Dim accountProductVariantSql As New Text.StringBuilder()
			accountProductVariantSql.Append("SELECT ProductVariantAccount_ProductVariant_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_Account_ID=").Append(m_AccountId)
			accountProductVariantSql.Append(" AND ProductVariantAccount_ProductVariant_ID IN (").Append(String.Join(", ", ProductVariants.Select(Function(x) x.productVariantId))).Append(")")

			' The query runs now, outside the script, so it sees only relations that already exist
			' in the database.
			Dim t = Portal.GetTable(accountProductVariantSql.ToString())
			Dim existentProductVariantsOfAccount As New List(Of Long)
			If t IsNot Nothing Then
				For idx As Integer = 0 To t.RowCount - 1
					existentProductVariantsOfAccount.Add(CType(t.GetValue(idx, "ProductVariantAccount_ProductVariant_ID"), Long))
				Next
			End If

			For lineIndex As Integer = 0 To ProductVariants.Count - 1
				Dim productVariantId As Long = ProductVariants(lineIndex).productVariantId
				If Not existentProductVariantsOfAccount.Contains(productVariantId) Then
					' The relation is created as a child of the variant item. The item is closed
					' in Finally whether or not the save succeeds.
					Dim accountBI = Portal.OpenItem(productVariantId, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Nothing)
					Try
						Dim accountProductVariantBi As BusinessItem = accountBI.CreateItem("7c5b1469-dffa-403d-8ef6-a6b96958d963")
						accountProductVariantBi.Properties("ProductVariantAccount_ProductCode").ManagedValue = m_Data.Rows(lineIndex).ProductCode
						accountProductVariantBi.Properties("ProductVariantAccount_ProductVariantCode").ManagedValue = m_Data.Rows(lineIndex).ProductVariantCode
						accountProductVariantBi.Properties("ProductVariantAccount_Account_ID").ManagedValue = m_AccountId
						accountProductVariantBi.Properties("ProductVariantAccount_ProductVariant_ID").ManagedValue = productVariantId
						accountProductVariantBi.SaveAndCloseToDBScript(dbs)
					Finally
						BusinessItem.CloseItemIfOpen(accountBI)
					End Try
				End If
			Next
		End Sub

		''' <summary>
		''' Looks for an IBAN payment detail with this account number on this account. On success it
		''' writes the first match to paymentDetailId and returns True.
		''' </summary>
		Private Function GetAccountPaymentDetail(ByRef paymentDetailId As Long, iban As String, accountId As Long) As Boolean
			Dim sel As String = $"SELECT AccountPaymentDetail_ID
FROM terpAccountsPaymentDetails
WHERE AccountPaymentDetail_AccountNumber = {CDBStr(iban)}
AND AccountPaymentDetail_PaymentMethod_ID = {Nortavex.Business.Constants.Finance.Dimensions.PaymentModeIban.Id}
And AccountPaymentDetail_Account_ID = {accountId}"
			Dim t As Table = Portal.CurrentInstance.GetTable(sel)
			If t IsNot Nothing AndAlso t.RowCount > 0 Then
				paymentDetailId = Convert.ToInt64(t.GetValue("AccountPaymentDetail_ID"))
				Return True
			End If
			Return False
		End Function

		''' <summary>
		''' Returns 0 without an account. Otherwise it first tries the account's own product and
		''' variant codes from the relation table, and then the master variant and product codes.
		''' The first matching row wins.
		''' </summary>
		Private Function GetProductVariantByReference(productCode As String, productVariantCode As String, accountId As Long) As Long
			Dim result As Long = 0
			If accountId <> 0 Then
				'Try to find by ProductVariantAccount_ productCode, ProductVariantAccount_ProductVariantCode
				Dim s As String
				s = "SELECT ProductVariant_ID FROM terpProductsVariantsAccounts " &
					" LEFT JOIN terpProductsVariants ON ProductVariant_ID=ProductVariantAccount_ProductVariant_ID " &
					" WHERE ProductVariantAccount_Account_ID=" & accountId
				s &= " AND ProductVariantAccount_ProductVariantCode LIKE " & CDBStr(productVariantCode)
				' An empty product code matches only relations whose product code is NULL or
				' empty.
				If String.IsNullOrEmpty(productCode) Then
					s &= " AND (ProductVariantAccount_ProductCode IS NULL OR ProductVariantAccount_ProductCode LIKE '')"
				Else
					s &= " AND ProductVariantAccount_ProductCode LIKE " & CDBStr(productCode)
				End If

				Dim t = Portal.CurrentInstance.GetTable(s)
				If t IsNot Nothing AndAlso t.RowCount > 0 Then
					result = Convert.ToInt64(t.GetValue("ProductVariant_ID"))
				End If

				'Try to find by ProductVariant_ productCode, ProductVariant_ProductVariantCode
				If result = 0 Then
					s = "SELECT ProductVariant_ID FROM terpProductsVariants " &
						" LEFT JOIN terpProducts ON ProductVariant_Product_ID=Product_ID " &
						" WHERE 1=1"
					s &= " AND ProductVariant_Code LIKE " & CDBStr(productVariantCode)
					' The same empty-code rule applies to the master product code in the fallback
					' query.
					If String.IsNullOrEmpty(productCode) Then
						s &= " AND (Product_Code IS NULL OR Product_Code LIKE '')"
					Else
						s &= " AND Product_Code LIKE " & CDBStr(productCode)
					End If

					t = Portal.CurrentInstance.GetTable(s)
					If t IsNot Nothing AndAlso t.RowCount > 0 Then
						result = Convert.ToInt64(t.GetValue("ProductVariant_ID"))
					End If
				End If


			End If

			Return result
		End Function

		''' <summary>
		''' Returns 0 without an account. The relation query returns the variant id under the alias
		''' Product_ID, and the fallback returns a master product id. SetProductId accepts either
		''' kind of id.
		''' </summary>
		Private Function GetProductByReference(productCode As String, accountId As Long) As Long
			Dim result As Long = 0
			If accountId <> 0 Then
				'Try to find by ProductVariantAccount_ProductCode
				Dim s As String
				s = "SELECT ProductVariantAccount_ProductVariant_ID AS Product_ID FROM terpProductsVariantsAccounts " &
					" WHERE ProductVariantAccount_Account_ID=" & accountId & " AND ProductVariantAccount_ProductCode LIKE " & CDBStr(productCode)

				Dim t = Portal.CurrentInstance.GetTable(s)
				If t IsNot Nothing AndAlso t.RowCount > 0 Then
					result = Convert.ToInt64(t.GetValue("Product_ID"))
				End If

				'Try to find by Product_Code
				If result = 0 Then
					s = "SELECT Product_ID FROM terpProducts " &
						" WHERE Product_Code LIKE " & CDBStr(productCode)

					t = Portal.CurrentInstance.GetTable(s)
					If t IsNot Nothing AndAlso t.RowCount > 0 Then
						result = Convert.ToInt64(t.GetValue("Product_ID"))
					End If
				End If
			End If
			Return result
		End Function

		''' <summary>
		''' Uses the company selector cache when it is enabled, even if its value is 0. Otherwise it
		''' returns a company only when exactly one active company is linked to the user, and 0 when
		''' there is none or several.
		''' </summary>
		Private Function GetCompany(userId As Long) As Long
			Dim result As Long = 0
			Dim cacheUsed = False
			If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
				result = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.CurrentUserCompany
				cacheUsed = True
			End If

			If Not cacheUsed Then
				Dim s As String = "SELECT Company_Id FROM terpCompanies" &
				  " WHERE Company_Active=1" &
				  " AND Company_ID IN (SELECT Personnel_Company_ID AS Company_ID FROM terpPersonnels WHERE Personnel_ID = " & userId & " UNION " &
				  " SELECT PersonnelCompany_Company_ID AS Company_ID FROM terpPersonnelsCompanies WHERE PersonnelCompany_Personnel_ID = " & userId & ")"
				Dim t = Portal.CurrentInstance.GetTable(s)
				If t IsNot Nothing AndAlso t.RowCount = 1 Then
					result = Convert.ToInt64(t.GetValue("Company_ID"))
				End If
			End If
			Return result
		End Function

		''' <summary>
		''' Returns 0 for no company. The cached site is used only when the cache's company is the
		''' requested one. Otherwise the site is returned only when the company has exactly one
		''' active site.
		''' </summary>
		Private Function GetCompanySite(companyId As Long) As Long
			If companyId = 0 Then Return 0
			Dim result As Long = 0
			Dim cacheUsed = False
			If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
				Dim companySelectorCache = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
				If companySelectorCache.CurrentUserCompany = companyId Then
					result = companySelectorCache.CurrentUserCompanySite
					cacheUsed = True
				End If
			End If

			If Not cacheUsed Then
				Dim s As String = "SELECT CompanySite_ID FROM terpCompaniesSites" &
				  " WHERE CompanySite_Active = 1 AND CompanySite_Company_ID = " & companyId
				Dim t = Portal.CurrentInstance.GetTable(s)
				If t IsNot Nothing AndAlso t.RowCount = 1 Then
					result = Convert.ToInt64(t.GetValue("CompanySite_ID"))
				End If

			End If
			Return result
		End Function
		''' <summary>
		''' Product data from account base data: terpAccounts.Account_Purchase_Product_ID, terpAccounts.Account_Purchase_ProductVariant_ID
		''' </summary>
		Private Function GetAccountPurchaseProduct() As (productId As Long, productVariantId As Long)
			' Returns (0, 0) when there is no account. SingleOrDefault also yields (0, 0) when no
			' account row is found.
			If m_AccountId = 0 Then Return (0, 0)

			Dim sql = $"SELECT Account_Purchase_Product_ID, Account_Purchase_ProductVariant_ID FROM terpAccounts WHERE Account_ID = {m_AccountId}"
			Return Portal.GetTable(sql).GetTableRows().Select(Function(r) (r.AsInt64("Account_Purchase_Product_ID"), r.AsInt64("Account_Purchase_ProductVariant_ID"))).SingleOrDefault()
		End Function

		''' <summary>
		''' The first query maps a variant to its parent product. The second covers ids that are
		''' themselves product rows and returns them unchanged.
		''' </summary>
		Private Function GetProductIdByProductVariantId(productVariantId As Long) As Long
			If productVariantId = 0 Then Return 0
			Dim sql = $"SELECT [ProductVariant_Product_ID] AS [Product_ID] FROM [terpProductsVariants] WHERE NOT ProductVariant_Product_ID IS NULL AND ProductVariant_ID = {productVariantId} " &
					  $"UNION SELECT [Product_ID] FROM [terpProducts] WHERE Product_ID = {productVariantId}"
			Dim t = Portal.CurrentInstance.GetTable(sql)
			If t IsNot Nothing AndAlso t.RowCount > 0 Then Return Convert.ToInt64(t.GetValue("Product_ID"))
			Return 0
		End Function

		''' <summary>
		''' Does nothing when the product is unchanged. A product that has variants clears the
		''' variant and tax code, so the user must still pick a variant. Any other product is used
		''' as its own variant, and its tax code is looked up.
		''' </summary>
		Private Sub SetProductId(line As Integer, productId As Long, updateGridValue As Boolean)
			With ProductVariants(line)
			If .productId <> productId Then
				.productId = productId
				'Terminal product - product with variants
				If Portal.CurrentInstance.GetItemBOID(productId) = Nortavex.Business.Constants.Products.Objects.VariantProduct.Id Then
					.productVariantId = 0
					.taxCodeId = 0

				Else
					.productVariantId = productId
					.taxCodeId = GetTaxCodeId(productId)
				End If
				If updateGridValue Then
					UpdateGridValueForProduct(line)
				End If
			End If
			End With
		End Sub


		''' <summary>
		''' Derives the parent product and the purchase tax code from the variant. Does nothing when
		''' the variant is unchanged.
		''' </summary>
		Private Sub SetProductVariantId(line As Integer, productVariantId As Long, updateGridValue As Boolean)
			With ProductVariants(line)
			If .productVariantId <> productVariantId Then
				.productVariantId = productVariantId
				.productId = GetProductIdByProductVariantId(productVariantId)
				.taxCodeId = GetTaxCodeId(productVariantId)
				If updateGridValue Then
					UpdateGridValueForProduct(line)
				End If
			End If
			End With
		End Sub

		''' <summary>
		''' Reads the purchase tax code from the price record keyed by the variant id.
		''' GetPriceAndDiscount and the line creation use it.
		''' </summary>
		Private Function GetTaxCodeId(productVariantId As Long) As Long
			Dim sql = $"SELECT ProductVariantPrize_Purchase_Taxcode_ID
FROM terpProductsVariantsPrizes
WHERE ProductVariantPrize_ID = {productVariantId}"
			Return Convert.ToInt64(GetSQLValue(sql))
		End Function

		''' <summary>
		''' Redraws one line from its parsed row. Only the product menus call it, and those are
		''' offered only outside account-product mode, so the index always points into m_Data.Rows.
		''' </summary>
		Private Sub UpdateGridValueForProduct(line As Integer)
			Dim tgLine As TreeGrid = CType(Host.Control("TGLines"), TreeGrid)
			FillLinesTableRow(tgLine.InnerTable, line, m_Data.Rows(line))
		End Sub


		''' <summary>
		''' A positive total gives an invoice, while zero or a negative total gives a credit note.
		''' The toolbar is refreshed so that the create item shows the matching caption.
		''' </summary>
		Private Sub SetEDocumentType(data As EBillingData)
			If data.Amount > 0 Then
				m_EDocumentType = ElectronicDocumentType.Invoice
				m_CreateMenuItem.SetCaptionKey("CreateInvoice")
				m_DocumentToBeCreatedGuid = Nortavex.Business.Constants.Purchase.Objects.Invoice.Guid
			Else
				m_EDocumentType = ElectronicDocumentType.CreditNote
				m_CreateMenuItem.SetCaptionKey("CreateCreditNote")
				m_DocumentToBeCreatedGuid = Nortavex.Business.Constants.Purchase.Objects.CreditNote.Guid
			End If

			UpdateToolBar()
		End Sub

		''' <summary>
		''' Returns the number unchanged when it is free. Otherwise it appends the first unused
		''' "-n": if "A1" and "A1-1" already exist, the result is "A1-2".
		''' </summary>
		Private Function GetInvoiceNumber(number As String) As String
			'Search for similar document numbers
			Dim nameLikeFilter = "'" & Replace(number, "'", "''") & "-%'"
			Dim sql As String = $"SELECT PurchaseDocument_Number FROM terpPurchaseDocuments WHERE PurchaseDocument_Number = {CDBStr(number)} OR PurchaseDocument_Number LIKE {nameLikeFilter}"
			Dim names = GetTable(sql)
			Dim number_list As New List(Of String)

			For rowIndex As Integer = 0 To names.RowCount - 1
				number_list.Add(CStr(names.GetValue(rowIndex, "PurchaseDocument_Number")))
			Next

			If Not number_list.Contains(number) Then Return number
			Dim counter As Integer = 1
			While number_list.Contains(number & "-" & counter)
				counter += 1
			End While

			Return number & "-" & counter.ToString()
		End Function

		''' <summary>
		''' The embedded preview form hosted in formHostScanPreview, or Nothing when the host, the
		''' control or its item is not there yet.
		''' </summary>
		Private ReadOnly Property ScanPreview() As ImportWizardPdfPreview
			Get
				If Host Is Nothing = False Then
					Dim formHost = CType(Host.Control("formHostScanPreview"), FormHost)
					If formHost Is Nothing = False AndAlso formHost.BusinessItem Is Nothing = False Then
						Return CType(formHost.BusinessItem, ImportWizardPdfPreview)
					End If
				End If
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' A PDF preview embedded in the wizard. It shows the attachment named by the parent's
		''' Runtime_Attachment_ID.
		''' </summary>
		Public Class ImportWizardPdfPreview
			Inherits PdfPreview

			Protected Overrides Sub OnLayoutComplete()
				MyBase.OnLayoutComplete()
				LoadAttachment()
				'Set focus to formhost after call document preview
				Dim t = New System.Threading.Timer(Sub()
					Application.Invoke(Sub()
						   Try
							   Me.Parent.Host.GotoNextTab()
							   Me.Parent.Host.SetFirstFocus()
						   Catch
						   End Try
					   End Sub)
				End Sub)
				t.Change(100, -1)
			End Sub

			''' <summary>
			''' Loads the preview only when the parent exposes a non-zero attachment id. A load
			''' failure is traced rather than thrown, so the wizard still opens.
			''' </summary>
			Public Sub LoadAttachment()
				If (Me.Parent Is Nothing = False AndAlso Me.Parent.Properties Is Nothing = False AndAlso Me.Parent.Properties.Item("Runtime_Attachment_ID") Is Nothing = False) Then
					Dim attachmentId As Long = Me.Parent.Properties.Item("Runtime_Attachment_ID").Value

					If attachmentId <> Nothing AndAlso attachmentId <> 0 Then
						Try
							MyBase.LoadDocument(attachmentId)
						Catch ex As Exception
							Portal.Trace.Log(ex, "Failed to initialize scan preview")
						End Try
					End If
				End If
			End Sub
		End Class

		''' <summary>
		''' Chosen from the sign of the parsed total. It decides the document object, the create
		''' caption and whether a payment detail is handled.
		''' </summary>
		Private Enum ElectronicDocumentType As Byte
			Invoice
			CreditNote
		End Enum

	End Class
End Namespace
