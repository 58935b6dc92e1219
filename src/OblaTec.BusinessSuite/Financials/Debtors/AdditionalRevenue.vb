' Debtor document for additional revenue that numbers from its own sequence and skips the
' financial account currency check and the bank account security check.
Namespace Financials.Debtors
    Public Class AdditionalRevenue
        Inherits DebtorDocumentBase

        Protected Overrides Sub SetAutoNumberFilter()
            MyBase.SetAutoNumberFilter()
            ' Set after the base call so that this filter replaces whatever the base assigned.
            MyBase.Properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Revenue"
        End Sub

        Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
            Return True
        End Function

        Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
            Return False
        End Function

    End Class
End Namespace
