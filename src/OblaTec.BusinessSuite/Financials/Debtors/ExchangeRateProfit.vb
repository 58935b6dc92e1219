' Debtor document for exchange rate profits, configured the same as the loss document. It uses the
' revenue sales-document number series, accepts any account currency and skips the bank account
' security check.
Namespace Financials.Debtors
    Public Class ExchangeRateProfit
        Inherits DebtorDocumentBase

            Protected Overrides Sub SetAutoNumberFilter()
                MyBase.SetAutoNumberFilter()

                ' Set after the base call, so this filter overrides whatever the base class
                ' assigned.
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
