Imports Nortavex
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.SalesPurchaseBase

''' <summary>
''' Paying released supplier invoices: PaymentOrderBuilder reads the documents with their bank
''' account and payment condition from the portal and makes one payment line each, with the cash
''' discount still open at the payment date; documents it must not pay are refused before anything
''' is written.
''' </summary>
Public Class PaymentOrderTests

    ''' <summary>
    ''' The status and file type ids used in the invoice rows. Builder registers each of them with
    ''' the portal except InProcess, which appears only as an edit status other than Released.
    ''' </summary>
    Private Const InvoiceBoid As Long = 1021, Released As Long = 81, InProcess As Long = 82, InPaymentOrder As Long = 83, Complete As Long = 84, Iso20022 As Long = 85

    ''' <summary>Exposes the grouping of the payment lines into orders.</summary>
    Private Class Grouping
        Inherits PaymentOrderBuilder
        ''' <summary>
        ''' Opens the same portal item as Builder but does not call LoggedInPortal.Begin, so a test
        ''' must run Builder first to start the session and register the ids.
        ''' </summary>
        Sub New()
            MyBase.New("Purchase", LoggedInPortal.OpenedItem(1, 0))
        End Sub
        ''' <summary>
        ''' Keys the lines by their Id, so two lines with the same Id make ToDictionary throw. The
        ''' result holds one list of document ids per order.
        ''' </summary>
        Function Orders(ParamArray lines As PaymentOrderLineData()) As List(Of List(Of Long))
            Return GetPaymentOrderDocumentsGrouped(lines.ToDictionary(Function(l) l.Id))
        End Function
    End Class

    ''' <summary>
    ''' Starts the portal session, registers an id for each GUID listed, and creates the builder. A
    ''' test that checks a second case calls it again and only then sets up that case's rows.
    ''' </summary>
    Private Shared Function Builder() As PaymentOrderBuilder
        LoggedInPortal.Begin()
        LoggedInPortal.Known(Constants.Purchase.Objects.Invoice.Guid, InvoiceBoid)
        LoggedInPortal.Known(Constants.Purchase.Objects.PaymentDraft.Guid, 1022)
        LoggedInPortal.Known(Constants.Purchase.Dimensions.EditStatusReleased.Guid, Released)
        LoggedInPortal.Known(Constants.Purchase.Dimensions.InvoiceStatusInPaymentOrder.Guid, InPaymentOrder)
        LoggedInPortal.Known(Constants.Purchase.Dimensions.InvoiceStatusComplete.Guid, Complete)
        LoggedInPortal.Known(Constants.Finance.Dimensions.PaymentFileTypeIso20022.Guid, Iso20022)
        Return New PaymentOrderBuilder("Purchase", LoggedInPortal.OpenedItem(1, 0))
    End Function

    ''' <summary>The invoices as the document query returns them (100.00 CHF, 2% within 10 days).</summary>
    Private Shared Sub Invoices(ParamArray docs As (Id As Long, DaysAgo As Integer, Status As Long, Company As Long, FileType As Long)())
        ' Each invoice adds 18 values: company, id, invoice BOID, a date DaysAgo days back, the id
        ' as number, a total of 100 in currency 1, bank account 7, account 500, the given edit
        ' status, no invoice status or payment order, unpaid, the given file type, connector 0,
        ' and 10 discount days at 2 %.
        Dim values As New List(Of Object)
        For Each d In docs
            values.AddRange({d.Company, d.Id, InvoiceBoid, Date.Today.AddDays(-d.DaysAgo), CStr(d.Id), 100D, 1L, 7L, 500L, d.Status,
                             0L, 0L, False, d.FileType, 0L, 10L, 2D, 0.05D})
        Next
        ' The values fill these columns row after row, so the order of the values above must
        ' follow this list.
        LoggedInPortal.Rows("FROM terpPurchaseDocuments", "PurchaseDocument_Company_ID, PurchaseDocument_ID, PurchaseDocument_BOID, PurchaseDocument_Date, " &
            "PurchaseDocument_Number, PurchaseDocument_AmountTotal, PurchaseDocument_Currency_ID, PurchaseDocument_BankAccount_ID, PurchaseDocument_Account_ID, " &
            "PurchaseDocument_Edit_Status_Dimension_ID, PurchaseDocument_Invoice_Status_Dimension_ID, PurchaseDocument_PaymentOrder_ID, PurchaseDocument_Paid, " &
            "BankAccount_PaymentFile_Type_Dimension_ID, BankAccount_Ebics_ExternalConnector_ID, PaymentCondition_DiscountDays, PaymentCondition_DiscountPercent, Currency_PurchaseMod",
            values.ToArray())
    End Sub

    ''' <summary>
    ''' Each document is paid 98 today, which is the total of 100 less its 2 % discount.
    ''' </summary>
    Private Shared Function Pay(ParamArray ids As Long()) As PaymentOrderDocumentData()
        Return ids.Select(Function(id) New PaymentOrderDocumentData(id, 98D, Date.Today)).ToArray()
    End Function

    <Fact>
    Public Sub EachReleasedInvoiceGetsAPaymentLineWithTheDiscountStillOpen()
        Dim b = Builder()
        Invoices((1, 5, Released, 10, Iso20022), (2, 20, Released, 10, Iso20022))
        Dim lines = b.CreatePaymentOrderLineData(Pay(1, 2))
        ' The lines are indexed by document id. Invoice 1 is dated 5 days back, inside its 10
        ' discount days, so 2 % of 100 = 2 is still open. Bank account 7, currency 1 and company
        ' 10 come from its row.
        Assert.Equal((98D, 2D, 7L, 1L, 10L), (lines(1).Amount, lines(1).DiscountAmount, lines(1).BankAccountId, lines(1).CurrencyId, lines(1).CompanyId))
        ' Invoice 2 is past its 10 discount days.
        Assert.Equal((0D, 100D), (lines(2).DiscountAmount, lines(2).OriginalInvoiceAmount))
    End Sub

    <Fact>
    Public Sub InvoicesNotReleasedOrAlreadyInAPaymentOrderAreRefused()
        Dim b = Builder()
        Invoices((1, 5, InProcess, 10, Iso20022))
        Assert.Equal("DocumentNotReleased", Assert.Throws(Of LocalizableException)(Sub() b.CreatePaymentOrderLineData(Pay(1))).LocalizableMessage.TranslationKey)
        b = Builder()
        Invoices((1, 5, Released, 10, Iso20022))
        ' Answers(0) holds the invoice rows just registered. Setting the first row's invoice
        ' status to InPaymentOrder makes the released invoice one that is already in a payment
        ' order.
        LoggedInPortal.Answers(0).Value.SetValue(0, "PurchaseDocument_Invoice_Status_Dimension_ID", InPaymentOrder)
        Assert.Equal("DocumentWithStatusDTAerfasst", Assert.Throws(Of LocalizableException)(Sub() b.CreatePaymentOrderLineData(Pay(1))).LocalizableMessage.TranslationKey)
    End Sub

    <Fact>
    Public Sub OneOrderPerBankAccountAndCurrency()
        ' Only the session and its ids are needed; the builder returned here is not used.
        Builder()
        Dim line = Function(id As Long, bank As Long, currency As Long, days As Integer, fileType As Long)
                       Return New PaymentOrderLineData(id, InvoiceBoid, 98D, 0D, currency, bank, 500, CStr(id), Date.Today.AddDays(days), 98D, 0D, 10) With {.PaymentFileType = fileType}
                   End Function
        ' ISO 20022 files take payments of several dates; a line without file type joins no order.
        Dim orders = New Grouping().Orders(line(1, 7, 1, 0, Iso20022), line(2, 7, 1, 3, Iso20022), line(3, 8, 1, 0, Iso20022), line(4, 7, 2, 0, Iso20022), line(5, 7, 1, 0, 0))
        Assert.Equal({({1L, 2L}), ({3L}), ({4L})}, orders.Select(Function(o) o.ToArray()).ToArray())
    End Sub

    <Fact>
    Public Sub AnOrderNeedsAPaymentFileTypeAndOneCompany()
        Dim b = Builder()
        Invoices((1, 5, Released, 10, 0L))
        Assert.Equal("BankAccountWithoutPaymentFileType", Assert.Throws(Of LocalizableException)(Sub() b.CreatePaymentOrders(Pay(1), Function() "")).LocalizableMessage.TranslationKey)
        b = Builder()
        Invoices((1, 5, Released, 10, Iso20022), (2, 5, Released, 11, Iso20022))
        ' Two invoices of companies 10 and 11 cannot share one order.
        Assert.Equal("PaymentOrderForDifferentCompanies", Assert.Throws(Of LocalizableException)(Sub() b.CreatePaymentOrders(Pay(1, 2), Function() "")).LocalizableMessage.TranslationKey)
        Assert.DoesNotContain(LoggedInPortal.Statements, Function(s) s.StartsWith("SQL "))
    End Sub
End Class
