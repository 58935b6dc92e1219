' Data holders that carry a payment order from selected payment documents to a generated payment
' file. PaymentOrderData bundles the generated file and its name with the bank account, currency,
' default item status, an export flag and a sequence of PaymentOrderLineData.
' PaymentDocumentsCheckResult reports a check over those lines, optionally returning them keyed by
' Long. PaymentOrderDocumentData is a lighter record holding only a document id, amount and
' payment date.
Imports Nortavex.Business.Finance.Messages
Imports Nortavex

Namespace SalesPurchaseBase

    Public Class PaymentOrderData

        Public PaymentFile As PaymentGeneratorResult
        Public FileName As String
        Public BankAccountId As Long
        Public CurrencyId As Long
        Public DefaultItemStatus As Nortavex.Business.Finance.PaymentOrders.PaymentOrderItemStatus
        Public PaymentDocuments As IEnumerable(Of PaymentOrderLineData)
        Public ToBeExported As Boolean
    End Class

    Public Class PaymentOrderLineData

        ''' <summary>
        ''' Id del documento di pagamento (Payment Document: fattura per Einvoice, distinta Ri.Ba. per RID)
        ''' </summary>
        Public Id As Long
        ''' <summary>
        ''' Boid del documento a cui si riferisce il pagamento (Payment Document: fattura per Einvoice, distinta Ri.Ba. per RID)
        ''' </summary>
        Public Boid As Long
        Public PaymentDate As DateTime
        Public BankAccountId As Long
        Public CompanyId As Long
        Public CurrencyId As Long
        Public AccountId As Long
        Public Number As String
        Public Amount As Decimal
        Public DiscountAmount As Decimal
        ''' <summary>
        ''' PaymentFileType and HasEbicsConnector are not set by the constructor, so they keep these
        ''' initial values until a caller assigns them.
        ''' </summary>
        Public PaymentFileType As Long = 0
        Public RelatedDocumentsAmount As Decimal
        Public OriginalInvoiceAmount As Decimal
        Public HasEbicsConnector As Boolean = False
        Public IsPaymentDraft As Boolean

        ''' <summary>
        ''' Copies each argument into the field of the same name; IsPaymentDraft is False when the
        ''' caller omits it.
        ''' </summary>
        Public Sub New(Id As Long, Boid As Long, Amount As Decimal, DiscountAmount As Decimal, CurrencyId As Long, BankAccountId As Long, AccountId As Long, Number As String, PaymentDate As DateTime, OriginalInvoiceAmount As Decimal, RelatedDocumentsAmount As Decimal, CompanyId As Long, Optional IsPaymentDraft As Boolean = False)

            Me.Id = Id
            Me.Boid = Boid
            Me.Amount = Amount
            Me.DiscountAmount = DiscountAmount
            Me.RelatedDocumentsAmount = RelatedDocumentsAmount
            Me.OriginalInvoiceAmount = OriginalInvoiceAmount
            Me.CurrencyId = CurrencyId
            Me.BankAccountId = BankAccountId
            Me.AccountId = AccountId
            Me.Number = Number
            Me.PaymentDate = PaymentDate
            Me.IsPaymentDraft = IsPaymentDraft
            Me.CompanyId = CompanyId

        End Sub

        ''' <summary>
        ''' True only when Id, CurrencyId, BankAccountId and AccountId all match, so amounts, dates,
        ''' Number and Boid are ignored; for example, equal Id and currency but bank accounts 5 and
        ''' 7 give False. Passing Nothing throws NullReferenceException.
        ''' </summary>
        Public Function CheckCoreData(a As PaymentOrderLineData) As Boolean
            Return Me.Id = a.Id AndAlso Me.CurrencyId = a.CurrencyId AndAlso Me.BankAccountId = a.BankAccountId AndAlso Me.AccountId = a.AccountId
        End Function

    End Class

    Public Class PaymentDocumentsCheckResult

        Public Exception As LocalizableException
        Public PaymentDocuments As Dictionary(Of Long, PaymentOrderLineData)
        ''' <summary>
        ''' Only the two-argument constructor sets this to True, which marks PaymentDocuments as
        ''' filled in.
        ''' </summary>
        Public UpdatePaymentDocument As Boolean

        ''' <summary>
        ''' PaymentDocuments stays Nothing here, so callers must test UpdatePaymentDocument before
        ''' reading it.
        ''' </summary>
        Public Sub New(Exception As LocalizableException)

            Me.Exception = Exception
            Me.UpdatePaymentDocument = False

        End Sub

        Public Sub New(Exception As LocalizableException, PaymentDocuments As Dictionary(Of Long, PaymentOrderLineData))

            Me.Exception = Exception
            Me.UpdatePaymentDocument = True
            Me.PaymentDocuments = PaymentDocuments

        End Sub

        ''' <summary>
        ''' Both Exception and PaymentDocuments remain Nothing.
        ''' </summary>
        Public Sub New()

            Me.UpdatePaymentDocument = False

        End Sub

    End Class

    Public Class PaymentOrderDocumentData

        Public DocumentId As Long
        Public Amount As Decimal
        Public PaymentDate As DateTime

        ''' <summary>
        ''' Leaves DocumentId at 0, Amount at 0 and PaymentDate at DateTime.MinValue until they are
        ''' assigned.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(documentId As Long, amount As Decimal, paymentDate As DateTime)

            Me.DocumentId = documentId
            Me.Amount = amount
            Me.PaymentDate = paymentDate

        End Sub

    End Class

End Namespace
