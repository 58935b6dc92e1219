' Debtor payment proposal. OnCreate fills the base class fields with sales-side constants and
' turns off payment drafts and partial payments. GetRelatedDocumentsAmount opens a document, reads
' its account and currency, and nets the released sales documents of that account and currency
' into one amount. The opened document is closed again in every outcome.
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Finance.PaymentOrders
Imports Nortavex
Imports Nortavex.Business

Namespace Financials.Debtors
    Public Class PaymentProposal
        Inherits PaymentProposalBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' The prefix forms column and table names. "Sales" gives SalesDocument_Account_ID and
            ' terpSalesDocuments in GetRelatedDocumentsAmount.
            m_Prefix = "Sales"
            m_InvoiceBoId = Constants.Sales.Objects.Invoice.Id
            m_PaymentOrderGuid = Constants.Sales.Objects.PaymentOrder.Guid
            m_PaymentOrderItemGuid = Constants.Sales.Objects.PaymentOrderItem.Guid
            m_DocumentStatusReleasedId = Constants.Sales.Dimensions.DocumentStatusSentToDebtor.Id
            m_EditStatusReleasedId = Constants.Sales.Dimensions.EditStatusReleased.Id
            m_PaymentDraftEnabled = False
            m_PartialPaymentEnabled = False
        End Sub

        ''' <summary>
        ''' Only released documents with the same account and currency count. Invoices, refunds,
        ''' reminders, additional revenues and gains on exchange add their total. Payments, credit
        ''' notes, revenue reductions and losses on exchange subtract it. Other object types are
        ''' ignored. For example, invoice 100, payment 30 and credit note 20 give 50.
        ''' </summary>
        Protected Overrides Function GetRelatedDocumentsAmount(documentId As Long) As Decimal
            Dim doc = Portal.OpenItem(documentId)
            Dim accountId = CLng(doc.Properties.Item(m_Prefix & "Document_Account_ID").Value)
            Dim currencyId = CLng(doc.Properties.Item(m_Prefix & "Document_Currency_ID").Value)
            Dim orderValue As Decimal = 0
            Try
                Dim strRelatedDocument As String = "Select " & m_Prefix & "Document_ID, " & m_Prefix &
                                               "Document_BOID, " &
                                               m_Prefix & "Document_AmountTotal FROM terp" & m_Prefix & "Documents WHERE " & m_Prefix &
                                               "Document_Edit_Status_Dimension_ID = " &
                                               Constants.Sales.Dimensions.EditStatusReleased.Id & " AND " &
                                               m_Prefix &
                                               "Document_Account_ID=" & accountId & " AND " & m_Prefix &
                                               "Document_Currency_ID=" &
                                               currencyId
                Dim tbl = Portal.GetTable(doc.ReplaceSQL(strRelatedDocument))
                ' A missing or empty table leaves the amount at 0.
                If tbl IsNot Nothing AndAlso tbl.RowCount > 0 Then
                    For i = 0 To tbl.RowCount - 1

                        Dim documentBoid = CLng(tbl.GetValue(i, m_Prefix & "Document_BOID"))
                        Dim documentAmount = CType(tbl.GetValue(i, m_Prefix & "Document_AmountTotal"), Decimal)
                        ' The object type ID of each row decides its sign.
                        Select Case documentBoid
                            Case Constants.Sales.Objects.Invoice.Id,
                                 Constants.Sales.Objects.Refund.Id,
                                 Constants.Sales.Objects.Reminder.Id,
                                 Constants.Sales.Objects.AdditionalRevenue.Id,
                                 Constants.Sales.Objects.DebtorGainOnExchange.Id
                                orderValue += documentAmount
                            Case Constants.Sales.Objects.Payment.Id,
                                 Constants.Sales.Objects.CreditNote.Id,
                                 Constants.Sales.Objects.ReductionOfRevenues.Id,
                                 Constants.Sales.Objects.DebtorLossOnExchange.Id
                                orderValue -= documentAmount
                        End Select
                    Next
                End If
            Catch ex As Exception
            Finally
                ' The document opened at the start is closed even if the query fails. The IsClosed
                ' check avoids closing it a second time.
                If doc IsNot Nothing Then
                    If Not doc.IsClosed Then
                        doc.Close()
                    End If
                End If
            End Try

            Return orderValue
        End Function
    End Class
End Namespace
