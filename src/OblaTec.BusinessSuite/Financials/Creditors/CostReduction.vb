Namespace Financials.Creditors
    Public Class CostReduction
        Inherits CreditorDocumentBase

        ''' <summary>
        ''' Returns True unconditionally, so any financial-account currency counts as valid here.
        ''' </summary>
        Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns False unconditionally, so no bank-account security check is required here.
        ''' </summary>
        Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
            Return False
        End Function

    End Class
End Namespace
