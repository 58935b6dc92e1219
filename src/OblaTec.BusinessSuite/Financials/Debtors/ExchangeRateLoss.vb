' Debtor document for exchange rate losses. It draws its numbers from the revenue sales-document
' series, accepts any financial account currency and never requires the bank account security
' check.
Namespace Financials.Debtors
    Public Class ExchangeRateLoss
        Inherits DebtorDocumentBase
        Protected Overrides Sub SetAutoNumberFilter()
            MyBase.SetAutoNumberFilter()

            Me.Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Revenue"
        End Sub

        Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
            Return True
        End Function

        Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
            Return False
        End Function
    End Class
End Namespace
