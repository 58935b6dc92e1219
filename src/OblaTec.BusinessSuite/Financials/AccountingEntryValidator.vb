' Checks that a financial document item's amounts are consistent with each other and throws a
' cancellation exception describing the first rule that fails. The shared entry point reads the
' item's fields once into a validator whose properties are never changed afterwards. Validate then
' runs the checks in a fixed order: the account and its currency, each of the four currency amount
' sets on its own, every pair of sets against each other, the input rate, optional tax checks, and
' finally the net amount. The tax checks receive the expected net amount by reference, so an
' inclusive tax code lowers the net amount that the last check compares against.
' ValidationSettings decides whether tax is checked and how.
Imports OblaTec.BW2Browser
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Constants.Finance
Imports Nortavex.Business.Taxes
Imports Nortavex.Business.Constants
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.Core
Imports OblaTec.BW2Browser.BusinessObjects.Controls

Namespace Financials
  Public Class AccountingEntryValidator

    Private ReadOnly Property Portal As Portal
      Get
        Return Portal.CurrentInstance
      End Get
    End Property

    ''' <summary>
    ''' All of these are read once in the constructor from the business item, so Validate works on a
    ''' snapshot of the item.
    ''' </summary>
    Private ReadOnly Property FinancialAccountId As Long
    Private ReadOnly Property TaxcodeId As Long
    Private ReadOnly Property Amounts As CurrencyAmounts
    Private ReadOnly Property CompanyCurrencyAmounts As CurrencyAmounts
    Private ReadOnly Property BaseCurrencyAmounts As CurrencyAmounts
    Private ReadOnly Property FinancialAccountCurrencyAmounts As CurrencyAmounts
    Private ReadOnly Property InputCurrencyRate As Decimal
    ''' <summary>
    ''' Validate multiplies this sign, Sign and AmountDisplay together to derive the expected signed
    ''' amount.
    ''' </summary>
    Private ReadOnly Property FinancialAccountSign As Decimal
    Private ReadOnly Property Sign As Decimal
    Private ReadOnly Property Settings As ValidationSettings

    ''' <summary>
    ''' Runs the check without tax validation; the overload below takes explicit settings.
    ''' </summary>
    Public Shared Sub AssertAccountingEntryIsValid(ByVal biFinancialDocumentItem As BusinessItem)
      AssertAccountingEntryIsValid(biFinancialDocumentItem, ValidationSettings.NoTaxValidation())
    End Sub

    Public Shared Sub AssertAccountingEntryIsValid(ByVal biFinancialDocumentItem As BusinessItem, ByVal settings As ValidationSettings)
      ' A registry flag can switch the whole check off, and then no item is rejected.
      If Not Finance.Registry.DisableAccountingEntryConsistencyValidation.Value Then
        Dim validator As New AccountingEntryValidator(biFinancialDocumentItem, settings)
        Dim validationResult = validator.Validate()
        If (validationResult IsNot Nothing) Then
          ' Only the first failure is reported. The exception carries its message and no inner
          ' exception.
          Throw New BW2CancelledException(validationResult.Message, Nothing)
        End If
      End If
    End Sub

    'constructor
    Private Sub New(ByVal biFinancialDocumentItem As BusinessItem, ByVal settings As ValidationSettings)
      ' A missing item or missing settings is rejected before any property is read.
      If biFinancialDocumentItem Is Nothing Then
        Throw New ArgumentNullException("biFinancialDocumentItem")
      End If

      If settings Is Nothing Then
        Throw New ArgumentNullException("settings")
      End If

      Me.Settings = settings
      Me.FinancialAccountId = biFinancialDocumentItem.Properties("FinancialDocumentItem_FinancialAccount_ID").ValueAsInt64
      Me.TaxcodeId = biFinancialDocumentItem.Properties("FinancialDocumentItem_Taxcode_ID").ValueAsInt64
      Me.FinancialAccountSign = biFinancialDocumentItem.Properties("FinancialDocumentItem_FinancialAccountSign").ValueAsDecimal
      Me.Sign = biFinancialDocumentItem.Properties("FinancialDocumentItem_Sign").ValueAsDecimal
      Me.InputCurrencyRate = biFinancialDocumentItem.Properties("FinancialDocumentItem_Input_CurrencyRate").ValueAsDecimal
      Me.Amounts = New CurrencyAmounts(biFinancialDocumentItem,
                                       "FinancialDocumentItem_Currency_ID",
                                       "FinancialDocumentItem_Amount",
                                       "FinancialDocumentItem_AmountDisplay",
                                       "Runtime_AmountTax",
                                       "FinancialDocumentItem_CurrencyRate")
      ' Base currency amounts have no currency or rate property. The four-argument constructor
      ' takes the currency from the calculator's base currency and a rate of 1, and leaves the
      ' property name unset, so messages about this set show no name.
      Me.BaseCurrencyAmounts = New CurrencyAmounts(biFinancialDocumentItem,
                                                   "FinancialDocumentItem_AmountBC",
                                                   "FinancialDocumentItem_AmountDisplayBC",
                                                   "Runtime_AmountTaxBC")
      Me.CompanyCurrencyAmounts = New CurrencyAmounts(biFinancialDocumentItem,
                                                      "FinancialDocumentItem_CC_Currency_ID",
                                                      "FinancialDocumentItem_AmountCC",
                                                      "FinancialDocumentItem_AmountDisplayCC",
                                                      "Runtime_AmountTaxCC",
                                                      "FinancialDocumentItem_CC_CurrencyRate")
      Me.FinancialAccountCurrencyAmounts = New CurrencyAmounts(biFinancialDocumentItem,
                                                               "FinancialDocumentItem_FAC_Currency_ID",
                                                               "FinancialDocumentItem_AmountFAC",
                                                               "FinancialDocumentItem_AmountDisplayFAC",
                                                               "Runtime_AmountTaxFAC",
                                                               "FinancialDocumentItem_FAC_CurrencyRate")
    End Sub

    Private Function Validate() As ValidationResult
      ' An unset account (ID 0) fails at once, before any cache lookup.
      If FinancialAccountId = 0 Then
        Return New ValidationResult("Financial account is not defined")
      End If

      ' The account's own currency comes from the portal cache, and the item's FAC amounts must be
      ' stated in exactly that currency.
      Dim fcCurrencyId As Int64 = Portal.Cache.GetItemID(Me.FinancialAccountId, "[{FinancialAccount_Currency_ID}]")
      If Me.FinancialAccountCurrencyAmounts.CurrencyId <> fcCurrencyId Then
        Return New ValidationResult("Financial document item fac currency does not match fac currency." &
                                     String.Format(" Expected: {0}, actual: {1}", fcCurrencyId, Me.FinancialAccountCurrencyAmounts.CurrencyId))
      End If

      Dim calculator = CurrencyCalculatorFactory.Instance

      ' The per-set checks run before the pairwise ones, so a set with an undefined currency is
      ' reported as such rather than as a mismatch with another set.
      Dim result As ValidationResult = ValidateCurrencyAmounts(calculator)
      If (result IsNot Nothing) Then
        Return result
      End If

      result = MutuallyValidateCurrencyAmounts(calculator)
      If (result IsNot Nothing) Then
        Return result
      End If

      ' When the item's currency is the company currency, the input rate must be exactly 1.
      If Amounts.CurrencyId = Me.CompanyCurrencyAmounts.CurrencyId AndAlso Me.InputCurrencyRate <> 1D Then
        Return New ValidationResult(String.Format("Financial document item currency is the same as company currency. Expected input rate [1.00], actual [{0:f9}]", Me.InputCurrencyRate))
      End If

      ' Example: AmountDisplay 100, FinancialAccountSign -1 and Sign 1 give -100, which Amount
      ' must equal. The value is passed by reference to the tax check, which lowers it for
      ' inclusive tax codes before the comparison below.
      Dim expectedNetAmount As Decimal = Me.Amounts.AmountDisplay * Me.FinancialAccountSign * Me.Sign
      result = ValidateTaxAmounts(expectedNetAmount)
      If (result IsNot Nothing) Then
        Return result
      End If

      ' This is an exact decimal comparison with no tolerance.
      If (expectedNetAmount <> Amounts.Amount) Then
        Return New ValidationResult(String.Format("Financial document item amount validation failed. Display amount [{0:f4}],", Me.Amounts.AmountDisplay) &
                                    String.Format(" expected amount [{0:f4}], actual [{1:f4}]", expectedNetAmount, Amounts.Amount))
      End If

      Return Nothing
    End Function


    Private Function ValidateTaxAmounts(ByRef expectedNetAmount As Decimal) As ValidationResult
      ' With tax validation off, expectedNetAmount is left untouched.
      If Not Settings.ValidateTaxAmounts Then
        Return Nothing
      End If
      ' With no tax code, the check passes only when the item carries no tax amount.
      If TaxcodeId = 0 Then
        If Amounts.AmountTax = 0 Then
          Return Nothing
        Else
          Return New ValidationResult("Financial document item tax validation failed. Tax is not defined" &
                                       String.Format(", but actual tax amount is [{0:f4}]", Amounts.AmountTax))
        End If
      End If

      ' An inactive tax code fails whatever the amounts are.
      Dim taxCodeActive As Boolean = Portal.Cache.GetItemBoolean(TaxcodeId, "[{Taxcode_Active}]")
      If Not taxCodeActive Then
        Return New ValidationResult(String.Format("Financial document item tax validation failed. Taxcode [{0}] is not active.", TaxcodeId))
      End If

      ' The tax calculator is resolved from the container on each call.
      Dim taxCalculator As ITaxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)(Nothing)
      Dim expectedAmountTax As Decimal = 0

      ' This branch returns in both outcomes, so the net-amount calculation below runs only when
      ' the setting is off.
      If Settings.CalculateTaxFromTotalAmount Then
        expectedAmountTax = CalculateExpectedAmountTaxFromTotalAmount(expectedNetAmount, taxCalculator)
        If expectedAmountTax = Me.Amounts.AmountTax Then
          Return Nothing
        Else
          Return New ValidationResult(String.Format("Financial document item tax validation from total amount failed. Taxcode [{0}]", TaxcodeId) &
                                      String.Format(", calculation from display amount [{0:f4}]", Me.Amounts.AmountDisplay) &
                                      String.Format(", expected tax amount [{0:f4}], actual [{1:f4}]", expectedAmountTax, Me.Amounts.AmountTax))
        End If
      End If

      expectedAmountTax = CalculateExpectedAmountTax(expectedNetAmount, taxCalculator)
      If expectedAmountTax = Me.Amounts.AmountTax Then
        Return Nothing
      Else
        Return New ValidationResult(String.Format("Financial document item tax validation failed. Taxcode [{0}]", TaxcodeId) &
                                    String.Format(", calculation from net amount [{0:f4}]", expectedNetAmount) &
                                    String.Format(", expected tax amount [{0:f4}], actual [{1:f4}]", expectedAmountTax, Me.Amounts.AmountTax))
      End If
    End Function

    Private Function CalculateExpectedAmountTaxFromTotalAmount(ByRef expectedNetAmount As Decimal, ByVal taxCalculator As ITaxCalculator) As Decimal
      Dim expectedAmountTax As Decimal = 0

      ' Inclusive codes are handled the same way as in CalculateExpectedAmountTax. For exclusive
      ' codes the gross tax is computed on the display amount plus the actual tax amount, rather
      ' than on the display amount alone.
      If taxCalculator.IsInclusive(Me.TaxcodeId) Then
        expectedAmountTax = taxCalculator.GetTaxGross(TaxcodeId, Amounts.AmountDisplay)
        ' Because expectedNetAmount is ByRef, this changes the caller's expected net amount, which
        ' Validate later compares with Amount.
        expectedNetAmount -= taxCalculator.GetTaxGross(Me.TaxcodeId, expectedNetAmount)
      Else
        expectedAmountTax = taxCalculator.GetTaxGross(Me.TaxcodeId, Amounts.AmountDisplay + Amounts.AmountTax)
      End If


      Return expectedAmountTax
    End Function

    Private Function CalculateExpectedAmountTax(ByRef expectedNetAmount As Decimal, ByVal taxCalculator As ITaxCalculator) As Decimal
      Dim expectedAmountTax As Decimal = 0

      If taxCalculator.IsInclusive(Me.TaxcodeId) Then
        expectedAmountTax = taxCalculator.GetTaxGross(TaxcodeId, Amounts.AmountDisplay)
        expectedNetAmount -= taxCalculator.GetTaxGross(Me.TaxcodeId, expectedNetAmount)
      Else
        ' For exclusive codes the expected tax comes from GetTaxNet on the display amount, and the
        ' net amount stays as derived.
        expectedAmountTax = taxCalculator.GetTaxNet(Me.TaxcodeId, Amounts.AmountDisplay)
      End If

      Return expectedAmountTax
    End Function

    Private Function ValidateCurrencyAmounts(ByVal currencyCalculator As ICurrencyCalculator) As ValidationResult
      ' The loop stops at the first set that fails, in the order AllCurrencyAmounts yields them.
      For Each currencyAmountsToValidate As CurrencyAmounts In AllCurrencyAmounts()
        Dim result As ValidationResult = currencyAmountsToValidate.Validate(currencyCalculator)
        If (result IsNot Nothing) Then
          Return result
        End If
      Next

      Return Nothing
    End Function

    Private Function MutuallyValidateCurrencyAmounts(ByVal currencyCalculator As ICurrencyCalculator) As ValidationResult
      ' Each set is paired with every later one, giving six comparisons for four sets: item/base,
      ' item/company, item/FAC, base/company, base/FAC and company/FAC. The query is lazy, so
      ' FirstOrDefault stops at the first failing pair and the later pairs are never compared.
      Return AllCurrencyAmounts() _
             .SelectMany(Function(x, i) AllCurrencyAmounts().Skip(i + 1).Select(Function(y) x.Validate(y, currencyCalculator))) _
             .Where(Function(x) x IsNot Nothing) _
             .FirstOrDefault()
    End Function

    ''' <summary>
    ''' The yield order decides which failure is reported first in both currency checks.
    ''' </summary>
    Private Iterator Function AllCurrencyAmounts() As IEnumerable(Of CurrencyAmounts)
      Yield Amounts
      Yield BaseCurrencyAmounts
      Yield Me.CompanyCurrencyAmounts
      Yield Me.FinancialAccountCurrencyAmounts
    End Function

    ''' <summary>
    ''' The constructor is private, so instances come only from the factory methods. TaxValidation
    ''' and DiscountLineValidation yield identical flags.
    ''' </summary>
    Public Class ValidationSettings

      Public ReadOnly Property ValidateTaxAmounts As Boolean
        Get
          Return _ValidateTaxAmounts
        End Get
      End Property
      Private ReadOnly _ValidateTaxAmounts As Boolean

      Public ReadOnly Property CalculateTaxFromTotalAmount As Boolean
        Get
          Return _CalculateTaxFromTotalAmount
        End Get
      End Property
      Private ReadOnly _CalculateTaxFromTotalAmount As Boolean

      Private Sub New(ByVal validateTaxAmounts As Boolean, ByVal calculateTaxFromTotalAmount As Boolean)
        Me._ValidateTaxAmounts = validateTaxAmounts
        Me._CalculateTaxFromTotalAmount = calculateTaxFromTotalAmount
      End Sub

      Public Shared Function NoTaxValidation() As ValidationSettings
        Return New ValidationSettings(validateTaxAmounts:=False, calculateTaxFromTotalAmount:=False)
      End Function

      Public Shared Function TaxValidation() As ValidationSettings
        Return New ValidationSettings(validateTaxAmounts:=True, calculateTaxFromTotalAmount:=False)
      End Function

      ''' <summary>
      ''' This is the only preset that enables tax calculation from the total amount.
      ''' </summary>
      Public Shared Function RevenueOrCostCorrectionValidation() As ValidationSettings
        Return New ValidationSettings(validateTaxAmounts:=True, calculateTaxFromTotalAmount:=True)
      End Function

      Public Shared Function DiscountLineValidation() As ValidationSettings
        Return New ValidationSettings(validateTaxAmounts:=True, calculateTaxFromTotalAmount:=False)
      End Function
    End Class

    ''' <summary>
    ''' A non-null result means failure; the validation methods return Nothing on success.
    ''' </summary>
    Public Class ValidationResult
      Public ReadOnly Property Message As String

      Public Sub New(ByVal message As String)
        Me.Message = message
      End Sub

    End Class

    ''' <summary>
    ''' Holds one currency's view of the item: the currency, the rate and the three amounts, read
    ''' once and never changed.
    ''' </summary>
    Private Class CurrencyAmounts

      Public ReadOnly Property CurrencyPropertyName As String
      Public ReadOnly Property CurrencyId As Long
      Public ReadOnly Property CurrencyRate As Decimal
      Public ReadOnly Property Amount As Decimal
      Public ReadOnly Property AmountDisplay As Decimal
      Public ReadOnly Property AmountTax As Decimal

      Public Sub New(ByVal biFinancialDocumentItem As BusinessItem,
                     ByVal amountPropertyName As String,
                     ByVal amountDisplayPropertyName As String,
                     ByVal amountTaxPropertyName As String)

        ' These are defaults for sets without currency and rate properties; the six-argument
        ' constructor overwrites both.
        Me.CurrencyId = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
        Me.Amount = biFinancialDocumentItem.Properties(amountPropertyName).ValueAsDecimal
        Me.AmountDisplay = biFinancialDocumentItem.Properties(amountDisplayPropertyName).ValueAsDecimal
        ' A tax property may be absent from the item, and then AmountTax stays 0.
        If biFinancialDocumentItem.Properties.Exists(amountTaxPropertyName) Then
          Me.AmountTax = biFinancialDocumentItem.Properties(amountTaxPropertyName).ValueAsDecimal
        End If
        Me.CurrencyRate = 1D

      End Sub

      Public Sub New(ByVal biFinancialDocumentItem As BusinessItem,
                     ByVal currencyPropertyName As String,
                     ByVal amountPropertyName As String,
                     ByVal amountDisplayPropertyName As String,
                     ByVal amountTaxPropertyName As String,
                     ByVal currencyRatePropertyName As String)
        Me.New(biFinancialDocumentItem, amountPropertyName, amountDisplayPropertyName, amountTaxPropertyName)

        Me.CurrencyPropertyName = currencyPropertyName
        Me.CurrencyId = biFinancialDocumentItem.Properties(currencyPropertyName).ValueAsInt64
        Me.CurrencyRate = biFinancialDocumentItem.Properties(currencyRatePropertyName).ValueAsDecimal
      End Sub

      Public Function Validate(ByVal currencyCalculator As ICurrencyCalculator) As ValidationResult
        ' A currency ID of 0 means the currency is undefined.
        If Me.CurrencyId = 0 Then
          Return New ValidationResult(String.Format("Currency amounts [{0}], currency is not defined.", Me.CurrencyPropertyName))
        End If

        ' Amounts in the base currency need no conversion, so their rate must be exactly 1.
        If Me.CurrencyId = currencyCalculator.BaseCurrency.Id AndAlso Me.CurrencyRate <> 1D Then
          Return New ValidationResult(String.Format("Currency amounts [{0}], currency is the same as base currency. Expected rate [1.00], actual [{1:f9}]", Me.CurrencyPropertyName, Me.CurrencyRate))
        End If

        Return ValidateNumberOfDecimalPlaces(currencyCalculator)
      End Function

      Public Function Validate(ByVal otherAmounts As CurrencyAmounts, ByVal currencyCalculator As ICurrencyCalculator) As ValidationResult
        ' Sets in different currencies are not compared at all. Sets that share a currency must
        ' agree on Amount, AmountDisplay, AmountTax and the rate, checked in that order.
        If otherAmounts.CurrencyId = Me.CurrencyId Then
          If Me.Amount <> otherAmounts.Amount Then
            Return New ValidationResult(String.Format("Currency amounts [{0}] / [{1}] are in the same currency", Me.CurrencyPropertyName, otherAmounts.CurrencyPropertyName) &
                                        String.Format(" [{0}] but have different amounts: [{1:f2}], actual [{2:f2}]", Me.CurrencyId, Me.Amount, otherAmounts.Amount))
          End If

          If Me.AmountDisplay <> otherAmounts.AmountDisplay Then
            Return New ValidationResult(String.Format("Currency amounts [{0}] / [{1}] are in the same currency", Me.CurrencyPropertyName, otherAmounts.CurrencyPropertyName) &
                                        String.Format(" [{0}] but have different display amounts: [{1:f2}], actual [{2:f2}]", Me.CurrencyId, Me.AmountDisplay, otherAmounts.AmountDisplay))
          End If

          If Me.AmountTax <> otherAmounts.AmountTax Then
            Return New ValidationResult(String.Format("Currency amounts [{0}] / [{1}] are in the same currency", Me.CurrencyPropertyName, otherAmounts.CurrencyPropertyName) &
                                        String.Format(" [{0}] but have different tax amounts: [{1:f2}], actual [{2:f2}]", Me.CurrencyId, Me.AmountTax, otherAmounts.AmountTax))
          End If

          If Me.CurrencyRate <> otherAmounts.CurrencyRate Then
            Return New ValidationResult(String.Format("Currency amounts [{0}] / [{1}] are in the same currency", Me.CurrencyPropertyName, otherAmounts.CurrencyPropertyName) &
                                        String.Format(" [{0}] but have different currency rates: [{1:f2}], actual [{2:f2}]", Me.CurrencyId, Me.CurrencyRate, otherAmounts.CurrencyRate))

          End If
        End If

        Return Nothing
      End Function

      ''' <summary>
      ''' Checks Amount, AmountDisplay and AmountTax in that order and reports only the first one
      ''' that breaks the currency's rounding.
      ''' </summary>
      Public Function ValidateNumberOfDecimalPlaces(ByVal currencyCalculator As ICurrencyCalculator) As ValidationResult
        Dim result As ValidationResult = ValidateNumberOfDecimalPlaces(Me.Amount, "Amount", currencyCalculator)
        If (result IsNot Nothing) Then
          Return result
        End If

        result = ValidateNumberOfDecimalPlaces(Me.AmountDisplay, "AmountDisplay", currencyCalculator)
        If (result IsNot Nothing) Then
          Return result
        End If

        result = ValidateNumberOfDecimalPlaces(Me.AmountTax, "AmountTax", currencyCalculator)
        If (result IsNot Nothing) Then
          Return result
        End If

        Return Nothing
      End Function

      Private Function ValidateNumberOfDecimalPlaces(ByVal value As Decimal, ByVal propertyName As String, ByVal currencyCalculator As ICurrencyCalculator) As ValidationResult
        ' A value that the currency's accounting rounding leaves unchanged gives a zero
        ' Difference; any nonzero Difference fails.
        Dim roundedAmount As Nortavex.Business.RoundedAmount = currencyCalculator.RoundAccountingAmount(value, Me.CurrencyId)
        If roundedAmount.Difference = 0 Then
          Return Nothing
        End If

        Return New ValidationResult(String.Format("Currency amounts [{0}], property [{1}] has a value of [{2:f4}]. Rounding rules of the currency are not met.", Me.CurrencyPropertyName, propertyName, value))
      End Function

    End Class

  End Class
End Namespace
