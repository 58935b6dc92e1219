' Keeps a project budget line's quantity, sales and purchase prices, discounts and derived amounts
' in step with its parent project. On creation, a new record copies its defaults from the parent,
' and every record then has its amounts recomputed. Property changes then cascade: a new product
' variant loads the unit and minimum quantity, fetches prices and discount percents from the sales
' and purchase price calculators, and recomputes amounts; a quantity change refetches prices;
' editing a price or discount percent only recomputes that side's amounts. Product data is cached
' per variant in the nested ProductInfo, and the purchase side is handled only while
' SupportsPurchase is True.
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business

Namespace Financials.Budgets
Public Class BudgetProject
  Inherits BusinessSuiteBase
#Region "Members"
  ''' <summary>
  ''' Set while UpdateAmount runs so a nested call returns at once; it is cleared in the Finally so
  ''' an exception cannot leave it stuck.
  ''' </summary>
  Private m_UpdateingAmount As Boolean
#End Region ' Members
#Region "Properties"
  ''' <summary>
  ''' When True, the purchase side is priced and calculated too, and the minimum quantity becomes
  ''' the larger of the sales and purchase minimums; a derived class can return False to keep only
  ''' the sales side.
  ''' </summary>
  Protected Overridable ReadOnly Property SupportsPurchase As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Last product lookup, reused by GetProductInfo for as long as Budget_ProductVariant_ID holds
  ''' the same value.
  ''' </summary>
  Private m_ProductInfo As ProductInfo
#End Region ' Properties
#Region "Methods"
  Protected Overrides Sub OnCreate()
    MyBase.OnCreate()

    ' Only a new record (ID 0) takes the parent's defaults, but amounts are recomputed for loaded
    ' records as well.
    If Me.ID = 0 Then
      SetDefaultValues()
    End If

    UpdateAmounts()
  End Sub

  Protected Overrides Sub OnLayoutComplete()
    MyBase.OnLayoutComplete()

    If Me.ID <> 0 Then
      Me.Properties("Budget_Quantity").FindControl().SetFocus()
    End If
  End Sub

  Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
    MyBase.OnPropertyChanged(sender, OldValue)

    ' While SuppressSubRequests is True the whole cascade is skipped, so derived prices and
    ' amounts keep their current values.
    If Me.SuppressSubRequests = True Then Return

    Select Case sender.Name
      Case "Budget_ProductVariant_ID"
        ' Product properties come first so the quantity is already raised to the minimum when the
        ' calculators receive it.
        SetProductRelatedProperties()
        SetPrizesAndDiscounts()
        UpdateAmounts()
      Case "Budget_Quantity"
        SetPrizesAndDiscounts()
        UpdateAmounts()
      Case "Budget_Prize",
           "Budget_DiscountPercent"
        ' An empty prefix selects the sales names, so Budget_Prize feeds Budget_Amount,
        ' Budget_DiscountAmount and so on.
        UpdateAmount("")
      Case "Budget_Purchase_Prize",
           "Budget_Purchase_DiscountPercent"
        If Me.SupportsPurchase = True Then
          UpdateAmount("_Purchase")
        End If
    End Select
  End Sub

  Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
    MyBase.OnPropertyValidate(sender, NewValue, cancel)

    Select Case sender.Name
      Case "Budget_Quantity"
        Dim LI As ProductInfo = Me.GetProductInfo()
        If LI Is Nothing = False Then
          Dim MinQuantity As Decimal = LI.MinQuantity
          ' A low quantity is replaced rather than cancelled: with sales minimum 5, purchase
          ' minimum 10 and SupportsPurchase True, MinQuantity is 10, so entering 3 stores 10 and
          ' posts a history message. Without a selected variant any quantity passes.
          If CDec(NewValue) < MinQuantity Then
            NewValue = MinQuantity
            Host.AddHistoryEntry("Temp", GetCaptionByKey("AutoReplaced_InvalidQuantity"), "msgbox1")
          End If
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Returns Nothing when no variant is selected, otherwise the cached entry or a fresh query. The
  ''' join uses COALESCE so a variant with a null ProductVariant_Product_ID is matched to the
  ''' product whose ID equals its own.
  ''' </summary>
  Private Function GetProductInfo() As ProductInfo
    Dim ProductVariantId As Int64 = Me.Properties("Budget_ProductVariant_ID").ValueAsInt64
    If ProductVariantId = 0 Then Return Nothing

    ' Check if cached ProductInfo is valid
    If m_ProductInfo IsNot Nothing AndAlso m_ProductInfo.ProductVariantId = ProductVariantId Then
      Return m_ProductInfo
    End If

    ' Get ProductInfo
    Dim SQLQuery = $"SELECT Product_Unit_ID, ProductVariant_SalesQuantityMin, ProductVariant_PurchaseQuantityMin
