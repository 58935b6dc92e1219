' Queues the extra database work for saving a sales or purchase document, and keeps its amounts in
' step across currencies. OnSaveInternal adds SQL to the DBScript it is given in four stages:
' status updates for this sales document and its linked documents, checks that the chosen
' accounts, tax code, bank account and cost unit fit the document's company, the base save, and
' then a refresh of item currency amounts when a rate changed. SetUserValidationRulesSQL attaches
' SQL filters to lookup properties. RefreshCurrencies works out the financial account and document
' rates and then calls UpdateAmounts, which writes the CC, FAC and BC variants of each amount from
' its document-currency value.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business
#Region " Namespace: OblaTec.BusinessSuite.SalesPurchaseBase.Documents "
Namespace SalesPurchaseBase.Documents
#Region " Class: DocumentBase "
  ''' -----------------------------------------------------------------------------------------
  ''' <summary>
  ''' Base class Sales- and Purchase document.
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------
  Partial Public MustInherit Class DocumentBase
    Inherits BusinessSuiteBase

#Region " Constants "

#End Region

#Region " Variables "

#End Region

#Region "Override, New"
    ''' <summary>
    ''' Adds this document's save-time statements and checks to dbs before and after the base save.
    ''' Nothing here runs SQL except the lookups through GetTables and GetTableNoCacheUpdate.
    ''' </summary>
    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)

      ' The Long ID is used as a Boolean, so any nonzero ID (a stored document) enters. A new
      ' document with ID 0 skips all status handling.
      If Me.ID Then

        ' if ID then verify if Service Status Document changed
        If Me.Properties($"{m_Prefix}Document_Edit_Status_Dimension_ID").HasChanged _
              OrElse Me.Properties($"{m_Prefix}Document_Delivery_Status_Dimension_ID").HasChanged _
              OrElse Me.Properties($"{m_Prefix}Document_Invoice_Status_Dimension_ID").HasChanged Then

          ' Only sales documents get status propagation, and only when at least one of the three
          ' status dimensions changed.
          If Me.IsSalesPrefix Then

            ' The item-based recalculation is queued first. The explicit UPDATEs below follow it
            ' in the script, so a status the user changed is written after the recalculated one.
            Items.ProductBase.UpdateDocumentDeliveryStatusFromItems(dbs, Me.Prefix, ID)
            Items.ProductBase.UpdateDocumentInvoiceStatusFromItems(dbs, Me.Prefix, ID)

            If Me.Properties($"{m_Prefix}Document_Delivery_Status_Dimension_ID").HasChanged Then
              dbs.AddSQL($"UPDATE terp{Me.Prefix}Documents SET {Me.Prefix}Document_Delivery_Status_Dimension_ID={Me.Properties($"{m_Prefix}Document_Delivery_Status_Dimension_ID").GetValueSQL(True, DateFormat.GeneralDate)} WHERE {Me.Prefix}Document_ID={ID}")
            End If
            If Me.Properties($"{m_Prefix}Document_Invoice_Status_Dimension_ID").HasChanged Then
              dbs.AddSQL($"UPDATE terp{Me.Prefix}Documents SET {Me.Prefix}Document_Invoice_Status_Dimension_ID={Me.Properties($"{m_Prefix}Document_Invoice_Status_Dimension_ID").GetValueSQL(True, DateFormat.GeneralDate)} WHERE {Me.Prefix}Document_ID={ID}")
            End If
            If Me.Properties($"{m_Prefix}Document_Edit_Status_Dimension_ID").HasChanged Then
              dbs.AddSQL($"UPDATE terp{Me.Prefix}Documents SET {Me.Prefix}Document_Edit_Status_Dimension_ID={Me.Properties($"{m_Prefix}Document_Edit_Status_Dimension_ID").GetValueSQL(True, DateFormat.GeneralDate)} WHERE {Me.Prefix}Document_ID={ID}")
            End If

            ' The code is looked up from the business object's ID. A Nothing code matches neither
            ' Case, so no linked documents are touched.
            Dim documentCode As String
            documentCode = SalesPurchaseDocuments.DocumentCode(Me.BusinessObject.ID)
            Select Case If(documentCode Is Nothing, Nothing, documentCode.ToLower(System.Globalization.CultureInfo.InvariantCulture))
              Case "deliverynote"
                Dim tables() As Table
                ' Finds the documents whose items point at this delivery note's items, either as
                ' source delivery note item or as source order item. GetTables returns one table
                ' per query.
                tables = Me.GetTables($"SELECT DISTINCT SalesDocumentItem_SalesDocument_ID AS Doc_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IN (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID={ID})",
                                      $"SELECT DISTINCT SalesDocumentItem_SalesDocument_ID AS Doc_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SourceOrder_SalesDocumentItem_ID IN (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID={ID})")

                ' A document found by both queries is updated once for each hit. A Nothing table
                ' is skipped.
                For i As Integer = 0 To tables.GetUpperBound(0)
                  If tables(i) IsNot Nothing Then
                    For j As Integer = 0 To tables(i).RowCount - 1
                      Items.ProductBase.UpdateDocumentDeliveryStatusFromItems(dbs, Me.Prefix, tables(i).GetValue(j, "Doc_ID"))
                    Next
                  End If
                Next

              Case "invoice"
                Dim tables() As Table
                ' Three queries: the delivery notes this invoice's items came from (the self
                ' join), and the documents whose items point back at this invoice's items as
                ' delivery note or order source.
                tables = Me.GetTables($"SELECT DISTINCT T.SalesDocumentItem_SalesDocument_ID AS Doc_ID FROM terpSalesDocumentsItems T INNER JOIN terpSalesDocumentsItems S ON T.SalesDocumentItem_ID = S.SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID WHERE S.SalesDocumentItem_SalesDocument_ID={ID}",
                                      $"SELECT DISTINCT SalesDocumentItem_SalesDocument_ID AS Doc_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IN (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID={ID})",
                                      $"SELECT DISTINCT SalesDocumentItem_SalesDocument_ID AS Doc_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SourceOrder_SalesDocumentItem_ID IN (SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID={ID})")

                ' The invoice status of every document found is recomputed. Duplicates across the
                ' three tables are not merged.
                For i As Integer = 0 To tables.GetUpperBound(0)
                  If tables(i) IsNot Nothing Then
                    For j As Integer = 0 To tables(i).RowCount - 1
                      Items.ProductBase.UpdateDocumentInvoiceStatusFromItems(dbs, Me.Prefix, tables(i).GetValue(j, "Doc_ID"))
                    Next
                  End If
                Next

            End Select
          End If
        End If
      End If

      ' The company-related checks below run only when the cache returns more than one ID for this
      ' key.
      If Portal.Cache.GetCachedIDs("73282322-ad0b-4ad0-a08c-4af49deee133").Count > 1 Then
        ' For a new document, or when any of the four account links or the company changed, checks
        ' that none of the linked accounts is blocked for the document's company.
        If Me.ID = 0 OrElse
            (Me.Properties($"{m_Prefix}Document_Account_ID").HasChanged OrElse
             Me.Properties($"{m_Prefix}Document_AddressDeliveryNoteTo_Account_ID").HasChanged OrElse
             Me.Properties($"{m_Prefix}Document_AddressDocumentCopyTo_Account_ID").HasChanged OrElse
             Me.Properties($"{m_Prefix}Document_AddressInvoiceTo_Account_ID").HasChanged OrElse
             Me.Properties($"{m_Prefix}Document_Company_ID").HasChanged) Then

          dbs.AddMark("SalesPurchaseDocumentAccountSecurity")

          ' Create a SelectSQL statement to retrieve a list of Accounts.
          Dim sql As String
          ' Returns an account that has item security active, has no security setting relating it
          ' to the document company, and has at least one setting for the given business object.
          ' Each property value goes through CLng before being placed in the IN list.
          sql = "SELECT Account_ID FROM terpAccounts WHERE " &
                        $"Account_ID IN ({CLng(Me.Properties($"{m_Prefix}Document_Account_ID").Value)},{CLng(Me.Properties($"{m_Prefix}Document_AddressDeliveryNoteTo_Account_ID").Value)},{CLng(Me.Properties($"{m_Prefix}Document_AddressDocumentCopyTo_Account_ID").Value)},{CLng(Me.Properties($"{m_Prefix}Document_AddressInvoiceTo_Account_ID").Value)}) AND Account_ItemSecurityActive = 1 AND " &
                        $"NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Account_ID AND ItemSecuritySetting_Related_Item_ID = {CLng(Me.Properties($"{m_Prefix}Document_Company_ID").Value)}) " &
                        $"AND EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Account_ID AND ItemSecuritySetting_BOID = {Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519")})"

          ' CheckType.Empty makes the query a rule that must return no rows. Any row returned
          ' means a linked account conflicts with the company.
          dbs.AddCheck(CheckType.Empty, sql)
          dbs.AddMark("")
        End If

        ' The financial account, tax code and bank account checks are skipped for documents in the
        ' purchase orders, warehouse arrivals and good issues groups.
        If Not Me.BusinessObject.IsInGroup(Constants.Purchase.Groups.Orders.Guid) AndAlso
            Not Me.BusinessObject.IsInGroup(Constants.Warehouse.Groups.Arrivals.Guid) AndAlso
            Not Me.BusinessObject.IsInGroup(Constants.Warehouse.Groups.GoodIssues.Guid) Then

          If Me.ID = 0 OrElse
              (Me.Properties($"{m_Prefix}Document_FinancialAccount_ID").HasChanged OrElse
               Me.Properties($"{m_Prefix}Document_Company_ID").HasChanged) Then

            dbs.AddMark("SalesPurchaseDocumentFinancialAccountSecurity")

            ' Create a SelectSQL statement to retrieve a list of Financial Accounts.
            Dim sql As String
            ' Finds the financial account if item security is active on it and no security setting
            ' relates it to the document company.
            sql = "SELECT FinancialAccount_ID FROM terpFinancialAccounts WHERE " &
                          $"FinancialAccount_ID = {CLng(Me.Properties($"{m_Prefix}Document_FinancialAccount_ID").Value)} AND FinancialAccount_ItemSecurityActive = 1 AND " &
                          $"NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = {CLng(Me.Properties($"{m_Prefix}Document_Company_ID").Value)})"
            dbs.AddCheck(CheckType.Empty, sql)
            dbs.AddMark("")
          End If

          ' A tax code of 0 means none is set, so there is nothing to check.
          If CLng(Me.Properties($"{m_Prefix}Document_Taxcode_ID").Value) <> 0 Then
            If Me.ID = 0 OrElse
            (Me.Properties($"{m_Prefix}Document_Taxcode_ID").HasChanged OrElse
             Me.Properties($"{m_Prefix}Document_Company_ID").HasChanged) Then
              dbs.AddMark("SalesPurchaseDocumentTaxCodeSecurity")

              ' Create a SelectSQL statement to retrieve a list of Taxcodes.
              Dim sql As String
              ' Flags the tax code when its company relation filter is active and it is not
              ' related to the document company.
              sql = "SELECT Taxcode_ID FROM terpTaxcodes WHERE " &
                            $"Taxcode_ID = {CLng(Me.Properties($"{m_Prefix}Document_Taxcode_ID").Value)} AND Taxcode_CompanyRelationFilterActive = 1 AND " &
                            $"NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_Related_Item_ID = {CLng(Me.Properties($"{m_Prefix}Document_Company_ID").Value)})"
              dbs.AddCheck(CheckType.Empty, sql)
              dbs.AddMark("")
            End If
          End If

          ' Derived classes decide through IsBankAccountSecurityCheckRequired whether this check
          ' applies. A bank account of 0 is not checked.
          If IsBankAccountSecurityCheckRequired() AndAlso Me.BankAccountId <> 0 Then
            If Me.ID = 0 OrElse
            (Me.Properties($"{m_Prefix}Document_BankAccount_ID").HasChanged OrElse
             Me.Properties($"{m_Prefix}Document_Company_ID").HasChanged) Then
              dbs.AddMark("SalesPurchaseDocumentBankAccountCompany")

              ' Flags the bank account when it belongs to another company, or when its financial
              ' account has item security active without a setting for this company. For example,
              ' bank account company 5 on a document of company 7 returns a row.
              Dim sql As String = "SELECT BankAccount_ID FROM terpBankAccounts WHERE " &
                                  $"BankAccount_ID = {Me.BankAccountId} AND (BankAccount_Company_ID <> {CLng(Me.Properties($"{m_Prefix}Document_Company_ID").Value)} OR " &
                                  $"EXISTS (SELECT 1 FROM terpFinancialAccounts WHERE FinancialAccount_ID = BankAccount_FinancialAccount_ID AND FinancialAccount_ItemSecurityActive = 1 AND " &
                                  $"NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = {CLng(Me.Properties($"{m_Prefix}Document_Company_ID").Value)})))"

              dbs.AddCheck(CheckType.Empty, sql)
              dbs.AddMark("")
            End If
          End If

        End If

        ' The cost unit is checked only when one is set. A change of company, site or cost unit
        ' triggers the check again.
        If CLng(Me.Properties($"{m_Prefix}Document_CostUnit_ID").Value) <> 0 Then
          If Me.ID = 0 OrElse
              (Me.Properties($"{m_Prefix}Document_CostUnit_ID").HasChanged OrElse
               Me.Properties($"{m_Prefix}Document_Company_ID").HasChanged OrElse
               Me.Properties($"{m_Prefix}Document_CompanySite_ID").HasChanged) Then

            dbs.AddMark("SalesPurchaseDocumentCostUnit")

            ' Create a SelectSQL statement to retrieve a list of cost units.
            Dim sql As String
            ' A row comes back when the company or site differs, for example cost unit company 5
            ' against document company 7. A NULL column compares as unknown in SQL, so it does not
            ' produce a row.
            sql = "SELECT CostUnit_ID FROM terpCostUnits WHERE " &
                          $"CostUnit_ID = {CLng(Me.Properties($"{m_Prefix}Document_CostUnit_ID").Value)} AND (CostUnit_Company_ID <> {CLng(Me.Properties($"{m_Prefix}Document_Company_ID").Value)} OR CostUnit_CompanySite_ID <> {CLng(Me.Properties($"{m_Prefix}Document_CompanySite_ID").Value)})"
            dbs.AddCheck(CheckType.Empty, sql)
            dbs.AddMark("")
          End If
        End If
      End If

      ' The base save is queued after all checks above, so the checks come earlier in the script.
      MyBase.OnSaveInternal(dbs, propertyResolver)

      'CURRENCY AMOUNTS
      If (Me.ID <> 0 AndAlso Me.Properties($"{Me.Prefix}Document_Input_CurrencyRate").HasChanged) _
          OrElse Me.Properties($"{Me.Prefix}Document_CC_CurrencyRate").HasChanged _
          OrElse Me.Properties($"{Me.Prefix}Document_CurrencyRate").HasChanged Then

        ' preload document amount onto items so that they have a value to start with
        ' recalculator will not run if amounttotal = 0 on a product item
        If Not m_SuppressDocumentItemCurrencyAmountUpdate Then
          ' Only product lines, both discount line kinds and purchase product lines are loaded.
          ' These are the items that carry currency amounts.
          Dim tblItems As Table = Portal.GetTableNoCacheUpdate($"SELECT {Me.Prefix}DocumentItem_ID FROM terp{Me.Prefix}DocumentsItems WHERE {Me.Prefix}DocumentItem_{Me.Prefix}Document_ID = {ID} AND {Me.Prefix}DocumentItem_BOID IN ({Portal.GetItemIDbyGUID(GUID_SALES_LINE_PRODUCT)}, {Portal.GetItemIDbyGUID(GUID_SALES_LINE_DISCOUNT_SUBTOTAL)}, {Portal.GetItemIDbyGUID(GUID_SALES_LINE_DISCOUNT_DOCUMENT)}, {Portal.GetItemIDbyGUID(GUID_PURCHASE_LINE_PRODUCT)})")

          ' With no matching items, the document totals are not refreshed here either.
          If tblItems.RowCount > 0 Then

            For i As Integer = 0 To tblItems.RowCount - 1
              ' Each item is opened so its currency amounts are recomputed from the document's new
              ' rates, then saved into the same script.
              Dim itm As Items.DocumentItemBase = DirectCast(Me.OpenItem(tblItems.GetValueAsInt64(i, $"{Me.Prefix}DocumentItem_ID"), BusinessItem.OpenStyle.Normal, Nothing), Items.DocumentItemBase)
              itm.UpdateCurrencyAmounts()
              ' Keeps each item save from refreshing the document totals. They are refreshed once
              ' by RefreshAmounts after the loop.
              itm.DoNotRefreshTotals = True
              itm.SaveAndCloseToDBScript(dbs, False)
            Next

            ' Recalculates the document amounts once, inside the same script, after all item saves
            ' are queued.
            RefreshAmounts(dbs, Me.Prefix, Me.ID.ToString())
          End If
        End If
      End If

    End Sub
#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds SQL filters for the bank account, cost unit and payment detail lookups on top of the
    ''' base rules.
    ''' </summary>
    Protected Overrides Sub SetUserValidationRulesSQL()
      MyBase.SetUserValidationRulesSQL()

      ' The bank account rule comes from an overridable function, so derived documents can replace
      ' it.
      Me.Properties($"{Prefix}Document_BankAccount_ID").UserValidationRuleSQL = GetBankAccountUserValidationRuleSql()
      ' The doubled braces give literal braces, so with prefix "Sales" this yields
      ' CostUnit_Company_ID=0[{SalesDocument_Company_ID}]. A cost unit with a NULL or 0 company or
      ' site passes for any document.
      Me.Properties($"{Prefix}Document_CostUnit_ID").UserValidationRuleSQL = $"(CostUnit_Company_ID IS NULL OR CostUnit_Company_ID=0[{{{Prefix}Document_Company_ID}}]) AND (CostUnit_CompanySite_ID IS NULL OR CostUnit_CompanySite_ID=0[{{{Prefix}Document_CompanySite_ID}}])"
      ' Offers only active payment details that belong to the document's account.
      Me.Properties($"{Prefix}Document_AccountPaymentDetail_ID").UserValidationRuleSQL = $"AccountPaymentDetail_Account_ID=0[{{{Prefix}Document_Account_ID}}] AND AccountPaymentDetail_Active = 1"
    End Sub

    ''' <summary>
    ''' Offers active bank accounts of the document's company. With prefix "Purchase" the token
    ''' becomes 0[{PurchaseDocument_Company_ID}].
    ''' </summary>
    Protected Overridable Function GetBankAccountUserValidationRuleSql() As String
      Return $"BankAccount_Company_ID=0[{{{Prefix}Document_Company_ID}}] AND BankAccount_Active=1"
    End Function

    ''' <summary>
    ''' Sets the FAC and document rates, then recomputes all amount variants through UpdateAmounts.
    ''' </summary>
    Private Sub RefreshCurrencies()
      Dim calculator = CurrencyCalculatorFactory.Instance
      ' An unset DocumentDate is Nothing, so today's date is used for the rate lookup instead.
      Dim dt As Date = If(Me.DocumentDate <> Nothing, Me.DocumentDate, Date.Today)
      Dim bcId As Long = calculator.BaseCurrency.Id
      Dim dcId As Long = CLng(Me.Properties($"{Prefix}Document_Currency_ID").Value)
      Dim ccId As Long = CLng(Me.Properties($"{Prefix}Document_CC_Currency_ID").Value)
      Dim facId As Long = CLng(Me.Properties($"{Prefix}Document_FAC_Currency_ID").Value)


      ' Nothing happens unless the document currency, company, FAC currency and CC currency are
      ' all set. Otherwise the stored rates and amounts stay as they are.
      If dcId <> 0L AndAlso Me.CompanyId <> 0L AndAlso facId <> 0L AndAlso ccId <> 0L Then
        Dim inputRate As Decimal = CDec(Me.Properties($"{Prefix}Document_Input_CurrencyRate").Value)
        Dim ccRate As Decimal = CDec(Me.Properties($"{Prefix}Document_CC_CurrencyRate").Value)

        ' FINANCIAL ACCOUNT
        Dim facRate As Decimal = 1
        ' The typed input rate is reused only when the financial account currency is the document
        ' currency and CC is the base currency. Otherwise the calculator supplies the company's
        ' rate for the date.
        If facId = dcId AndAlso ccId = bcId Then
          facRate = inputRate
        Else
          facRate = calculator.GetExchangeRate(facId, Me.CompanyId, dt)
        End If
        Me.Properties($"{Prefix}Document_FAC_CurrencyRate").ManagedValue = facRate

        ' DOCUMENT
        Dim docRate As Decimal = 1
        ' When CC is the base currency the input rate is the document rate. Otherwise the
        ' calculator supplies the rate for the document currency.
        If ccId = bcId Then
          docRate = inputRate
        Else
          docRate = calculator.GetExchangeRate(dcId, Me.CompanyId, dt)
        End If
        Me.Properties($"{Prefix}Document_CurrencyRate").ManagedValue = docRate

        UpdateAmounts()
      End If
    End Sub

    ''' <summary>
    ''' Derives the CC, FAC and BC amounts from the document-currency amounts, using the rates
    ''' already stored on the document. RefreshCurrencies calls it after setting those rates.
    ''' </summary>
    Private Sub UpdateAmounts()
      Dim calculator = CurrencyCalculatorFactory.Instance
      Dim dt As Date = If(Me.DocumentDate <> Nothing, Me.DocumentDate, Date.Today)
      Dim bcId As Long = calculator.BaseCurrency.Id
      Dim dcId As Long = CLng(Me.Properties($"{Prefix}Document_Currency_ID").Value)
      Dim ccId As Long = CLng(Me.Properties($"{Prefix}Document_CC_Currency_ID").Value)
      Dim facId As Long = CLng(Me.Properties($"{Prefix}Document_FAC_Currency_ID").Value)

      Dim inputRate As Decimal = CDec(Me.Properties($"{Prefix}Document_Input_CurrencyRate").Value)
      Dim ccRate As Decimal = CDec(Me.Properties($"{Prefix}Document_CC_CurrencyRate").Value)
      Dim facRate As Decimal = CDec(Me.Properties($"{Prefix}Document_FAC_CurrencyRate").Value)

      ' Item-level amounts are handled only when this object carries the item FAC rate property.
      If Me.Properties.Exists($"{Prefix}DocumentItem_FAC_CurrencyRate") Then
        ' ITEM 
        Dim itmFacId As Long = CLng(Me.Properties($"{Prefix}DocumentItem_FAC_Currency_ID").Value)

        If itmFacId <> 0L Then

          ' FINANCIAL ACCOUNT
          Dim itmFacRate As Decimal = 0
          ' Uses the same rule as the document FAC rate: the input rate is reused only when the
          ' item FAC currency is the document currency and CC is the base currency.
          If itmFacId = dcId AndAlso ccId = bcId Then
            itmFacRate = inputRate
          Else
            itmFacRate = calculator.GetExchangeRate(itmFacId, Me.CompanyId, dt)
          End If
          Me.Properties($"{Prefix}DocumentItem_FAC_CurrencyRate").ManagedValue = itmFacRate

          ' Applies to both the net amount and the tax amount of the item.
          For Each name As String In {"DocumentItem_Amount", "DocumentItem_AmountTax"}
            ' AMOUNT
            Dim dcVal As Decimal = CDec(Me.Properties($"{Prefix}{name}").Value)
            Dim ccVal As Decimal = dcVal
            If ccId <> dcId Then
              ' CC differs from the document currency, so the value is converted with the input
              ' rate. When they are equal, the document value is copied.
              ccVal = calculator.ChangeUsingRate(dcVal, dcId, ccId, inputRate)
            End If

            ' AMOUNT FINANCIAL ACCOUNT
            If itmFacId <> ccId Then
              If itmFacId <> dcId Then
                If itmFacRate <> 0 Then
                  ' The rate passed is the CC rate divided by the FAC rate. For example, ccRate
                  ' 1.1 and itmFacRate 0.88 give 1.25.
                  Me.Properties($"{Prefix}{name}FAC").ManagedValue = calculator.ChangeUsingRate(ccVal, ccId, itmFacId, (ccRate / itmFacRate))
                Else
                  ' A zero FAC rate would divide by zero, so the FAC amount is set to 0 instead.
                  Me.Properties($"{Prefix}{name}FAC").ManagedValue = 0
                End If
              Else
                ' The FAC currency is the document currency, so the original value is used without
                ' conversion.
                Me.Properties($"{Prefix}{name}FAC").ManagedValue = dcVal
              End If
            Else
              Me.Properties($"{Prefix}{name}FAC").ManagedValue = ccVal
            End If
          Next
        End If
        ' The CC value is computed again here, the same way as in the loop above, and stored as
        ' the CC amount for each item field.
        For Each name As String In {"DocumentItem_Amount", "DocumentItem_AmountTax"}
          Dim p As BusinessProperty = Me.Properties($"{Prefix}{name}")
          Dim dcVal As Decimal = CDec(p.Value)
          Dim ccVal As Decimal = dcVal
          If ccId <> dcId Then
            ccVal = calculator.ChangeUsingRate(dcVal, dcId, ccId, inputRate)
          End If
          Me.Properties(p.Name & "CC").ManagedValue = ccVal

          ' Under implicit conversion a nonzero ccId is True. Without a CC currency no BC amount
          ' is written.
          If ccId Then
            ' AMOUNT BASE CURRENCY
            If bcId <> ccId Then
              ' When the base currency equals the document currency the document value is copied.
              ' When it equals CC, the CC value is copied. Otherwise the CC value is converted
              ' with the CC rate.
              If bcId <> dcId Then
                Me.Properties(p.Name & "BC").ManagedValue = calculator.ChangeUsingRate(ccVal, ccId, bcId, ccRate)
              Else
                Me.Properties(p.Name & "BC").ManagedValue = dcVal
              End If
            Else
              Me.Properties(p.Name & "BC").ManagedValue = ccVal
            End If
          End If
        Next
      End If

      ' The document total and tax always get a CC amount. A FAC amount is written only when a FAC
      ' currency is set, and a BC amount only when a CC currency is set.
      For Each name As String In {"Document_AmountTotal", "Document_AmountTax"}

        Dim p As BusinessProperty = Me.Properties($"{Prefix}{name}")

        ' AMOUNT
        Dim dcVal As Decimal = CDec(p.Value)
        Dim ccVal As Decimal = dcVal
        If ccId <> dcId Then
          ccVal = calculator.ChangeUsingRate(dcVal, dcId, ccId, inputRate)
        End If
        Me.Properties(p.Name & "CC").ManagedValue = ccVal

        If facId Then
          ' AMOUNT FINANCIAL ACCOUNT
          If facId <> ccId Then
            If facId <> dcId Then
              If facRate <> 0 Then
                ' Same rate derivation as for items, for example ccRate 1.2 and facRate 0.96 give
                ' 1.25. A zero facRate yields a FAC amount of 0.
                Me.Properties(p.Name & "FAC").ManagedValue = calculator.ChangeUsingRate(ccVal, ccId, facId, (ccRate / facRate))
              Else
                Me.Properties(p.Name & "FAC").ManagedValue = 0
              End If
            Else
              Me.Properties(p.Name & "FAC").ManagedValue = dcVal
            End If
          Else
            Me.Properties(p.Name & "FAC").ManagedValue = ccVal
          End If
        End If

        ' Uses the same base-currency order as for items: equal to CC copies the CC value, equal
        ' to the document currency copies the document value, and otherwise the CC value is
        ' converted with the CC rate.
        If ccId Then
          ' AMOUNT BASE CURRENCY
          If bcId <> ccId Then
            If bcId <> dcId Then
              Me.Properties(p.Name & "BC").ManagedValue = calculator.ChangeUsingRate(ccVal, ccId, bcId, ccRate)
            Else
              Me.Properties(p.Name & "BC").ManagedValue = dcVal
            End If
          Else
            Me.Properties(p.Name & "BC").ManagedValue = ccVal
          End If
        End If
      Next
    End Sub

#End Region
  End Class
#End Region

End Namespace
#End Region
