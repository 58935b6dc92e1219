' Debtor payment order item whose shared actions forward to the base implementations with the
' "Sales" prefix.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.SalesPurchaseBase

Namespace Financials.Debtors
    Public Class PaymentOrderItem
        Inherits PaymentOrderItemBase

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ChangePaymentDate(aci As ActionCallerInfo)
            PaymentOrderItemBase.ChangePaymentDate(aci, "Sales")
        End Sub

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ChangeExchangeRate(aci As ActionCallerInfo)
            PaymentOrderItemBase.ChangeExchangeRate(aci, "Sales")
        End Sub
    End Class
End Namespace
