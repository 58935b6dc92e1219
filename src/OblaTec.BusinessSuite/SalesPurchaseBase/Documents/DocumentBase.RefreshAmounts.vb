' Builds, but does not run, the database script that recalculates a sales or purchase document's
' money fields. RefreshAmounts appends selects, conditional blocks and UPDATE statements to the
' given DBScript, and later statements read earlier results through [{ResultSet...}] placeholders.
' For sales prefixes it first renumbers the item tree, then recomputes group, product and order
' discount lines, each followed by the same chain of tax, net, CC and FAC/BC updates. It then sums
' the items, rounds tax and gross total to the currency's rounding steps, and writes document
' totals in document, CC, FAC and base currency. An optional extension gets hooks at fixed points,
' and everything is skipped when the document currency row is not found.
Imports System.Drawing
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Provider.Database
Imports OblaTec.BW2Provider.FastQuery
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Attachments
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.EnhancedDeliveries
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.EnhancedMaterialPostings
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.EnhancedOrders
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.EnhancedQuotes
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.ItemFields
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Wizards
Imports Nortavex.Business
Imports Nortavex.Business.Currency
Imports Nortavex.BW2Client
Imports Nortavex.Controls
Imports System.Windows.Forms
Imports Nortavex.Workflows
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Batches
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Delegates
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Interfaces
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Enums
Imports Nortavex.Business.CurrencyExchange
Imports Nortavex.Accounts.Search.ClientInfo
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser.Extensions
Imports Nortavex.Connectivity.EBilling
Imports Nortavex.Shared.Extensions

Namespace SalesPurchaseBase.Documents

    Partial Public MustInherit Class DocumentBase
        Inherits BusinessSuiteBase

#Region "Summary Tab"
#End Region

