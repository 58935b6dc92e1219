' Debtor payment order that tells the shared base class to use the "Sales" prefix and a debtor
' confirmation resolved from the container. When an order is opened, it queues a query for the
' company and currency of the sales documents in its items, then hands on to the base class.
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business.Finance.PaymentOrders

Namespace Financials.Debtors
    Public Class PaymentOrder
        Inherits PaymentOrderBase

        Protected Overrides Function Prefix() As String
            Return "Sales"
        End Function

        Public Overrides Function GetPaymentOrderConfirmation() As IPaymentOrderConfirmation
            Return ContainerFactory.GetItem(Of IDebtorPaymentOrderConfirmation)(Nothing)
        End Function

        ''' <summary>
        ''' Each order gets its own result set name: order 42 yields "42_InvoiceInfo", so several
        ''' orders can share one script. Base handling is invoked even when ItemID is 0.
        ''' </summary>
        Public Shared Sub OnOpenItemInternal(ItemID As Long, boi As BusinessObjectInfo, dbs As DBScript)
            If Not ItemID = Nothing Then
                Dim _InvoiceInfoSql As New System.Text.StringBuilder
                _InvoiceInfoSql.Append(
                    "SELECT SalesDocument_Company_ID, SalesDocument_Currency_ID FROM terpSalesPaymentOrdersItems INNER JOIN terpSalesDocuments ON SalesPaymentOrderItem_SalesDocument_ID=SalesDocument_ID")
                _InvoiceInfoSql.Append(" WHERE SalesPaymentOrderItem_PaymentOrder_ID = ").Append(ItemID)
                dbs.AddSelect(ItemID & "_InvoiceInfo", _InvoiceInfoSql.ToString)
            End If
            ReflectionInfo.InvokeBaseClass()
        End Sub
    End Class
End Namespace