FROM terpProductsVariants
LEFT JOIN terpProducts ON Product_ID=COALESCE(ProductVariant_Product_ID,ProductVariant_ID)
WHERE ProductVariant_ID = {ProductVariantId}"

    ' Single throws unless the variant ID yields exactly one row, so an unknown variant raises
    ' here instead of returning Nothing.
    Dim LI = (From r In Nortavex.BW2Client.Extensions.DataTableProviderHelper.GetTableRows(Me.GetTable(SQLQuery))
              Let salesMinQty = CDec(r("ProductVariant_SalesQuantityMin"))
              Let purchaseMinQty = CDec(r("ProductVariant_PurchaseQuantityMin"))
              Select New ProductInfo With {
                .ProductVariantId = ProductVariantId,
                .UnitId = CLng(r("Product_Unit_ID")),
                .MinSalesQuantity = salesMinQty,
                .MinPurchaseQuantity = purchaseMinQty,
                .MinQuantity = If(SupportsPurchase, {salesMinQty, purchaseMinQty}.Max(), salesMinQty)
              }).Single()

    m_ProductInfo = LI

    Return LI
  End Function

  ''' <summary>
  ''' Declared Shadows, not Overrides; it only ever tightens, making a child of a read-only parent
  ''' read-only and never clearing the flag.
  ''' </summary>
  Protected Overridable Shadows Sub SetReadOnly()
    MyBase.SetReadOnly()

    If Me.ReadOnly = False AndAlso Me.Parent.ReadOnly = True Then
      Me.ReadOnly = True
    End If
  End Sub

  Protected Overridable Sub UpdateAmounts()
    UpdateAmount("")

    If Me.SupportsPurchase = True Then
      UpdateAmount("_Purchase")
    End If
  End Sub

  ''' <summary>
  ''' Prefix "" works on sales property names and "_Purchase" on purchase ones. Example with 2
  ''' decimal places: quantity 3, prize 25, PrizeDimension 10 gives 75 / 10 = 7.50; a 10 percent
  ''' discount gives 0.75; the total after discount is 6.75.
  ''' </summary>
  Protected Overridable Sub UpdateAmount(Optional ByVal Prefix As String = "")
    If m_UpdateingAmount = True Then Return

    ' Read before the flag is set, so a failure here leaves the flag untouched.
    Dim CompanyID As Int64 = CLng(Me.Parent.Properties("Project_Company_ID").Value)

    Try
      m_UpdateingAmount = True

      Dim CC = CurrencyCalculatorFactory.Instance

      Dim NewCurrencyID As Int64 = CLng(Me.Properties("Budget_Currency_ID").Value)
      Dim NewCurrencyDecimalPlaces As Integer = CC.GetCurrency(NewCurrencyID).DecimalPlaces

      ' Calculate Amount
      Dim NewAmount As Decimal = CDec(Me.Properties("Budget_Quantity").Value) * CDec(Me.Properties("Budget" & Prefix & "_Prize").Value)

      Dim PrizeDimension As Decimal = CDec(Me.Properties("Budget" & Prefix & "_PrizeDimension").Value)

      ' With a PrizeDimension of zero or less, the amount is neither divided nor rounded and stays
      ' quantity times prize.
      If PrizeDimension > 0 Then
        NewAmount = Math.Round(NewAmount / PrizeDimension, NewCurrencyDecimalPlaces)
      End If

      ' Calculate DiscountAmount
      Dim NewDiscount As Decimal = 0
      Dim NewDiscountPercent As Decimal = CDec(Me.Properties("Budget" & Prefix & "_DiscountPercent").Value)
      ' A zero percent leaves the discount at exactly 0 without rounding.
      If NewDiscountPercent <> 0 Then NewDiscount = Math.Round((NewAmount * NewDiscountPercent) / 100, NewCurrencyDecimalPlaces)

      ' Calculate DiscountAmountTotal
      Dim NewDiscountTotal As Decimal = Math.Round(NewAmount - NewDiscount, NewCurrencyDecimalPlaces)

      ' Set Amount and Discount
      Me.Properties("Budget" & Prefix & "_Amount").ManagedValue = NewAmount
      Me.Properties("Budget" & Prefix & "_DiscountAmount").ManagedValue = NewDiscount
      Me.Properties("Budget" & Prefix & "_DiscountAmountTotal").ManagedValue = NewDiscountTotal

      Dim InputCurrencyRate As Decimal = CDec(Me.Properties("Budget_Input_CurrencyRate").Value)

      ' Set CC Amount and Discount
      Me.Properties("Budget" & Prefix & "_AmountCC").ManagedValue = CC.ChangeUsingRate(NewAmount, NewCurrencyID, CC.GetCompanyCurrency(CompanyID).Id, InputCurrencyRate)
      Me.Properties("Budget" & Prefix & "_DiscountAmountTotalCC").ManagedValue = CC.ChangeUsingRate(NewDiscountTotal, NewCurrencyID, CC.GetCompanyCurrency(CompanyID).Id, InputCurrencyRate)

      ' When the base currency equals Budget_CC_Currency_ID, the BC fields copy the CC values just
      ' written; otherwise they are converted from the budget currency at Budget_CurrencyRate.
      If CC.BaseCurrency.Id = CLng(Me.Properties("Budget_CC_Currency_ID").Value) Then
        ' No need for BC values because the BC currency is the same as the CC currency
        Me.Properties("Budget" & Prefix & "_AmountBC").ManagedValue = CDec(Me.Properties("Budget" & Prefix & "_AmountCC").Value)
        Me.Properties("Budget" & Prefix & "_DiscountAmountTotalBC").ManagedValue = CDec(Me.Properties("Budget" & Prefix & "_DiscountAmountTotalCC").Value)
      Else
        ' Calculate BC values
        Dim CurrencyRate As Decimal = CDec(Me.Properties("Budget_CurrencyRate").Value)
        Me.Properties("Budget" & Prefix & "_AmountBC").ManagedValue = CC.ChangeUsingRate(NewAmount, NewCurrencyID, CC.BaseCurrency.Id, CurrencyRate)
        Me.Properties("Budget" & Prefix & "_DiscountAmountTotalBC").ManagedValue = CC.ChangeUsingRate(NewDiscountTotal, NewCurrencyID, CC.BaseCurrency.Id, CurrencyRate)
      End If

    Finally
      m_UpdateingAmount = False
    End Try
  End Sub

  Protected Overridable Sub SetDefaultValues()
    ' Without a parent every field keeps its value. Budget_Item_ID receives the parent's ID, and
    ' SetPrizeAndDiscount later uses it to look up the company.
    If Me.Parent Is Nothing = False Then
      Me.Properties("Budget_Item_ID").Value = Me.Parent.ID
      Me.Properties("Budget_Project_ID").Value = Me.Parent.Properties("Project_ID").Value
      Me.Properties("Budget_Account_ID").Value = Me.Parent.Properties("Project_Account_ID").Value
      Me.Properties("Budget_AccountContact_ID").Value = Me.Parent.Properties("Project_AccountContact_ID").Value
      Me.Properties("Budget_Personnel_ID").Value = Me.Parent.Properties("Project_Personnel_ID").Value
      Me.Properties("Budget_Currency_ID").Value = Me.Parent.Properties("Project_Currency_ID").Value
      Me.Properties("Budget_CurrencyRate").Value = Me.Parent.Properties("Project_CurrencyRate").Value
      Me.Properties("Budget_CC_Currency_ID").Value = Me.Parent.Properties("Project_CC_Currency_ID").Value
      Me.Properties("Budget_Input_CurrencyRate").Value = Me.Parent.Properties("Project_Input_CurrencyRate").Value
      Me.Properties("Budget_CC_CurrencyRate").Value = Me.Parent.Properties("Project_CC_CurrencyRate").Value
    End If
  End Sub

  Protected Overridable Sub SetProductRelatedProperties()
    Dim LI As ProductInfo = Me.GetProductInfo()
    If LI Is Nothing = False Then
      Me.Properties("Budget_Unit_ID").ManagedValue = LI.UnitId
      ' If the quantity exceeds the minimum then do not reset it to the minimum
      If Me.Properties("Budget_Quantity").ValueAsDecimal < LI.MinQuantity Then
        Me.Properties("Budget_Quantity").ManagedValue = LI.MinQuantity
      End If
    End If

    ' Both price dimensions return to 1 on every variant change, even when no variant is selected.
    Me.Properties("Budget_PrizeDimension").ManagedValue = 1
    Me.Properties("Budget_Purchase_PrizeDimension").ManagedValue = 1
  End Sub

  ''' <summary>
  ''' Sales prices are always fetched; purchase prices only while SupportsPurchase is True.
  ''' </summary>
  Public Overridable Sub SetPrizesAndDiscounts()
    ' Sales-Prize
    SetPrizeAndDiscount("Sales")

    If SupportsPurchase = True Then SetPrizeAndDiscount("Purchase")
  End Sub

  ''' <summary>
  ''' The prefix here is "Sales" or "Purchase", not a property suffix; any value other than "Sales"
  ''' takes the purchase path. Without a parent, the price group, company currency and both rates
  ''' stay 0.
  ''' </summary>
  Protected Overridable Sub SetPrizeAndDiscount(ByVal Prefix As String)
    Dim ProductID As Int64 = Me.Properties("Budget_Product_ID").ValueAsInt64
    Dim ProductVariantID As Int64 = Me.Properties("Budget_ProductVariant_ID").ValueAsInt64
    Dim AccountID As Int64 = Me.Properties("Budget_Account_ID").ValueAsInt64

    Dim PriceGroupID As Int64 = 0
    Dim CurrencyID As Int64 = 0
    Dim InputCurrencyRate As Decimal = 0
    Dim CurrencyRate As Decimal = 0
    If (Me.Parent Is Nothing) = False Then
      PriceGroupID = CLng(Me.Parent.Properties("Project_PrizeGroup_Dimension_ID").Value)
      CurrencyID = CLng(Me.Parent.Properties("Project_CC_Currency_ID").Value)
      InputCurrencyRate = CDec(Me.Parent.Properties("Project_Input_CurrencyRate").Value)
      CurrencyRate = CDec(Me.Parent.Properties("Project_CurrencyRate").Value)
    End If
    Dim Quantity As Decimal = Me.Properties("Budget_Quantity").ValueAsDecimal
    Dim BudgetCurrencyID As Int64 = Me.Properties("Budget_Currency_ID").ValueAsInt64
    ' The company comes from the project row whose ID equals Budget_Item_ID, not from the parent's
    ' Project_Company_ID.
    Dim CompanyID As Int64 = CLng(Me.GetSQLValue($"SELECT Project_Company_ID
FROM terpProjects
WHERE Project_ID = {Me.Properties("Budget_Item_ID").ValueAsInt64}"))

    Dim PriceResult As Nortavex.Business.Products.PriceCalculator.PriceAndDiscount
    If Prefix = "Sales" Then
      Dim PriceCalculator = ContainerFactory.GetItem(Of Nortavex.Business.Products.PriceCalculator.Sales.ISalesPriceCalculator)(Nothing)
      Dim Parameters As New Nortavex.Business.Products.PriceCalculator.Sales.SalesPriceCalculatorParameters()
      Parameters.ProductId = ProductID
      Parameters.ProductVariantId = ProductVariantID
      Parameters.CompanyId = CompanyID
      Parameters.AccountId = AccountID
      Parameters.PriceGroupId = PriceGroupID
      Parameters.CurrencyId = BudgetCurrencyID
      Parameters.Quantity = Quantity
      Parameters.CompanyCurrencyId = CurrencyID
      Parameters.InputCurrencyRate = InputCurrencyRate
      Parameters.CurrencyRate = CurrencyRate
      PriceResult = PriceCalculator.Calculate(Parameters)
    Else
      ' The purchase calculator gets no account or price group, only product, company, currency,
      ' quantity and rates.
      Dim PriceCalculator = ContainerFactory.GetItem(Of Nortavex.Business.Products.PriceCalculator.Purchase.IPurchasePriceCalculator)(Nothing)
      Dim Parameters As New Nortavex.Business.Products.PriceCalculator.Purchase.PurchasePriceCalculatorParameters()
      Parameters.ProductId = ProductID
      Parameters.ProductVariantId = ProductVariantID
      Parameters.CompanyId = CompanyID
      Parameters.CurrencyId = BudgetCurrencyID
      Parameters.Quantity = Quantity
      Parameters.CompanyCurrencyId = CurrencyID
      Parameters.InputCurrencyRate = InputCurrencyRate
      Parameters.CurrencyRate = CurrencyRate
      PriceResult = PriceCalculator.Calculate(Parameters)
    End If

    ' Set the prize and discount percent
    Dim PropertyNamePrefix As String = ""
    ' Maps "Purchase" to the "_Purchase" property names and everything else to the sales names.
    If Prefix = "Purchase" Then PropertyNamePrefix = "_Purchase"
    Me.Properties("Budget" & PropertyNamePrefix & "_Prize").Value = PriceResult.Price
    Me.Properties("Budget" & PropertyNamePrefix & "_DiscountPercent").Value = PriceResult.DiscountPercent
  End Sub
#End Region ' Methods
#Region "Private Class ProductInfo"
  ''' <summary>
  ''' Per-variant product data; MinQuantity is the effective minimum used by quantity validation and
  ''' by SetProductRelatedProperties.
  ''' </summary>
  Private Class ProductInfo
#Region "Properties"
    Public Property ProductVariantId As Int64
    Public Property UnitId As Int64
    Public Property MinSalesQuantity As Decimal
    Public Property MinPurchaseQuantity As Decimal
    Public Property MinQuantity As Decimal
#End Region ' Properties
  End Class
#End Region ' Private Class ProductInfo
End Class
End Namespace