#Region "Sales / Purchase Shared"
        ''' <summary>
        ''' Only appends to dbs; nothing runs here. DocumentIDSubquery is pasted verbatim after "="
        ''' in every WHERE, so it must be a scalar SQL expression or a placeholder that yields one
        ''' document ID. Prefix is pasted into table and column names such as terp{Prefix}Documents,
        ''' so its spelling must match the schema.
        ''' </summary>
        Public Shared Sub RefreshAmounts(ByVal dbs As Database.DBScript, ByVal Prefix As String, ByVal DocumentIDSubquery As String)
            ' Rate column of the document itself. It is used only by the first totals UPDATE, and
            ' the final UPDATE recomputes the BC values that this column feeds.
            Dim CurrencyRateField As String = Prefix & "Document_CurrencyRate"
            ' May return Nothing, so every hook call is guarded. The hooks let an extension add
            ' its own statements before the discount lines, before the totals and after the
            ' totals.
            Dim refreshAmountsExtension As IRefreshAmountsExtension = RefreshAmountsExtensionFactory.GetInstance(dbs.Portal)
            ' Reads the document currency's rounding steps for amounts and tax, plus its exchange
            ' basis. A stored step of 0 becomes 0.01 because the Precision selects take LOG10 of
            ' it, and LOG10(0) fails.
            dbs.AddSelect("CurrencySplit", "SELECT " _
                & "CASE Currency_" & Prefix & "Mod WHEN 0 THEN 0.01 ELSE Currency_" & Prefix & "Mod END AS Currency_" & Prefix & "Mod, " _
                & "CASE Currency_" & Prefix & "TaxMod WHEN 0 THEN 0.01 ELSE Currency_" & Prefix & "TaxMod END AS Currency_" & Prefix & "TaxMod, Currency_ExchangeBasis " _
                & "FROM terpCurrencies WHERE Currency_ID IN (SELECT " & Prefix & "Document_Currency_ID FROM terp" & Prefix & "Documents WHERE " & Prefix & "Document_ID=" & DocumentIDSubquery & ")")
            ' Opens a block that the final AddEndIf at the end of the method closes. If the
            ' document or its currency row is missing, none of the statements below run.
            dbs.AddIf(DBCondition.NonEmpty, "CurrencySplit")
            ' Turns the tax rounding step into integers. CurrBase is the power of ten that makes
            ' the step whole, CurrSplit is the step in those units, and CurrCorr is half of it.
            ' For a step of 0.05: LOG10 is -1.30, ABS gives 1.30, CEILING gives 2, so CurrBase is
            ' 100, CurrSplit 5 and CurrCorr 2. For 0.01 the values are 100, 1 and 0, so only plain
            ' cent rounding applies.
            dbs.AddSelect("Precision", "SELECT POWER(10,CEILING(ABS(LOG10([{ResultSet.CurrencySplit.Currency_" & Prefix & "TaxMod}])))) AS CurrBase, FLOOR(POWER(10,CEILING(ABS(LOG10([{ResultSet.CurrencySplit.Currency_" & Prefix & "TaxMod}]))))* [{ResultSet.CurrencySplit.Currency_" & Prefix & "TaxMod}]) AS CurrSplit, FLOOR((POWER(10,CEILING(ABS(LOG10([{ResultSet.CurrencySplit.Currency_" & Prefix & "TaxMod}]))))*[{ResultSet.CurrencySplit.Currency_" & Prefix & "TaxMod}])/2) AS CurrCorr")
            Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
            ' This is placeholder text, not a number. It is inserted into the CC conversions below
            ' and filled from the CurrencySplit row when the script runs.
            Dim sExchangeBasis As String = "[{ResultSet.CurrencySplit.Currency_ExchangeBasis}]"
            ' The base currency ID and its decimals are written into the SQL text as literals when
            ' the script is built.
            Dim baseCurrencyDecimals = currencyCalculator.BaseCurrency.DecimalPlaces

            ' Discount lines are recalculated for any prefix starting with "sales" in any case.
            ' The IncludeInSum filter on the totals further down requires the prefix to equal
            ' "sales" exactly.
            If Prefix.StartsWith("sales", StringComparison.InvariantCultureIgnoreCase) Then

                If refreshAmountsExtension IsNot Nothing Then
                    ' Runs before node numbers are rebuilt, so statements it adds still see the
                    ' old SalesDocumentItem_NodeNumber values.
                    refreshAmountsExtension.BeforeDiscountLines(dbs, Prefix, DocumentIDSubquery)
                End If

                ' get item id for order line item
                Dim orderLineItemId As Long = Portal.CurrentInstance.GetItemIDbyGUID("02828481-72FE-4FC4-B90C-E6C9B03ADCAC")
                ' Lines of this item type discount the subtotal of their branch in the item tree;
                ' see GroupDiscountLines below.
                Dim groupDiscountLineId As Long = Portal.CurrentInstance.GetItemIDbyGUID(GUID_SALES_LINE_DISCOUNT_SUBTOTAL)
                ' Update node number
                Dim sSQLStatement = "WITH CTE (NodeNumber, ID) AS ("
                sSQLStatement &= "    SELECT"
                sSQLStatement &= "        '.' + CAST(ROW_NUMBER() OVER (ORDER BY SalesDocumentItem_ID)AS NVARCHAR(MAX)) AS NodeNumber,"
                sSQLStatement &= "        SalesDocumentItem_ID"
                sSQLStatement &= "    FROM terpSalesDocumentsItems"
                ' A parent of 0 is treated like NULL; without this, such items would get no number
                ' and fall out of every group.
                sSQLStatement &= "    WHERE SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery & " AND (SalesDocumentItem_Parent_SalesDocumentItem_ID IS NULL OR SalesDocumentItem_Parent_SalesDocumentItem_ID = 0)"
                sSQLStatement &= "    UNION ALL"
                sSQLStatement &= "    SELECT"
                sSQLStatement &= "        CTE.NodeNumber + '.' + CAST(ROW_NUMBER() OVER (ORDER BY SalesDocumentItem_ID)AS NVARCHAR(MAX)) AS NodeNumber,"
                sSQLStatement &= "        terpSalesDocumentsItems.SalesDocumentItem_ID"
                sSQLStatement &= "    FROM CTE"
                sSQLStatement &= "    JOIN terpSalesDocumentsItems ON terpSalesDocumentsItems.SalesDocumentItem_Parent_SalesDocumentItem_ID = CTE.ID"
                sSQLStatement &= "    WHERE SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery
                sSQLStatement &= ") "
                sSQLStatement &= "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_NodeNumber = NodeNumber "
                sSQLStatement &= "FROM terpSalesDocumentsItems JOIN CTE ON SalesDocumentItem_ID = CTE.ID"
                dbs.AddSQL(sSQLStatement)

                ' find order level discount lines
                sSQLStatement = "SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID FROM terpSalesDocumentsItems"
                sSQLStatement &= " JOIN terpSalesDocumentsItems2 ON SalesDocumentItem_ID = SalesDocumentItem2_ID"
                sSQLStatement &= " WHERE SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery & " AND SalesDocumentItem_BOID = " & orderLineItemId
                sSQLStatement &= " AND (SalesDocumentItem_Discount IS NULL OR SalesDocumentItem_Discount = 0)"
                sSQLStatement &= " AND (SalesDocumentItem2_Item01_Item_ID IS NULL OR SalesDocumentItem2_Item01_Item_ID = 0)"
                dbs.AddSelect("OrderDiscountLine", sSQLStatement)
                ' find product level discount lines
                sSQLStatement = "SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID, SalesDocumentItem2_Item01_Item_ID FROM terpSalesDocumentsItems"
                sSQLStatement &= " JOIN terpSalesDocumentsItems2 ON SalesDocumentItem_ID = SalesDocumentItem2_ID"
                sSQLStatement &= " WHERE SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery & " AND SalesDocumentItem_BOID = " & orderLineItemId
                sSQLStatement &= " AND (SalesDocumentItem_Discount IS NULL OR SalesDocumentItem_Discount = 0)"
                sSQLStatement &= " AND SalesDocumentItem2_Item01_Item_ID < 0"
                dbs.AddSelect("ProductDiscountLines", sSQLStatement)
                ' group level discount lines
                sSQLStatement = "SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID,"
                ' Cuts the node number after its last dot and keeps the dot, which gives the path
                ' of the line's parent. For '.2.3', the reversed text is '3.2.' with the dot at
                ' position 2, so LEFT takes 4 - 2 + 1 = 3 characters and yields '.2.'. A top-level
                ' '.3' yields just '.', which matches every item of the document.
                sSQLStatement &= " LEFT(SalesDocumentItem_NodeNumber, LEN(SalesDocumentItem_NodeNumber) - CHARINDEX('.', REVERSE(SalesDocumentItem_NodeNumber)) + 1) AS NodeNumberPrefix"

                sSQLStatement &= ", SalesDocumentItem_IncludeInSum"
                sSQLStatement &= " FROM terpSalesDocumentsItems"
                sSQLStatement &= " WHERE SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery & " AND SalesDocumentItem_BOID = " & groupDiscountLineId
                sSQLStatement &= " AND (SalesDocumentItem_Discount IS NULL OR SalesDocumentItem_Discount = 0)"
                ' Deepest lines come first. An inner group discount lies inside its outer group's
                ' prefix and is summed by it, so it must already hold its new amount when the
                ' outer one is computed.
                sSQLStatement &= " ORDER BY LEN(SalesDocumentItem_NodeNumber) DESC"
                dbs.AddSelect("GroupDiscountLines", sSQLStatement)

                ' Recomputes a line's tax from its amount, rounded to 2 places. Inclusive codes
                ' take the tax share of a gross amount, percent/(100+percent); other codes take
                ' percent/100 of a net amount. At 19%, an inclusive -11.90 gives -1.90, and an
                ' exclusive -10.00 also gives -1.90. The text ends at "ID = ", so each use appends
                ' the ID placeholder of the line to update.
                Dim sSQLTaxInclusiveCorrection = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_AmountTax = "
                sSQLTaxInclusiveCorrection &= "dbo.BW2_BankersRound(SalesDocumentItem_Amount * (SELECT CASE WHEN Taxcode_IsInclusive = 1 "
                sSQLTaxInclusiveCorrection &= "THEN (1.0 / (100.0 + Taxcode_Percent)) * Taxcode_Percent "
                sSQLTaxInclusiveCorrection &= "ELSE 1.0 / 100.0 * Taxcode_Percent END "
                sSQLTaxInclusiveCorrection &= "FROM terpTaxcodes WHERE Taxcode_ID = SalesDocumentItem_Taxcode_ID), 2) "
                sSQLTaxInclusiveCorrection &= " WHERE SalesDocumentItem_ID = "
                ' Change following after TAX Inclusive
                Dim sSQLStep2 = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_AmountDisplay = SalesDocumentItem_Amount,"
                sSQLStep2 &= " SalesDocumentItem_Amount = (SELECT CASE WHEN Taxcode_IsInclusive = 1 "
                sSQLStep2 &= "THEN SalesDocumentItem_Amount - SalesDocumentItem_AmountTax "
                sSQLStep2 &= "ELSE SalesDocumentItem_Amount END "
                sSQLStep2 &= "FROM terpTaxcodes WHERE Taxcode_ID = SalesDocumentItem_Taxcode_ID) "
                sSQLStep2 &= "WHERE SalesDocumentItem_ID = "
                ' When the CC currency equals the document currency, the CC amounts copy the
                ' document amounts. Otherwise they are converted with the document's input rate
                ' divided by the document currency's exchange basis, then rounded to the CC
                ' currency's rounding. For example, 100 at rate 1.1 and basis 1 gives 110.
                Dim sSQLCComment = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_AmountCC=CASE WHEN SalesDocument_CC_Currency_ID=SalesDocument_Currency_ID"
                sSQLCComment &= " THEN SalesDocumentItem_Amount ELSE dbo.BW2_BankersRound(SalesDocumentItem_Amount * SalesDocument_Input_CurrencyRate / " & sExchangeBasis & ",cc.Currency_Rounding) END"
                sSQLCComment &= ",SalesDocumentItem_AmountTaxCC=CASE WHEN SalesDocument_CC_Currency_ID =SalesDocument_Currency_ID"
                sSQLCComment &= " THEN SalesDocumentItem_AmountTax ELSE dbo.BW2_BankersRound(SalesDocumentItem_AmountTax * SalesDocument_Input_CurrencyRate / " & sExchangeBasis & ",cc.Currency_Rounding) END"
                sSQLCComment &= " FROM terpSalesDocumentsItems"
                sSQLCComment &= " INNER JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID "
                sSQLCComment &= " INNER JOIN terpCurrencies cc ON cc.Currency_ID=SalesDocument_CC_Currency_ID"
                sSQLCComment &= " WHERE SalesDocumentItem_ID = "

                ' Reads the CC amounts, so it must run after the CC update. FAC reuses the
                ' document or CC amount when the currencies match; otherwise it converts from CC
                ' through the CC rate, both exchange bases and the FAC rate. BC reuses the
                ' document or CC amount when either one is in the base currency. Otherwise it
                ' converts CC with the CC rate over the CC exchange basis, rounded to the base
                ' decimals: 110 at rate 0.9 and basis 1 gives 99.
                Dim sSQLFACCalculation = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_AmountFAC=CASE WHEN SalesDocumentItem_FAC_Currency_ID=SalesDocument_Currency_ID" _
                    & " THEN SalesDocumentItem_Amount WHEN SalesDocumentItem_FAC_Currency_ID=SalesDocument_CC_Currency_ID THEN SalesDocumentItem_AmountCC" _
                    & " ELSE dbo.BW2_BankersRound(SalesDocumentItem_AmountCC * SalesDocument_CC_CurrencyRate * fac.Currency_ExchangeBasis / cc.Currency_ExchangeBasis / SalesDocumentItem_FAC_CurrencyRate,fac.Currency_Rounding) END" _
                    & ", SalesDocumentItem_AmountTaxFAC=CASE WHEN SalesDocumentItem_FAC_Currency_ID=SalesDocument_Currency_ID THEN SalesDocumentItem_AmountTax" _
                    & " WHEN SalesDocumentItem_FAC_Currency_ID=SalesDocument_CC_Currency_ID THEN SalesDocumentItem_AmountTaxCC" _
                    & " ELSE dbo.BW2_BankersRound(SalesDocumentItem_AmountTaxCC * SalesDocument_CC_CurrencyRate * fac.Currency_ExchangeBasis / cc.Currency_ExchangeBasis / SalesDocumentItem_FAC_CurrencyRate,fac.Currency_Rounding) END " _
                    & ",SalesDocumentItem_AmountBC=CASE WHEN SalesDocument_Currency_ID=" & currencyCalculator.BaseCurrency.Id & " THEN SalesDocumentItem_Amount" _
                    & " WHEN SalesDocument_CC_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN SalesDocumentItem_AmountCC" _
                    & " ELSE dbo.BW2_BankersRound(SalesDocumentItem_AmountCC * SalesDocument_CC_CurrencyRate / cc.Currency_ExchangeBasis," & baseCurrencyDecimals & ") END " _
                    & ",SalesDocumentItem_AmountTaxBC=CASE WHEN SalesDocument_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN SalesDocumentItem_AmountTax" _
                    & " WHEN SalesDocument_CC_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN SalesDocumentItem_AmountTaxCC" _
                    & " ELSE dbo.BW2_BankersRound(SalesDocumentItem_AmountTaxCC * SalesDocument_CC_CurrencyRate / cc.Currency_ExchangeBasis," & baseCurrencyDecimals & ") END " _
                    & "FROM terpSalesDocumentsItems" _
                    & " INNER JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID" _
                    & " INNER JOIN terpCurrencies cc ON cc.Currency_ID=SalesDocument_CC_Currency_ID" _
                    & " INNER JOIN terpCurrencies fac ON fac.Currency_ID=SalesDocumentItem_FAC_Currency_ID" _
                    & " WHERE SalesDocumentItem_ID = "

                ' The statements up to the matching AddEndIf reach the current GroupDiscountLines
                ' row through ForEach and ForEachOther placeholders.
                dbs.AddIf(DBCondition.NonEmpty, "GroupDiscountLines")
                ' The new amount is -(percent/100 × base), rounded to 2 places. The base sums the
                ' net amounts of exclusive-tax lines and the gross amounts (amount + tax) of
                ' inclusive-tax lines whose node number starts with the line's prefix, excluding
                ' the discount line itself. At 10%, exclusive lines of 200.00 plus an inclusive
                ' line of 100.00 + 19.00 give a base of 319.00 and an amount of -31.90. A NULL
                ' percent yields 0 through COALESCE.
                sSQLStatement = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_Amount = COALESCE(-dbo.BW2_BankersRound((SalesDocumentItem_DiscountPercent / 100 ) * "
                sSQLStatement &= "("
                sSQLStatement &= "COALESCE((SELECT SUM(t1.SalesDocumentItem_Amount) FROM terpSalesDocumentsItems t1 WHERE t1.SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery
                sSQLStatement &= " AND t1.SalesDocumentItem_NodeNumber LIKE '[{ForEach.ResultSet.GroupDiscountLines.NodeNumberPrefix}]%'"
                ' Compares each line with the discount line's own flag. Lines left out of the sum
                ' are discounted only by discount lines that are also left out, and included lines
                ' only by included ones.
                sSQLStatement &= " AND t1.SalesDocumentItem_IncludeInSum = terpSalesDocumentsItems.SalesDocumentItem_IncludeInSum"
                sSQLStatement &= " AND t1.SalesDocumentItem_ID <> [{ForEachOther.SalesDocumentItem_ID}] AND EXISTS "
                sSQLStatement &= "(SELECT 1 FROM terpTaxcodes WHERE Taxcode_ID = t1.SalesDocumentItem_Taxcode_ID AND Taxcode_IsInclusive = 0)),0)"
                sSQLStatement &= " + "
                sSQLStatement &= "COALESCE((SELECT SUM(t2.SalesDocumentItem_Amount + t2.SalesDocumentItem_AmountTax) FROM terpSalesDocumentsItems t2 WHERE t2.SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery
                sSQLStatement &= " AND t2.SalesDocumentItem_NodeNumber LIKE '[{ForEachOther.NodeNumberPrefix}]%'"
                sSQLStatement &= " AND t2.SalesDocumentItem_IncludeInSum = terpSalesDocumentsItems.SalesDocumentItem_IncludeInSum"
                sSQLStatement &= " AND t2.SalesDocumentItem_ID <> [{ForEachOther.SalesDocumentItem_ID}] AND EXISTS "
                sSQLStatement &= "(SELECT 1 FROM terpTaxcodes WHERE Taxcode_ID = t2.SalesDocumentItem_Taxcode_ID AND Taxcode_IsInclusive = 1)),0)"
                sSQLStatement &= ")"
                sSQLStatement &= ", 2), 0)"
                sSQLStatement &= " WHERE SalesDocumentItem_ID = [{ForEachOther.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                ' TAX TAX
                sSQLStatement = sSQLTaxInclusiveCorrection & "[{ForEach.ResultSet.GroupDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                ' Change following after TAX Inclusive
                sSQLStatement = sSQLStep2 & "[{ForEach.ResultSet.GroupDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                'Change following after CC
                sSQLStatement = sSQLCComment & "[{ForEach.ResultSet.GroupDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)

                sSQLStatement = sSQLFACCalculation & "[{ForEach.ResultSet.GroupDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)

                ' Adds a server update event for each recalculated line to the script, passing the
                ' line's BOID.
                Portal.CurrentInstance.PostServerEvent(
                    dbs, ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.GroupDiscountLines.SalesDocumentItem_ID}]", "[{ForEachOther.SalesDocumentItem_BOID}]", Long.MaxValue, Long.MaxValue, "", "")
                dbs.AddEndIf()

                dbs.AddIf(DBCondition.NonEmpty, "ProductDiscountLines")
                ' Uses the same formula as the group lines. Here the base is every included item
                ' (IncludeInSum = 1) whose product has a Product_Group_Dimension_ID equal to the
                ' line's negative Item01 value, wherever it sits in the tree.
                sSQLStatement = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_Amount = COALESCE(-dbo.BW2_BankersRound((SalesDocumentItem_DiscountPercent / 100 ) * "
                sSQLStatement &= "("
                sSQLStatement &= "COALESCE((SELECT SUM(t1.SalesDocumentItem_Amount) FROM terpSalesDocumentsItems t1 WHERE t1.SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery
                sSQLStatement &= " AND t1.SalesDocumentItem_IncludeInSum = 1 AND EXISTS (SELECT 1 FROM terpProducts WHERE Product_Group_Dimension_ID = "
                sSQLStatement &= "[{ForEach.ResultSet.ProductDiscountLines.SalesDocumentItem2_Item01_Item_ID}] AND t1.SalesDocumentItem_Product_ID = Product_ID) AND EXISTS "
                sSQLStatement &= "(SELECT 1 FROM terpTaxcodes WHERE Taxcode_ID = t1.SalesDocumentItem_Taxcode_ID AND Taxcode_IsInclusive = 0)),0)"
                sSQLStatement &= " + "
                sSQLStatement &= "COALESCE((SELECT SUM(t2.SalesDocumentItem_Amount + t2.SalesDocumentItem_AmountTax) FROM terpSalesDocumentsItems t2 WHERE t2.SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery
                sSQLStatement &= " AND t2.SalesDocumentItem_IncludeInSum = 1 AND EXISTS (SELECT 1 FROM terpProducts WHERE Product_Group_Dimension_ID = "
                sSQLStatement &= "[{ForEachOther.SalesDocumentItem2_Item01_Item_ID}] AND t2.SalesDocumentItem_Product_ID = Product_ID) AND EXISTS "
                sSQLStatement &= "(SELECT 1 FROM terpTaxcodes WHERE Taxcode_ID = t2.SalesDocumentItem_Taxcode_ID AND Taxcode_IsInclusive = 1)),0)"
                sSQLStatement &= ")"
                sSQLStatement &= ", 2), 0)"
                sSQLStatement &= " WHERE SalesDocumentItem_ID = [{ForEachOther.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                ' TAX TAX
                sSQLStatement = sSQLTaxInclusiveCorrection & "[{ForEach.ResultSet.ProductDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                ' Change following after TAX Inclusive
                sSQLStatement = sSQLStep2 & "[{ForEach.ResultSet.ProductDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                'Change following after CC
                sSQLStatement = sSQLCComment & "[{ForEach.ResultSet.ProductDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)

                sSQLStatement = sSQLFACCalculation & "[{ForEach.ResultSet.ProductDiscountLines.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)

                Portal.CurrentInstance.PostServerEvent(
                    dbs, ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.ProductDiscountLines.SalesDocumentItem_ID}]", "[{ForEachOther.SalesDocumentItem_BOID}]", Long.MaxValue, Long.MaxValue, "", "")
                dbs.AddEndIf()

                ' Comes after the group and product discounts, so the document-wide base already
                ' contains their new amounts.
                dbs.AddIf(DBCondition.NonEmpty, "OrderDiscountLine")
                ' The base covers every included line of the document except this one, including
                ' the discount lines just recalculated. This block uses plain ResultSet
                ' placeholders rather than the ForEach form used for group and product lines.
                sSQLStatement = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_Amount = COALESCE(-dbo.BW2_BankersRound((SalesDocumentItem_DiscountPercent / 100 ) * "
                sSQLStatement &= "("
                sSQLStatement &= " COALESCE((SELECT SUM(t1.SalesDocumentItem_Amount) FROM terpSalesDocumentsItems t1"
                sSQLStatement &= " WHERE t1.SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery & " AND t1.SalesDocumentItem_IncludeInSum = 1"
                sSQLStatement &= " AND t1.SalesDocumentItem_ID <> [{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}] AND EXISTS "
                sSQLStatement &= "(SELECT 1 FROM terpTaxcodes WHERE Taxcode_ID = t1.SalesDocumentItem_Taxcode_ID AND Taxcode_IsInclusive = 0)),0)"
                sSQLStatement &= " + "
                sSQLStatement &= "COALESCE((SELECT SUM(t2.SalesDocumentItem_Amount + t2.SalesDocumentItem_AmountTax) FROM terpSalesDocumentsItems t2"
                sSQLStatement &= " WHERE t2.SalesDocumentItem_SalesDocument_ID = " & DocumentIDSubquery & " AND t2.SalesDocumentItem_IncludeInSum = 1"
                sSQLStatement &= " AND t2.SalesDocumentItem_ID <> [{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}] AND EXISTS "
                sSQLStatement &= "(SELECT 1 FROM terpTaxcodes WHERE Taxcode_ID = t2.SalesDocumentItem_Taxcode_ID AND Taxcode_IsInclusive = 1)),0)"
                sSQLStatement &= ")"
                sSQLStatement &= ", 2),0)"
                sSQLStatement &= " WHERE SalesDocumentItem_ID = [{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                ' TAX TAX
                sSQLStatement = sSQLTaxInclusiveCorrection & "[{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                ' Change following after TAX Inclusive
                sSQLStatement = sSQLStep2 & "[{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)
                'Change following after CC
                sSQLStatement = sSQLCComment & "[{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)

                sSQLStatement = sSQLFACCalculation & "[{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}]"
                dbs.AddSQL(sSQLStatement)

                Portal.CurrentInstance.PostServerEvent(
                    dbs, ServerEventEnum.UpdateEvent, "[{ResultSet.OrderDiscountLine.SalesDocumentItem_ID}]", "[{ResultSet.OrderDiscountLine.SalesDocumentItem_BOID}]", Long.MaxValue, Long.MaxValue, "", "")
                dbs.AddEndIf()
            End If

            If refreshAmountsExtension IsNot Nothing Then
                ' Runs for every prefix, after the sales discount lines and before the totals are
                ' summed.
                refreshAmountsExtension.BeforeDocumentTotalAmounts(dbs, Prefix, DocumentIDSubquery)
            End If

            ' Only the exact prefix "sales" limits the sums to lines with IncludeInSum = 1; every
            ' other prefix sums all its lines. COALESCE makes a document without items yield zero
            ' totals instead of NULL.
            If String.Equals(Prefix, "sales", StringComparison.InvariantCultureIgnoreCase) Then
                dbs.AddSelect("TotalAmount", "SELECT COALESCE(SUM(" & Prefix & "DocumentItem_Amount),0) AS TotalAmount, COALESCE(SUM(" _
                              & Prefix & "DocumentItem_AmountTax),0) AS TotalTax, COALESCE(SUM(" _
                              & Prefix & "DocumentItem_Weight),0) AS TotalWeight FROM terp" & Prefix _
                              & "DocumentsItems LEFT JOIN terpTaxcodes ON " & Prefix & "DocumentItem_Taxcode_ID=Taxcode_ID WHERE " & Prefix & "DocumentItem_" _
                              & Prefix & "Document_ID = " & DocumentIDSubquery & " AND " & Prefix & "DocumentItem_IncludeInSum=1")
            Else
                dbs.AddSelect("TotalAmount", "SELECT COALESCE(SUM(" & Prefix & "DocumentItem_Amount),0) AS TotalAmount, COALESCE(SUM(" _
                              & Prefix & "DocumentItem_AmountTax),0) AS TotalTax, COALESCE(SUM(" _
                  & Prefix & "DocumentItem_Weight),0) AS TotalWeight FROM terp" & Prefix _
                  & "DocumentsItems LEFT JOIN terpTaxcodes ON " & Prefix & "DocumentItem_Taxcode_ID=Taxcode_ID WHERE " & Prefix & "DocumentItem_" _
                  & Prefix & "Document_ID = " & DocumentIDSubquery)
            End If


            ' Rounds the tax total in two stages using the tax-based Precision. MainRoundingDiff
            ' moves it to a multiple of 1/CurrBase. CurrRoundingDiff then moves that value to the
            ' nearest multiple of the tax step, with CurrCorr shifting the modulo. With step 0.05
            ' and tax 12.33: 1233 + 2 = 1235, 1235 % 5 = 0, and 0 - 2 = -2, so the difference is
            ' +0.02 and the tax becomes 12.35. A tax of 12.32 becomes 12.30.
            dbs.AddSelect("TaxRounding", "SELECT " _
                & "dbo.BW2_BankersRound([{ResultSet.Precision.CurrBase}]*[{ResultSet.TotalAmount.TotalTax}],0)/[{ResultSet.Precision.CurrBase}] - [{ResultSet.TotalAmount.TotalTax}] AS MainRoundingDiff, " _
                & "-CONVERT(money,((CONVERT(bigint,(dbo.BW2_BankersRound([{ResultSet.Precision.CurrBase}]*[{ResultSet.TotalAmount.TotalTax}],0)+([{ResultSet.Precision.CurrCorr}]*SIGN([{ResultSet.TotalAmount.TotalTax}])))) " _
                & "% [{ResultSet.Precision.CurrSplit}])-([{ResultSet.Precision.CurrCorr}]*SIGN([{ResultSet.TotalAmount.TotalTax}]))))/[{ResultSet.Precision.CurrBase}] AS CurrRoundingDiff")
            ' The rounded tax is stored as the document tax and is also added to the net total to
            ' form the gross amount that is rounded next.
            dbs.AddSelect("FinalTotalTax", "SELECT [{ResultSet.TotalAmount.TotalTax}]+[{ResultSet.TaxRounding.MainRoundingDiff}]+[{ResultSet.TaxRounding.CurrRoundingDiff}] AS TotalTax")
            ' Gross total. Rounding the gross rather than the net keeps the written document total
            ' on a multiple of the amount step.
            dbs.AddSelect("CorrTotalAmount", "SELECT [{ResultSet.TotalAmount.TotalAmount}]+[{ResultSet.FinalTotalTax.TotalTax}] AS TotalAmount")
            ' Re-adds Precision under the same name using the amount rounding step, so Rounding
            ' reads these values after TaxRounding has already used the tax-based ones. CurrCorr
            ' here already carries the sign of the net total, so the Rounding formula does not
            ' apply SIGN again.
            dbs.AddSelect("Precision", "SELECT POWER(10,CEILING(ABS(LOG10([{ResultSet.CurrencySplit.Currency_" & Prefix & "Mod}])))) AS CurrBase, " _
                & vbCrLf & "FLOOR(POWER(10,CEILING(ABS(LOG10([{ResultSet.CurrencySplit.Currency_" _
                & Prefix & "Mod}]))))* [{ResultSet.CurrencySplit.Currency_" & Prefix & "Mod}]) AS CurrSplit, " _
                & vbCrLf & "FLOOR((POWER(10,CEILING(ABS(LOG10([{ResultSet.CurrencySplit.Currency_" _
                & Prefix & "Mod}]))))*[{ResultSet.CurrencySplit.Currency_" & Prefix & "Mod}])/2) " _
                & vbCrLf & " * SIGN([{ResultSet.TotalAmount.TotalAmount}]) AS CurrCorr")
            ' Applies the same two-stage rounding to the gross total. With step 0.05 and gross
            ' 112.39: 11239 + 2 = 11241, 11241 % 5 = 1, and 1 - 2 = -1, so CurrRoundingDiff is
            ' +0.01 and the gross becomes 112.40.
            dbs.AddSelect("Rounding", "SELECT dbo.BW2_BankersRound([{ResultSet.Precision.CurrBase}]*[{ResultSet.CorrTotalAmount.TotalAmount}],0)/[{ResultSet.Precision.CurrBase}] " _
                          & vbCrLf & "- [{ResultSet.CorrTotalAmount.TotalAmount}] AS MainRoundingDiff, " _
                          & vbCrLf & "- CONVERT(money,((CONVERT(BIGINT,(dbo.BW2_BankersRound([{ResultSet.Precision.CurrBase}]*[{ResultSet.CorrTotalAmount.TotalAmount}],0) " _
                          & vbCrLf & "+ ([{ResultSet.Precision.CurrCorr}]))) % [{ResultSet.Precision.CurrSplit}]) " _
                          & vbCrLf & "- ([{ResultSet.Precision.CurrCorr}]))) / [{ResultSet.Precision.CurrBase}] AS CurrRoundingDiff")
            ' Adds the whole gross rounding difference to the net total. A net of 100.04 with
            ' rounded tax 12.35 becomes 100.05, so net plus tax equals the rounded gross of
            ' 112.40.
            dbs.AddSelect("FinalTotalAmount", "SELECT [{ResultSet.TotalAmount.TotalAmount}]+[{ResultSet.Rounding.MainRoundingDiff}]+[{ResultSet.Rounding.CurrRoundingDiff}] AS TotalAmount")

            ' Writes the totals in document currency. The total is the rounded net plus the
            ' rounded tax plus the document's own AmountRoundingCorrection, and both rounding
            ' differences are stored separately. The last UPDATE below overwrites the BC values
            ' set here from the document rate, using the CC route instead.
            dbs.AddSQL("UPDATE terp" & Prefix & "Documents SET " _
                & Prefix & "Document_AmountTotal= [{ResultSet.FinalTotalAmount.TotalAmount}]+[{ResultSet.FinalTotalTax.TotalTax}]+" & Prefix & "Document_AmountRoundingCorrection, " _
                & Prefix & "Document_AmountTotalBC= dbo.BW2_BankersRound(([{ResultSet.FinalTotalAmount.TotalAmount}]+[{ResultSet.FinalTotalTax.TotalTax}]+" & Prefix & "Document_AmountRoundingCorrection) * " & CurrencyRateField & ",2), " _
                & Prefix & "Document_AmountTax= [{ResultSet.FinalTotalTax.TotalTax}], " _
                & Prefix & "Document_AmountTaxBC= dbo.BW2_BankersRound([{ResultSet.FinalTotalTax.TotalTax}] * " & CurrencyRateField & ",2), " _
                & Prefix & "Document_AmountRoundingDiff = [{ResultSet.Rounding.MainRoundingDiff}]+[{ResultSet.Rounding.CurrRoundingDiff}], " _
                & Prefix & "Document_AmountTaxRoundingDiff = [{ResultSet.TaxRounding.MainRoundingDiff}]+[{ResultSet.TaxRounding.CurrRoundingDiff}], " _
                & Prefix & "Document_WeightTotal= [{ResultSet.TotalAmount.TotalWeight}] " _
                & " WHERE " & Prefix & "Document_ID=" & DocumentIDSubquery)

            ' Needs the totals written just above. It converts them to the CC currency with the
            ' same rule as the item CC amounts.
            dbs.AddSQL("UPDATE terp" & Prefix & "Documents SET " & Prefix _
                & "Document_AmountTotalCC=CASE WHEN " & Prefix & "Document_CC_Currency_ID =" & Prefix & "Document_Currency_ID THEN " & Prefix & "Document_AmountTotal " _
                & "ELSE dbo.BW2_BankersRound(" & Prefix & "Document_AmountTotal * " & Prefix & "Document_Input_CurrencyRate / " & sExchangeBasis & ",cc.Currency_Rounding) END " _
                & "," & Prefix & "Document_AmountTaxCC=CASE WHEN " & Prefix & "Document_CC_Currency_ID =" & Prefix & "Document_Currency_ID THEN " & Prefix & "Document_AmountTax " _
                & "ELSE dbo.BW2_BankersRound(" & Prefix & "Document_AmountTax * " & Prefix & "Document_Input_CurrencyRate / " & sExchangeBasis & ",cc.Currency_Rounding) END FROM terp" & Prefix & "Documents INNER JOIN terpCurrencies cc ON cc.Currency_ID=" _
                & Prefix & "Document_CC_Currency_ID WHERE " & Prefix & "Document_ID=" & DocumentIDSubquery)

            ' Needs AmountTotalCC and AmountTaxCC from the previous statement, so the three
            ' UPDATEs must stay in this order. FAC and BC follow the same cases as the item-level
            ' FAC and BC update.
            dbs.AddSQL("UPDATE terp" & Prefix & "Documents SET " & Prefix _
                       & "Document_AmountTotalFAC=CASE WHEN " & Prefix & "Document_FAC_Currency_ID =" & Prefix & "Document_Currency_ID THEN " & Prefix & "Document_AmountTotal" _
                       & " WHEN " & Prefix & "Document_FAC_Currency_ID =" & Prefix & "Document_CC_Currency_ID THEN " & Prefix & "Document_AmountTotalCC" _
                       & " ELSE dbo.BW2_BankersRound(" & Prefix & "Document_AmountTotalCC * " & Prefix & "Document_CC_CurrencyRate * fac.Currency_ExchangeBasis / cc.Currency_ExchangeBasis / " & Prefix & "Document_FAC_CurrencyRate,fac.Currency_Rounding) END " _
                       & "," & Prefix & "Document_AmountTaxFAC=CASE WHEN " & Prefix & "Document_FAC_Currency_ID =" & Prefix & "Document_Currency_ID THEN " & Prefix & "Document_AmountTax" _
                       & " WHEN " & Prefix & "Document_FAC_Currency_ID =" & Prefix & "Document_CC_Currency_ID THEN " & Prefix & "Document_AmountTaxCC" _
                       & " ELSE dbo.BW2_BankersRound(" & Prefix & "Document_AmountTaxCC * " & Prefix & "Document_CC_CurrencyRate * fac.Currency_ExchangeBasis / cc.Currency_ExchangeBasis / " & Prefix & "Document_FAC_CurrencyRate,fac.Currency_Rounding) END " _
                       & "," & Prefix & "Document_AmountTotalBC=CASE WHEN " & Prefix & "Document_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN " & Prefix _
                       & "Document_AmountTotal WHEN " & Prefix & "Document_CC_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN " & Prefix & "Document_AmountTotalCC" _
                       & " ELSE dbo.BW2_BankersRound(" & Prefix & "Document_AmountTotalCC * " & Prefix & "Document_CC_CurrencyRate / cc.Currency_ExchangeBasis," & baseCurrencyDecimals & ") END " _
                       & "," & Prefix & "Document_AmountTaxBC=CASE WHEN " & Prefix & "Document_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN " & Prefix _
                       & "Document_AmountTax WHEN " & Prefix & "Document_CC_Currency_ID =" & currencyCalculator.BaseCurrency.Id & " THEN " & Prefix & "Document_AmountTaxCC" _
                       & " ELSE dbo.BW2_BankersRound(" & Prefix & "Document_AmountTaxCC * " & Prefix & "Document_CC_CurrencyRate / cc.Currency_ExchangeBasis," & baseCurrencyDecimals & ") END " _
                       & "FROM terp" & Prefix & "Documents" _
                       & " INNER JOIN terpCurrencies cc ON cc.Currency_ID=" & Prefix & "Document_CC_Currency_ID" _
                       & " INNER JOIN terpCurrencies fac ON fac.Currency_ID=" & Prefix & "Document_FAC_Currency_ID " _
                       & " WHERE " & Prefix & "Document_ID=" & DocumentIDSubquery)

            If refreshAmountsExtension IsNot Nothing Then
                ' Runs after all document totals are written, so statements it adds see the final
                ' values.
                refreshAmountsExtension.AfterDocumentTotalAmounts(dbs, Prefix, DocumentIDSubquery)
            End If

            ' Adds the update event for the document itself, as the last step inside the currency
            ' block.
            dbs.Portal.PostServerEvent(dbs,
                                       ServerEventEnum.UpdateEvent, DocumentIDSubquery, "", Long.MaxValue, Long.MaxValue, "", "")

            ' Closes the CurrencySplit block opened near the top. Each sales-only discount block
            ' closes its own If before this point.
            dbs.AddEndIf()
        End Sub
#End Region

    End Class

End Namespace
