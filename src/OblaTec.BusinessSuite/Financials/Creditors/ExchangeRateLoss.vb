' Creditor document that accepts any financial account currency and skips the bank account
' security check, otherwise inheriting CreditorDocumentBase.
Namespace Financials.Creditors
    Public Class ExchangeRateLoss
        Inherits CreditorDocumentBase
        Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
            Return True
        End Function

        Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
            Return False
        End Function

    End Class
End Namespace
