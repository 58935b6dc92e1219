' Exposes two shared callable actions that pass payment date and exchange rate changes to
' PaymentOrderItemBase with "Purchase" as context.
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BW2Browser.BusinessObjects
Namespace Financials.Creditors
    Public Class PaymentOrderItem
        Inherits PaymentOrderItemBase

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ChangePaymentDate(ByVal aci As ActionCallerInfo)
            PaymentOrderItemBase.ChangePaymentDate(aci, "Purchase")
        End Sub

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ChangeExchangeRate(ByVal aci As ActionCallerInfo)
            PaymentOrderItemBase.ChangeExchangeRate(aci, "Purchase")
        End Sub

    End Class
End Namespace
