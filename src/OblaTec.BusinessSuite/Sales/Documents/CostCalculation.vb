' Computes two cost totals for one sales document, each in several requested currencies: a cost at
' current purchase prices, and an effective cost built from the warehouse stock booked against the
' document's lines. LoadAndCalculate sets the order of steps. LoadData runs three queries, then
' CalculateProductQuantities creates one ProductCosts entry per product variant. The two later
' steps fill those entries with converted effective costs and with the purchase price of best
' priority. Every per-currency array shares the index of m_CurrencyIds, which is the currencyIndex
' the public getters take, and the getters only read m_ProductCosts, so LoadAndCalculate must run
' before them.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Namespace Sales.Documents
    ''' <summary>
    ''' A class to calculate the 'cost' of a document, which means the current purchase price and the (earlier) effective purchase price :
    ''' </summary>
    Public Class CostCalculation
        Private m_DocumentId As Long
        Private m_CompanyId As Long
        ''' <summary>
        ''' The target currencies. Position i here is the index used in every per-currency array and
        ''' in the public getters.
        ''' </summary>
        Private m_CurrencyIds As Long()
        ''' <summary>
        ''' Keyed by product variant id. Only CalculateProductQuantities fills it, so it holds
        ''' exactly the variants returned by the first query.
        ''' </summary>
        Private m_ProductCosts As Dictionary(Of Long, ProductCosts)
        Private m_tbProductQuantities As Table
        Private m_tbEffectivePurchaseCosts As Table
        Private m_tbPurchasePrices As Table
        ''' <summary>
        ''' Accumulator for one variant: the ordered quantity, the quantity already covered by
        ''' effective purchases, and a cost value and a price value per target currency.
        ''' </summary>
        Private Class ProductCosts
            Public Quantity As Decimal
            Public EffectivePurchaseQuantity As Decimal
            Public EffectivePurchaseCosts As Decimal()
            Public PurchasePrice As Decimal()
            ''' <summary>
            ''' Priority of the source that set PurchasePrice, per currency. 0 means nothing has
            ''' been set yet; the price query only delivers 1 or 2.
            ''' </summary>
            Private PurchasePriceSourcePriority As Integer()
            ''' <summary>
            ''' The original currency of the chosen price, used to prefer a source in the same
            ''' currency when priorities are equal.
            ''' </summary>
            Private PurchasePriceSourceCurrencyId As Long()
            Public Sub New(ByVal numberOfCurrencies As Integer)
                ReDim Me.EffectivePurchaseCosts(0 To numberOfCurrencies - 1)
                ReDim Me.PurchasePrice(0 To numberOfCurrencies - 1)
                ReDim Me.PurchasePriceSourcePriority(0 To numberOfCurrencies - 1)
                ReDim Me.PurchasePriceSourceCurrencyId(0 To numberOfCurrencies - 1)
            End Sub
            
            ''' <summary>
            ''' Decides whether a converted price replaces the stored one for one target currency. A
            ''' lower priority number wins, so source 1 beats source 2. On equal priority, only a
            ''' price originally in the target currency may replace one that was converted from
            ''' another currency. Example with target currency 5: a priority-1 price from currency 7
            ''' is stored, a later priority-1 price from currency 5 replaces it, and a priority-2
            ''' price after that is ignored. Returns whether the value was replaced.
            ''' </summary>
            Public Function SetPurchasePrice(ByVal currencyIndex As Integer, ByVal price As Decimal, ByVal priority As Integer, ByVal currencyId As Long, ByVal currencies As Long()) As Boolean
                Dim result As Boolean = False

                ' This comparison is needed because rows arrive sorted by currency before source,
                ' so a source-2 row can come before a source-1 row of the same variant.
                If (PurchasePriceSourcePriority(currencyIndex) = 0) OrElse (PurchasePriceSourcePriority(currencyIndex) > priority) Then
                    result = True
                ElseIf (PurchasePriceSourcePriority(currencyIndex) = priority) AndAlso (currencies(currencyIndex) <> PurchasePriceSourceCurrencyId(currencyIndex)) AndAlso (currencies(currencyIndex) = currencyId) Then
                    result = True
                End If

                If result Then
                    Me.PurchasePrice(currencyIndex) = price
                    Me.PurchasePriceSourcePriority(currencyIndex) = priority
                    Me.PurchasePriceSourceCurrencyId(currencyIndex) = currencyId
                End If

                Return result
            End Function
        End Class

        Public Sub New(ByVal documentId As Long, ByVal companyId As Long, ByVal currencyIds As Long())
            Me.m_DocumentId = documentId
            Me.m_CompanyId = companyId
            ' The copy keeps the currency indexes stable even if the caller later changes its own
            ' array.
            Me.m_CurrencyIds = CType(currencyIds.Clone, Long())
        End Sub

        ''' <summary>
        ''' The order matters because each Calculate step depends on the tables or on m_ProductCosts
        ''' from the step before, and throws InvalidOperationException when those are missing.
        ''' </summary>
        Public Sub LoadAndCalculate()
            LoadData()
            CalculateProductQuantities()
            CalculateEffectivePurchaseCosts()
            CalculatePurchasePrices()
        End Sub

        Private Sub LoadData()
            Dim queries(2) As String

            ' Ordered quantity per product variant, taken from the document's items of one item
            ' type that are included in the sum, excluding option items.
            queries(0) =
           "SELECT SalesDocumentItem_ProductVariant_ID AS ProductVariant_ID, SUM(SalesDocumentItem_Quantity) AS Quantity
 FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & m_DocumentId & " AND SalesDocumentItem_BOID = [{GetItemIDbyGuid(2302b62e-6a2e-4d5c-b2de-599054c823e8)}] AND SalesDocumentItem_IncludeInSum = 1 AND (SalesDocumentItem_IsOption IS NULL OR SalesDocumentItem_IsOption = 0)
 GROUP BY SalesDocumentItem_ProductVariant_ID"

            ' Effective purchase amounts. Starting from the same document lines, it collects lines
            ' of invoice-type and delivery-note-type documents whose source order item is one of
            ' those lines, plus the lines themselves when the document is of that type. It follows
            ' the warehouse place items booked to those lines back to their arrival purchase
            ' items. It then sums quantity, and quantity times purchase price, per variant and
            ' purchase currency.
            queries(1) =
           "WITH tLines AS (
 SELECT SalesDocumentItem_ID, SalesDocumentItem_SalesDocument_ID, SalesDocumentItem_Quantity, SalesDocumentItem_ProductVariant_ID 
 FROM terpSalesDocumentsItems
 WHERE SalesDocumentItem_SalesDocument_ID = " & m_DocumentId & " AND SalesDocumentItem_BOID = [{GetItemIDbyGuid(2302b62e-6a2e-4d5c-b2de-599054c823e8)}]
 AND SalesDocumentItem_IncludeInSum = 1 AND (SalesDocumentItem_IsOption IS NULL OR SalesDocumentItem_IsOption = 0)
)
, tInvoiceLines AS (
 SELECT t1.SalesDocumentItem_ID, t1.SalesDocumentItem_Quantity, t1.SalesDocumentItem_ProductVariant_ID 
 FROM terpSalesDocumentsItems t1
 JOIN terpSalesDocuments ON SalesDocument_ID = t1.SalesDocumentItem_SalesDocument_ID AND SalesDocument_BOID = [{GetItemIDbyGuid(7265cc81-e817-4790-a3eb-3a7a048498ce)}]
 JOIN tLines ON tLines.SalesDocumentItem_ID = t1.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID
 UNION
 SELECT SalesDocumentItem_ID, SalesDocumentItem_Quantity, SalesDocumentItem_ProductVariant_ID FROM tLines
 JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID AND SalesDocument_BOID = [{GetItemIDbyGuid(7265cc81-e817-4790-a3eb-3a7a048498ce)}]
)
, tDeliveryNoteLines AS (
 SELECT t1.SalesDocumentItem_ID, t1.SalesDocumentItem_Quantity, t1.SalesDocumentItem_ProductVariant_ID 
 FROM terpSalesDocumentsItems t1
 JOIN terpSalesDocuments ON SalesDocument_ID = t1.SalesDocumentItem_SalesDocument_ID AND SalesDocument_BOID = [{GetItemIDbyGuid(4bf5a123-8cee-46fa-b135-6c2ea558c3fc)}]
 JOIN tLines ON tLines.SalesDocumentItem_ID = t1.SalesDocumentItem_SourceOrder_SalesDocumentItem_ID
 UNION
 SELECT SalesDocumentItem_ID, SalesDocumentItem_Quantity, SalesDocumentItem_ProductVariant_ID FROM tLines
 JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID AND SalesDocument_BOID = [{GetItemIDbyGuid(4bf5a123-8cee-46fa-b135-6c2ea558c3fc)}]
)
, tInvoiceWarehouseLineAmounts AS (
 SELECT WarehousePlaceItem_ProductVariant_ID, PurchaseDocument_Currency_ID
 , SUM(WarehousePlaceItem_Quantity) AS Quantity
 , SUM(WarehousePlaceItem_Quantity * PurchaseDocumentItem_Prize) AS Amount
 FROM terpWarehousesPlacesItems
 JOIN tInvoiceLines ON SalesDocumentItem_ID = WarehousePlaceItem_Invoice_SalesDocumentItem_ID
 JOIN terpPurchaseDocumentsItems ON WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID = PurchaseDocumentItem_ID
 JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID
 GROUP BY WarehousePlaceItem_ProductVariant_ID, PurchaseDocument_Currency_ID
)
, tDeliveryNoteWarehouseLineAmounts AS (
 SELECT WarehousePlaceItem_ProductVariant_ID, PurchaseDocument_Currency_ID
 , SUM(WarehousePlaceItem_Quantity) AS Quantity
 , SUM(WarehousePlaceItem_Quantity * PurchaseDocumentItem_Prize) AS Amount
 FROM terpWarehousesPlacesItems
 JOIN tDeliveryNoteLines ON SalesDocumentItem_ID = WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID
 JOIN terpPurchaseDocumentsItems ON WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID = PurchaseDocumentItem_ID
 JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID = PurchaseDocument_ID
 GROUP BY WarehousePlaceItem_ProductVariant_ID, PurchaseDocument_Currency_ID
)
, tEffectivePurchaseAmounts AS (
 SELECT WarehousePlaceItem_ProductVariant_ID AS ProductVariant_ID, PurchaseDocument_Currency_ID AS Currency_ID
 , Quantity, Amount FROM tInvoiceWarehouseLineAmounts
 UNION
 SELECT WarehousePlaceItem_ProductVariant_ID AS ProductVariant_ID, PurchaseDocument_Currency_ID AS Currency_ID
 , Quantity, Amount FROM tDeliveryNoteWarehouseLineAmounts
)
SELECT ProductVariant_ID, Currency_ID, Quantity, Amount
FROM tEffectivePurchaseAmounts ORDER BY ProductVariant_ID, Currency_ID"

            ' Candidate purchase prices per variant and currency: the highest average purchase
            ' price as source 1, and the highest currently valid supplier discount price as source
            ' 2. Rows with a price of 0 or less are dropped.
            queries(2) =
           "WITH tProductQuantities AS (
 SELECT SalesDocumentItem_ProductVariant_ID AS ProductVariant_ID, SUM(SalesDocumentItem_Quantity) AS Quantity
 FROM terpSalesDocumentsItems
 WHERE SalesDocumentItem_SalesDocument_ID = " & m_DocumentId & " AND SalesDocumentItem_BOID = [{GetItemIDbyGuid(2302b62e-6a2e-4d5c-b2de-599054c823e8)}]
 AND SalesDocumentItem_IncludeInSum = 1 AND (SalesDocumentItem_IsOption IS NULL OR SalesDocumentItem_IsOption = 0)
 GROUP BY SalesDocumentItem_ProductVariant_ID
)
, tAveragePurchasePrices AS (
SELECT ProductVariant_ID
, MAX(ProductVariantCalculatedPrice_AveragePurchasePrice) AS Price
, InventoryPriceCalculation_Currency_ID AS Currency_ID
FROM tProductQuantities
JOIN twofProductsVariantsCalculatedPrices ON ProductVariantCalculatedPrice_ID = ProductVariant_ID
JOIN twofInventoryPriceCalculations ON ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = InventoryPriceCalculation_ID
GROUP BY ProductVariant_ID, InventoryPriceCalculation_Currency_ID
)
, tSupplierPrices AS (
SELECT ProductVariant_ID
, MAX(Discount_Discount01) AS Price
, Discount_Currency_ID AS Currency_ID
FROM tProductQuantities
JOIN terpDiscounts ON Discount_ProductVariant_ID = ProductVariant_ID AND Discount_BOID IN ([{GetItemIDbyGuid(823573d3-f205-41ce-8379-f033a38a104b)}],  [{GetItemIDbyGuid(f33c83ff-4218-4988-986a-baaecdd92755)}])
LEFT JOIN terpProductsVariantsAccounts ON ProductVariantAccount_ProductVariant_ID = ProductVariant_ID AND 
ProductVariantAccount_Account_ID = Discount_Account_ID AND ProductVariantAccount_MainSupplier = 1
WHERE (Discount_ValidFrom IS NULL OR Discount_ValidFrom < GETDATE()) AND (Discount_ValidUntil IS NULL OR Discount_ValidUntil > DATEADD(DAY, -1, GETDATE()))
GROUP BY ProductVariant_ID, Discount_Currency_ID
)
, tAllPrices AS (
SELECT ProductVariant_ID, Price, Currency_ID, 1 AS PriceSource FROM tAveragePurchasePrices
UNION ALL
SELECT ProductVariant_ID, Price, Currency_ID, 2 AS PriceSource FROM tSupplierPrices
)
SELECT ProductVariant_ID, Currency_ID, Price, PriceSource FROM tAllPrices WHERE Price > 0 ORDER BY ProductVariant_ID, Currency_ID, PriceSource"

            ' Each query passes through ReplaceSQL before all three run in one GetTables call. The
            ' assignments below rely on the tables coming back in query order.
            For i As Integer = 0 To 2
                queries(i) = Portal.CurrentInstance.Application.StartItem.ReplaceSQL(queries(i), False, Nothing, False)
            Next
            Dim data As Table() = Portal.CurrentInstance.GetTables(queries)
            Me.m_tbProductQuantities = data(0)
            Me.m_tbEffectivePurchaseCosts = data(1)
            Me.m_tbPurchasePrices = data(2)
        End Sub

        Private Sub CalculateProductQuantities()
            If m_tbProductQuantities Is Nothing Then
                Throw New InvalidOperationException("Tables should be retrieved, before the product quantities can be parsed")
            End If
            m_ProductCosts = New Dictionary(Of Long, ProductCosts)
            For i As Integer = 0 To m_tbProductQuantities.RowCount - 1
                Dim idProductVariant As Long = CLng(m_tbProductQuantities.GetValue(i, "ProductVariant_ID"))
                Dim quantity As Decimal = CDec(m_tbProductQuantities.GetValue(i, "Quantity"))
                ' The arrays are sized to the currency count. A duplicate variant id would make
                ' Add throw, and the GROUP BY in the first query rules that out.
                Dim prdc As New ProductCosts(m_CurrencyIds.Length)
                prdc.Quantity = quantity
                m_ProductCosts.Add(idProductVariant, prdc)
            Next
        End Sub

        Private Sub CalculateEffectivePurchaseCosts()
            If m_ProductCosts Is Nothing Then
                Throw New InvalidOperationException("Product cost dictionary should be initialized, before the effective costs can be parsed")
            End If
            Dim ccalc As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
            For i As Integer = 0 To m_tbEffectivePurchaseCosts.RowCount - 1
                Dim idProductVariant As Long = CLng(m_tbEffectivePurchaseCosts.GetValue(i, "ProductVariant_ID"))
                Dim idCurrency As Long = CLng(m_tbEffectivePurchaseCosts.GetValue(i, "Currency_ID"))
                Dim quantity As Decimal = CDec(m_tbEffectivePurchaseCosts.GetValue(i, "Quantity"))
                Dim amount As Decimal = CDec(m_tbEffectivePurchaseCosts.GetValue(i, "Amount"))
                ' The variant must already be in m_ProductCosts; otherwise Item throws
                ' KeyNotFoundException.
                Dim prdc As ProductCosts = m_ProductCosts.Item(idProductVariant)
                ' A variant can have one row per purchase currency, so quantities accumulate
                ' rather than overwrite each other.
                prdc.EffectivePurchaseQuantity += quantity
                For currencyIndex As Integer = 0 To m_CurrencyIds.Length - 1
                    ' Each row's amount is converted from its purchase currency into every target
                    ' currency for the company, and the results are summed.
                    prdc.EffectivePurchaseCosts(currencyIndex) += ccalc.Change(amount, idCurrency, m_CurrencyIds(currencyIndex), m_CompanyId)
                Next
            Next
        End Sub

        Private Sub CalculatePurchasePrices()
            If m_ProductCosts Is Nothing Then
                Throw New InvalidOperationException("Product cost dictionary should be initialized, before the purchase prices can be parsed")
            End If
            Dim ccalc As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
            For i As Integer = 0 To m_tbPurchasePrices.RowCount - 1
                Dim idProductVariant As Long = CLng(m_tbPurchasePrices.GetValue(i, "ProductVariant_ID"))
                Dim idCurrency As Long = CLng(m_tbPurchasePrices.GetValue(i, "Currency_ID"))
                Dim price As Decimal = CDec(m_tbPurchasePrices.GetValue(i, "Price"))
                Dim priority As Integer = CInt(m_tbPurchasePrices.GetValue(i, "PriceSource"))
                Dim prdc As ProductCosts = m_ProductCosts.Item(idProductVariant)
                For currencyIndex As Integer = 0 To m_CurrencyIds.Length - 1
                    ' The price is converted into each target currency, and the row's own
                    ' idCurrency is passed along so SetPurchasePrice can prefer a source in the
                    ' same currency. The Boolean result is not used here.
                    prdc.SetPurchasePrice(currencyIndex, ccalc.Change(price, idCurrency, m_CurrencyIds(currencyIndex), m_CompanyId), priority, idCurrency, m_CurrencyIds)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Total at current purchase prices: the sum of ordered quantity times chosen price. A
        ''' variant with no price contributes 0.
        ''' </summary>
        Public Function GetPurchasePriceCosts(ByVal currencyIndex As Integer) As Decimal
            Dim result As Decimal = 0
            For Each prdc As ProductCosts In m_ProductCosts.Values
                result += (prdc.Quantity * prdc.PurchasePrice(currencyIndex))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Effective cost plus the uncovered quantity at the current purchase price. Example:
        ''' quantity 10, effective quantity 6 costing 60, and price 12 give 60 + 4 × 12 = 108. For a
        ''' variant with no effective rows, this equals its share of GetPurchasePriceCosts.
        ''' </summary>
        Public Function GetEffectiveCosts(ByVal currencyIndex As Integer) As Decimal
            Dim result As Decimal = 0
            For Each prdc As ProductCosts In m_ProductCosts.Values
                result += (prdc.EffectivePurchaseCosts(currencyIndex) + (prdc.Quantity - prdc.EffectivePurchaseQuantity) * prdc.PurchasePrice(currencyIndex))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns True as soon as any variant has a positive quantity that was effectively
        ''' purchased.
        ''' </summary>
        Public Function HasEffectiveCosts() As Boolean
            For Each prdc As ProductCosts In m_ProductCosts.Values
                If prdc.EffectivePurchaseQuantity > 0 Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
End Namespace
