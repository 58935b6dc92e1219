' Credit note document built on the debtor document base, adding due-date handling, a
' booking-period check and an invoice-address recipient lookup. Changes to the document date or
' payment condition, and the setting of default values, recompute the due date. OnBeforeSave
' rejects a due date earlier than the document date, and OnSaveInternal adds a database check when
' the date changed. Recipient lookups prefer SalesDocument_AddressInvoiceTo_Account_ID and fall
' back to the base class or to the document's own account and contact when it is empty.
Imports OblaTec.BW2Browser

Namespace Sales.Documents

Public Class CreditNote
    Inherits OblaTec.BusinessSuite.Financials.Debtors.DebtorDocumentBase
#Region "Set AutoNumberFilter"
    Protected Overrides Sub SetAutoNumberFilter()
        MyBase.SetAutoNumberFilter()
        ' Credit notes draw their numbers from their own auto-number filter, replacing whatever
        ' the base class set.
        Me.Properties.Item("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_CreditorNote"
    End Sub
#End Region
#Region "On EditCreditNote Is Changed"
    ''' <summary>
    ''' Both the document date and the payment condition recompute the due date; a payment-condition
    ''' change passes True to SetDateDue.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(sender As BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name
            Case "SalesDocument_Date"
                Me.SetDateDue()
            Case "SalesDocument_PaymentCondition_ID"
                Me.SetDateDue(True)
        End Select
    End Sub
#End Region
#Region "On ResetToStandardValues On EditCreditNote"
    Protected Overrides Sub SetDefaultValues()
        MyBase.SetDefaultValues()
        ' Defaults are followed by a due-date calculation, so a new credit note starts with a due
        ' date.
        Me.SetDateDue()
    End Sub
#End Region
#Region "On Save Internal"
    Protected Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        'Is Date Changed
        If Me.Properties.Item("SalesDocument_Date").HasChanged Then
            ' The document date is the only trigger here: the Empty-type check on the template
            ' query, filled with this company and the document date, is queued in the same save
            ' script between the two AddMark calls.
            dbs.AddMark("InvoiceDateInClosedBookingPeriod")
            dbs.AddCheck(BW2Global.CheckType.Empty, Me.ReplaceSQL("[{SQLTemplate.FinancialDocuments.SelectOpeningDocumentsWithClosedPeriod(FDCompany=" & Me.CompanyId & ", FDDate=" & BusinessObjects.BusinessProperty.GetTimeStamp(Me.DocumentDate, DateFormat.ShortDate) & ")}]", True, Nothing, False))
            dbs.AddMark("")
        End If
    End Sub
#End Region
    Protected Overrides Sub SetReadOnly()
        ' The due-date read-only state is set only when the document itself is editable.
        MyBase.SetReadOnly()
        'Set Date Due definitive after setting SalesDocument_PaymentCondition_ID or SalesDocument_Date
        If Not [ReadOnly] Then SetDateDueReadOnlyByPaymentConditions()

    End Sub

#Region "On Before Save"
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        If Cancel = False Then
            'Check if DateDue is not before Date
            Dim DateDue As DateTime = CDate(Me.Properties.Item("SalesDocument_DateDue").Value)
            ' MinValue stands for an unset due date and is skipped. For example, a date of the
            ' 10th with a due date of the 5th cancels the save.
            If DateDue > DateTime.MinValue AndAlso DateDue < Me.DocumentDate Then
                Throw New BusinessObjects.BW2CancelledException("SalesPurchaseDocumentDateDueBeforeDate", Nothing)
            End If
        End If
    End Sub
#End Region
    Protected Overrides Function GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix As String) As Long
        ' The default recipient contact is looked up only for the invoice-to address; other
        ' addresses go straight to the base implementation.
        If "Document_AddressInvoiceTo".Equals(PropAddressToPostfix, StringComparison.InvariantCultureIgnoreCase) Then
            Dim invoiceToAccountId = Me.GetAccountIdForSetAddressDocumentTo(PropAddressToPostfix)
            If invoiceToAccountId Then
                Dim defaultAccountContact = SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultDocumentRecipientContact(Me.Portal, invoiceToAccountId, Me.BusinessObject.ID)
                If defaultAccountContact Then Return defaultAccountContact
            End If
        End If
        Return MyBase.GetAccountContactIdForSetAddressDocumentTo(PropAddressToPostfix)
    End Function

#Region "implements ISalesDocument (overrides ConnectionBase)"
    Public Overrides Function GetDefaultRecipientMailingAddress() As String
        ' When an invoice-to account is set, its address is used with contact 0, the company site
        ' and this document's BOID.
        If Not Me.Properties("SalesDocument_AddressInvoiceTo_Account_ID").IsEmpty Then
            Return SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultRecipientMailingAddress(Portal, Me.Properties("SalesDocument_AddressInvoiceTo_Account_ID").ValueAsInt64, 0, Me.CompanySiteId, Me.UniqueId.Boid)
        Else
            Return MyBase.GetDefaultRecipientMailingAddress()
        End If
    End Function

    Public Overrides Async Function GetDefaultEmailRecipient() As System.Threading.Tasks.Task(Of SalesPurchaseBase.Documents.DocumentRecipientData)
        If Not Me.Properties("SalesDocument_AddressInvoiceTo_Account_ID").IsEmpty Then
            Return Await SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, Me.Properties("SalesDocument_AddressInvoiceTo_Account_ID").ValueAsInt64, 0, Me.UniqueId.Boid)
        Else
            ' Without an invoice-to account, the document's own account and contact are used.
            Return Await SalesPurchaseBase.Documents.DocumentRecipientLoader.GetDefaultEmailRecipientAsync(Portal, AccountId, AccountContactId, Me.UniqueId.Boid)
        End If
    End Function
#End Region
End Class

End Namespace
