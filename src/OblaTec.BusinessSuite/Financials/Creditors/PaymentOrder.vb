' Adapts the shared payment order base to purchases: it supplies the "Purchase" prefix and a
' creditor-specific confirmation from the container, and on opening it queues a query for the
' company and currency of linked purchase documents.
Imports System.Text
Imports Nortavex.Business.Finance
Imports Nortavex.Business.Finance.PaymentOrders
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Financials.Creditors
    Public Class PaymentOrder
        Inherits SalesPurchaseBase.PaymentOrderBase

        Protected Overrides Function Prefix() As String
            Return "Purchase"
        End Function

        Public Overrides Function GetPaymentOrderConfirmation() As IPaymentOrderConfirmation
            Return Nortavex.ContainerFactory.GetItem(Of ICreditorPaymentOrderConfirmation)(Nothing)
        End Function

        Public Shared Sub OnOpenItemInternal(ItemID As Long, boi As BusinessObjectInfo, dbs As DBScript)
            If ItemID <> 0 Then
                Dim cmd As New StringBuilder
                cmd.Append("SELECT PurchaseDocument_Company_ID, PurchaseDocument_Currency_ID FROM terpPurchasePaymentOrdersItems INNER JOIN terpPurchaseDocuments ON PurchasePaymentOrderItem_PurchaseDocument_ID=PurchaseDocument_ID")
                ' ItemID is a Long, so only digits are appended; for ItemID 42 the result is
                ' stored under the key "42_InvoiceInfo".
                cmd.Append(" WHERE PurchasePaymentOrderItem_PaymentOrder_ID = ").Append(ItemID)
                dbs.AddSelect(CStr(ItemID) & "_InvoiceInfo", cmd.ToString)
            End If
            ' Runs even when ItemID is zero, so only the query is skipped and the base handling
            ' still happens.
            ReflectionInfo.InvokeBaseClass()
        End Sub

    End Class
End Namespace
