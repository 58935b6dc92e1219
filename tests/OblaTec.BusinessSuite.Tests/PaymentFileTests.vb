Imports System.Reflection
Imports System.Xml.Linq
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Messages
Imports OblaTec.BusinessSuite.SalesPurchaseBase

''' <summary>
''' The payment order's file: PaymentOrderBuilder takes it from the container's payment generator and
''' creditor data provider, as part 006's Startup registers them when the client loads 006; the
''' generator hands on to part 023's pain.001 writer.
''' </summary>
Public Class PaymentFileTests

    ''' <summary>
    ''' Every element the tests read is looked up in this namespace; a bare element name would match
    ''' nothing in the generated file.
    ''' </summary>
    Private Shared ReadOnly Pain As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09"

    ''' <summary>
    ''' The file of released invoices paid to an IBAN (and BIC) in the given currency, with their
    ''' charging rule dimensions, made by the step of CreatePaymentOrders that makes a group's file
    ''' (the rest saves the order item).
    ''' </summary>
    Private Shared Function PaymentFile(currency As String, ParamArray docs As (Id As Long, Creditor As String, Iban As String, Bic As String, ChargingRule As Long)()) As PaymentGeneratorResult
        ' Begin drops the rows given by earlier tests, so only the answers set below are used.
        ' StartParts runs the parts' startups once, which register the generator and the creditor
        ' data provider the builder takes from the container.
        LoggedInPortal.Begin()
        LoggedInPortal.StartParts()
        ' The ids these GUIDs resolve to tie them to the rows below: 86 is each row's payment
        ' method, 88 its payment detail BOID, 87 the bank account's batch booking, and 90 or 91 a
        ' document's charging rule.
        LoggedInPortal.Known(Constants.Purchase.Dimensions.EditStatusReleased.Guid, 81)
        LoggedInPortal.Known(Constants.Finance.Dimensions.PaymentModeIban.Guid, 86)
        LoggedInPortal.Known(Constants.Finance.Dimensions.BatchBookingIndividual.Guid, 89)
        LoggedInPortal.Known(Constants.Finance.Dimensions.BatchBookingCollective.Guid, 87)
        LoggedInPortal.Known(Constants.Finance.Objects.PaymentDetailIban.Guid, 88)
        LoggedInPortal.Known(Constants.Finance.Dimensions.PaymentChargingRulePaidByCreditor.Guid, 90)
        LoggedInPortal.Known(Constants.Finance.Dimensions.PaymentChargingRulePaidByDebtor.Guid, 91)
        ' Two cached dimension items: 700 is each document's language and 701 the country of its
        ' creditor and debtor.
        LoggedInPortal.Cached("test-dimensions", 1098, 700, "language-0", "Dimension_Name", "0", "Dimension_Code", "")
        LoggedInPortal.Cached("test-dimensions", 1098, 701, "country-ch", "Dimension_Name", "Schweiz", "Dimension_Code", "CH")
        ' One flat run of 49 values per document, in the order of the column list given to Rows.
        ' With two documents that is 98 values, which Rows splits into 98 \ 49 = 2 rows. Column
        ' types come from the first document's values, so every document must give the same type
        ' in each place.
        Dim values As New List(Of Object)
        For Each doc In docs
            values.AddRange({100D, doc.Id, 1021L, "Rechnung " & doc.Id, CStr(doc.Id), Date.Today.AddDays(-5), doc.ChargingRule, "", 700L,
                             86L, doc.Iban, doc.Bic, "", False, 88L, currency, "", "", 0L, "", "", "", "", "",
                             7L, "UBSWCHZH80A", "", "CH93 0076 2011 6238 5295 7",
                             doc.Creditor, "", 701L, "Hauptstrasse", "1", "8000", "", "", "", "Zürich",
                             "Muster AG", "", 701L, "Bahnhofstrasse", "2", "2500", "", "", "", "Biel", 2D})
        Next
        ' Any select whose text contains this key gets both rows, unless it also contains a longer
        ' given key.
        LoggedInPortal.Rows("FROM [terpPurchaseDocuments]", "PurchaseDocument_AmountTotal, PurchaseDocument_ID, PurchaseDocument_BOID, PurchaseDocument_PaymentReason, " &
            "PurchaseDocument_Number, PurchaseDocument_Date, PurchaseDocument_PaymentChargingRule_Dimension_ID, PurchaseDocument_ElectronicPaymentCode, PurchaseDocument_Language_Dimension_ID, " &
            "AccountPaymentDetail_PaymentMethod_ID, AccountPaymentDetail_AccountNumber, AccountPaymentDetail_BankIdentifierCode, AccountPaymentDetail_Key, AccountPaymentDetail_PersonalDelivery, " &
            "AccountPaymentDetail_BOID, Currency_Code, Bank_ClearingNumber, Bank_IdentifierCode, Bank_Country_Dimension_ID, Bank_PostalCode, Bank_Name, Bank_Street, Bank_City, Bank_HouseNumber, " &
            "BankAccount_ID, BankAccount_BankIdentifierCode, BankAccount_Number, BankAccount_IBAN, " &
            "CreditorAccount_LastName, CreditorAccount_FirstName, CreditorAccount_Country_Dimension_ID, CreditorAccount_Street, CreditorAccount_HouseNumber, CreditorAccount_PostalCode, " &
            "CreditorAccount_POBox, CreditorAccount_POBox_PostalCode, CreditorAccount_POBox_City, CreditorAccount_City, " &
            "DebtorAccount_LastName, DebtorAccount_FirstName, DebtorAccount_Country_Dimension_ID, DebtorAccount_Street, DebtorAccount_HouseNumber, DebtorAccount_PostalCode, " &
            "DebtorAccount_POBox, DebtorAccount_POBox_PostalCode, DebtorAccount_POBox_City, DebtorAccount_City, PaymentCondition_DiscountPercent", values.ToArray())
        ' The bank account's batch booking answer is 87, the id given for the collective
        ' dimension.
        LoggedInPortal.Rows("SELECT BankAccount_IsoBatchBooking_Dimension_ID", "BankAccount_IsoBatchBooking_Dimension_ID", 87L)

        ' The builder is made for an opened document of business object 1 with id 0 and no
        ' properties.
        Dim builder As New PaymentOrderBuilder("Purchase", LoggedInPortal.OpenedItem(1, 0))
        ' Payment date and amount are keyed by the rows' PurchaseDocument_ID values. The asserted
        ' totals come from these amounts: 98 + 100 = 198.
        Dim documents As New Dictionary(Of Long, PaymentDocumentInfo) From {
            {1, New PaymentDocumentInfo With {.PaymentDate = Date.Today.AddDays(1), .PaymentAmount = 98D}},
            {2, New PaymentDocumentInfo With {.PaymentDate = Date.Today.AddDays(1), .PaymentAmount = 100D}}}
        ' The private step is reached by reflection. The underscores in the id text come back as
        ' spaces in MsgId.
        Return CType(GetType(PaymentOrderBuilder).GetMethod("CreatePaymentIso20022Order", BindingFlags.NonPublic Or BindingFlags.Instance).
                         Invoke(builder, {"Purchase", "261214_UBS_CHF_1215", documents}), PaymentGeneratorResult)
    End Function

    <Fact>
    Public Sub PaymentOrderFileIsPain001OfTheReleasedInvoices()
        ' The first IBAN is written with spaces, the second without. Both must appear without
        ' spaces in CdtrAcct.
        Dim file = PaymentFile("CHF", (1, "Holz AG", "CH56 0483 5012 3456 7800 9", "", 0L), (2, "Stahl GmbH", "CH3908704016075473007", "", 0L))

        ' The result's count and total must match the two amounts given, 98 and 100.
        Assert.Equal((2, 198D), (file.NumberOfPayments, file.TotalAmount))
        Dim root = XDocument.Parse(file.Xml).Root.Element(Pain + "CstmrCdtTrfInitn")
        Dim header = root.Element(Pain + "GrpHdr")
        ' The id as GenerateUniqueId makes it; "_" is not in the SWIFT character set.
        Assert.Equal({"261214 UBS CHF 1215", "2", "198.00"}, {header.Element(Pain + "MsgId").Value, header.Element(Pain + "NbOfTxs").Value, header.Element(Pain + "CtrlSum").Value})
        ' The payment information block holds the debtor account and one transfer per document.
        Dim payments = root.Element(Pain + "PmtInf")
        ' The debtor account is the bank account row's IBAN with its spaces dropped.
        Assert.Equal("CH9300762011623852957", payments.Element(Pain + "DbtrAcct").Element(Pain + "Id").Element(Pain + "IBAN").Value)
        Assert.Equal({"CH5604835012345678009", "CH3908704016075473007"}, payments.Elements(Pain + "CdtTrfTxInf").Select(Function(t) t.Element(Pain + "CdtrAcct").Element(Pain + "Id").Element(Pain + "IBAN").Value).ToArray())
        ' Amounts come out in document order, each with two decimals.
        Assert.Equal({"98.00", "100.00"}, payments.Descendants(Pain + "InstdAmt").Select(Function(a) a.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ForeignCurrencyPaymentsCarryTheChargeBearerOfTheirChargingRule()
        ' These are the same documents, paid in USD with a BIC and with charging rules 90 and 91,
        ' the ids given for paid by creditor and paid by debtor.
        Dim file = PaymentFile("USD", (1, "Holz AG", "CH56 0483 5012 3456 7800 9", "POFICHBEXXX", 90L), (2, "Stahl GmbH", "CH3908704016075473007", "POFICHBEXXX", 91L))

        ' Paid by creditor (invoice 1) is CRED, paid by debtor (invoice 2) DEBT.
        Assert.Equal({"CRED", "DEBT"}, XDocument.Parse(file.Xml).Descendants(Pain + "CdtTrfTxInf").Select(Function(t) t.Element(Pain + "ChrgBr").Value).ToArray())
    End Sub
End Class
