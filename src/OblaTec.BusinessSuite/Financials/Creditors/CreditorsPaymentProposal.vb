' Configures the shared payment-proposal base for purchase documents. It also works out the open
' amount across all released documents that share a document's account and currency. OnCreate sets
' the prefix and object constants that the base class and GetRelatedDocumentsAmount use.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports Nortavex
Imports Nortavex.Business.Finance.Creditors

Namespace Financials.Creditors
  ''' <exclude/>
  Public Class CreditorsPaymentProposal
    Inherits OblaTec.BusinessSuite.SalesPurchaseBase.PaymentProposalBase

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      ' The prefix builds column and table names, for example "PurchaseDocument_ID" and
      ' "terpPurchaseDocuments".
      m_Prefix = "Purchase"
      m_PaymentOrderGuid = Nortavex.Business.Constants.Purchase.Objects.PaymentOrder.Guid
      m_PaymentOrderItemGuid = Nortavex.Business.Constants.Purchase.Objects.PaymentOrderItem.Guid
      m_InvoiceBoId = Nortavex.Business.Constants.Purchase.Objects.Invoice.Id
      m_PaymentDraftGuid = Nortavex.Business.Constants.Purchase.Objects.PaymentDraft.Guid
      m_DocumentStatusReleasedId = Nortavex.Business.Constants.Purchase.Dimensions.DocumentStatusReleased.Id
      m_EditStatusReleasedId = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id
      m_PaymentDraftEnabled = True
      m_PartialPaymentEnabled = True
    End Sub

    ''' <exclude/>
    Protected Overrides Function GetRelatedDocumentsAmount(documentId As Int64) As Decimal
      ' The document is opened only to read its account and currency, and the Finally block closes
      ' it.
      Dim doc As BusinessItem = Portal.OpenItem(documentId, BusinessItem.OpenStyle.Normal, Nothing)
      Dim accountId As Int64 = CType(doc.Properties(m_Prefix & "Document_Account_ID").Value, Int64)
      Dim currencyId As Int64 = CType(doc.Properties(m_Prefix & "Document_Currency_ID").Value, Int64)
      Dim result As Decimal = 0D
      Dim sql As String
      ' Any exception is swallowed, so the caller gets whatever sum was reached, or zero if the
      ' query failed.
      Try
        sql = "Select " & m_Prefix & "Document_ID, " & m_Prefix & "Document_BOID, " & m_Prefix & "Document_AmountTotal FROM terp" & m_Prefix & "Documents WHERE " & m_Prefix & "Document_Edit_Status_Dimension_ID = " & Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id & " AND " & m_Prefix & "Document_Account_ID=" & accountId & " AND " & m_Prefix & "Document_Currency_ID=" & currencyId
        Dim itemsTable As OblaTec.BW2Browser.Tools.Table = Portal.GetTable(doc.ReplaceSQL(sql))
        If Not itemsTable Is Nothing AndAlso itemsTable.RowCount > 0 Then
          For irow As Integer = 0 To itemsTable.RowCount - 1
            Dim bo As Int64 = CType(itemsTable.GetValue(irow, m_Prefix & "Document_BOID"), Int64)
            Dim aw As Decimal = CType(itemsTable.GetValue(irow, m_Prefix & "Document_AmountTotal"), Decimal)
            ' Invoices, refunds, exchange losses and additional expenses add to the sum. Payments,
            ' credit notes, expense reductions and exchange gains subtract from it, and other
            ' types are ignored. For example, an invoice of 1000 and a payment of 400 give 600.
            Select Case bo
              Case Nortavex.Business.Constants.Purchase.Objects.Invoice.Id, Nortavex.Business.Constants.Purchase.Objects.Refund.Id, Nortavex.Business.Constants.Purchase.Objects.CreditorLossOnExchange.Id, Nortavex.Business.Constants.Purchase.Objects.AdditionalExpense.Id 'Rechnungen, Vorauszahlung
                result += aw
              Case Nortavex.Business.Constants.Purchase.Objects.Payment.Id, Nortavex.Business.Constants.Purchase.Objects.CreditNote.Id, Nortavex.Business.Constants.Purchase.Objects.ExpenseReduction.Id, Nortavex.Business.Constants.Purchase.Objects.CreditorGainOnExchange.Id 'Gutschriften, Zahlungen, Skonto
                result -= aw
            End Select
          Next

        Else
          'alle Belege wurden bezahlt und in terpClearing gespeichert
        End If
      Catch ex As Exception
        'für Gutschriften werden keine offenen Belegpositionen gebildet
      Finally
        If Not doc Is Nothing AndAlso Not doc.IsClosed Then doc.Close()
      End Try
      Return result
    End Function

  End Class
End Namespace
