' Extends the purchase document base with posting-period checks at save time and a helper that
' recomputes the document's currency rates from a bank account rate. OnBeforeSave runs the base
' checks first and adds its own checks only if the base did not cancel. A zero ID or a change to
' any of five date, company, site or status fields makes the current values need Creditors posting
' permission. For a document with a nonzero ID whose date, company or site changed, the original
' values also need that permission. AssignBankAccountCurrencyRate reads the stored rates, lets
' DocumentCurrencyRates recompute them and writes four of them back through AssignRates.
Imports OblaTec.BusinessSuite.Purchase
Namespace Financials.Creditors
    Public Class CreditorDocumentBase
        Inherits Purchase.Documents.DocumentBase

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            If Not Cancel Then

                ' Status and edit-status changes trigger this check as well, so releasing or
                ' reopening a document is checked against the period of its current date, company
                ' and site.
                If (Me.ID = 0) OrElse _
                   Me.Properties(Prefix & "Document_Date").HasChanged OrElse _
                   Me.Properties(Prefix & "Document_Company_ID").HasChanged OrElse _
                   Me.Properties(Prefix & "Document_CompanySite_ID").HasChanged OrElse _
                   Me.Properties(Prefix & "Document_Status_Dimension_ID").HasChanged OrElse _
                   Me.Properties(Prefix & "Document_Edit_Status_Dimension_ID").HasChanged Then

                    ' The permission service is fetched from the container at each check instead
                    ' of being held in a field.
                    Dim postingPeriodPermissionService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.PostingPeriod.IPostingPeriodPermissionService)()
                    If Not postingPeriodPermissionService.HasPermission(Nortavex.Business.Finance.PostingPeriod.PostingPeriodPermissions.Creditors, Me.DocumentDate, Me.CompanyId, Me.CompanySiteId) Then
                        ' Refusal throws instead of setting Cancel, so the save stops and the
                        ' message key reaches the caller.
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("NoBookingCauseOfLimitation")
                    End If

                End If
            End If

            If Not Cancel Then
                ' Status changes are left out here. Only a move of date, company or site on a
                ' document with a nonzero ID also needs permission for the period the document had
                ' before.
                If Me.ID <> 0 AndAlso (
                    Me.Properties(Prefix & "Document_Date").HasChanged OrElse
                    Me.Properties(Prefix & "Document_Company_ID").HasChanged OrElse
                    Me.Properties(Prefix & "Document_CompanySite_ID").HasChanged) Then

                    Dim postingPeriodPermissionService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.PostingPeriod.IPostingPeriodPermissionService)()
                    ' OriginalValue holds the value before the pending change, so this checks the
                    ' period the document is leaving.
                    If Not postingPeriodPermissionService.HasPermission(Nortavex.Business.Finance.PostingPeriod.PostingPeriodPermissions.Creditors,
                                                                        CDate(Me.Properties(Prefix & "Document_Date").OriginalValue),
                                                                        CLng(Me.Properties(Prefix & "Document_Company_ID").OriginalValue),
                                                                        CLng(Me.Properties(Prefix & "Document_CompanySite_ID").OriginalValue)) Then
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("NoBookingCauseOfLimitation")
                    End If
                End If
            End If
        End Sub

        Public Sub AssignBankAccountCurrencyRate(rate As Decimal)
            ' The bank account's currency is found in two cache lookups: the bank account gives
            ' its financial account, and the financial account gives its currency.
            Dim bankAccountId As Int64 = Me.Properties(Prefix & "Document_BankAccount_ID").ValueAsInt64,
                financialAccountId As Int64 = Portal.Cache.GetItemID(bankAccountId, "[{BankAccount_FinancialAccount_ID}]"),
                financialAccountCurrencyId As Int64 = Portal.Cache.GetItemID(financialAccountId, "[{FinancialAccount_Currency_ID}]")
            Dim calculator = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.ICurrencyCalculator)()
            ' The rate object starts from the rates and currency IDs now on the document, plus the
            ' currency of the bank account's financial account.
            Dim documentCurrencyRates As New Nortavex.Business.Finance.CurrencyRate.DocumentCurrencyRates(
                Me.Properties(Prefix & "Document_Input_CurrencyRate").ValueAsDecimal,
                Me.Properties(Prefix & "Document_CC_CurrencyRate").ValueAsDecimal,
                Me.Properties(Prefix & "Document_FAC_CurrencyRate").ValueAsDecimal,
                Me.Properties(Prefix & "Document_CurrencyRate").ValueAsDecimal,
                0,
                Me.Properties(Prefix & "Document_CC_Currency_ID").ValueAsInt64,
                Me.Properties(Prefix & "Document_FAC_Currency_ID").ValueAsInt64,
                Me.Properties(Prefix & "Document_Currency_ID").ValueAsInt64,
                financialAccountCurrencyId)

            ' The given rate and the calculator set the bank account rate; the object then holds
            ' the recomputed rates read below.
            documentCurrencyRates.SetBankAccountCurrencyRate(rate, calculator)

            Dim newRates As New List(Of ValueTuple(Of String, Decimal))
            newRates.Add(New ValueTuple(Of String, Decimal)(Prefix & "Document_Input_CurrencyRate", documentCurrencyRates.InputCurrencyRate))
            newRates.Add(New ValueTuple(Of String, Decimal)(Prefix & "Document_CC_CurrencyRate", documentCurrencyRates.CompanyCurrencyRate))
            newRates.Add(New ValueTuple(Of String, Decimal)(Prefix & "Document_CurrencyRate", documentCurrencyRates.DocumentCurrencyRate))
            newRates.Add(New ValueTuple(Of String, Decimal)(Prefix & "Document_FAC_CurrencyRate", documentCurrencyRates.FinancialAccountCurrencyRate))
            ' Only the input, company-currency, document and financial-account-currency rates are
            ' written back, as pairs of property name and new value.
            AssignRates(newRates)
        End Sub

    End Class
End Namespace
