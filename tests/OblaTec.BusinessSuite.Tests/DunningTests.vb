Imports Nortavex.Business
Imports Nortavex.Business.Finance.Dunning
Imports OblaTec.BusinessSuite.Financials.Debtors
Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' A debtor's reminder level: the dunning settings as DunningSettingsService reads them from the
''' portal's tables, and the documents to dun as the portal opens them, through DunningNoticeCreator.
''' </summary>
Public Class DunningTests

    ''' <summary>
    ''' The first three ids are the ones Settings maps the invoice object, the debtor status and the
    ''' released edit status to. CreditNoteBoid is never mapped, so a document opened with it does
    ''' not count as an invoice.
    ''' </summary>
    Private Const InvoiceBoid As Long = 342, CreditNoteBoid As Long = 343, Debtor As Long = 71, Released As Long = 72
    ''' <summary>
    ''' These values go both into the creator's DunningParameters and into every invoice opened by
    ''' Invoice. A document whose account differs from them is rejected.
    ''' </summary>
    Private Const Company As Long = 10, Site As Long = 11, Account As Long = 500, Chf As Long = 1

    ''' <summary>Exposes the creator's steps that run after the documents are opened.</summary>
    Private Class Creator
        Inherits DunningNoticeCreator
        Sub New()
            MyBase.New(LoggedInPortal.Portal(), Nothing)
        End Sub
        ''' <summary>
        ''' Returns the level, total fee and count as one tuple, so each test checks them with a
        ''' single Assert.Equal.
        ''' </summary>
        Function Collect(settings As IEnumerable(Of DunningSettings), docs As IEnumerable(Of BusinessItem)) As (Level As Integer, Fee As Decimal, Count As Integer)
            ' Settings holds exactly one dunning type, so First() gives that type to the
            ' collection as well as passing the whole list.
            Dim info = CollectDunningInformation(New DunningParameters(Company, Site, Account, Chf, 0, 0), settings.First(), settings, docs)
            Return (info.DunningLevel.Level, info.TotalFee, info.DocumentRequireDunningCount)
        End Function
    End Class

    ''' <summary>One dunning type with two levels (fees 5 and 20 CHF, threshold 0).</summary>
    Private Shared Function Settings() As IEnumerable(Of DunningSettings)
        ' Starts the portal that later opened items belong to, so each test calls Settings before
        ' Invoice.
        LoggedInPortal.Begin()
        LoggedInPortal.Known(Constants.Sales.Objects.Invoice.Guid, InvoiceBoid)
        LoggedInPortal.Known(Constants.Sales.Dimensions.DocumentStatusDebtor.Guid, Debtor)
        LoggedInPortal.Known(Constants.Sales.Dimensions.EditStatusReleased.Guid, Released)
        LoggedInPortal.Registry(Constants.Sales.Registry.RemindOnlyIfDue.Guid, "")
        LoggedInPortal.Rows("FROM terpDunnings", "Dunning_ID, Dunning_FinancialAccount_ID, Dunning_TaxCode_ID, Dunning_NeverDun", 1L, 0L, 0L, False)
        ' Builds the ten description columns Description_Description01 to 10. Each reminder row
        ' below therefore has 4 key values plus 10 texts, 14 in all.
        Dim texts As String = String.Join(", ", Enumerable.Range(1, 10).Select(Function(i) "Description_Description" & i.ToString("00")))
        ' Two reminders of dunning 1, both at 10 days, with orders 1 and 2 giving levels 1 and 2.
        LoggedInPortal.Rows("JOIN terpDescriptions", "SalesReminder_ID, SalesReminder_Dunning_ID, SalesReminder_Days, SalesReminder_Order, " & texts,
                            New Object() {11L, 1L, 10L, 1L, "First reminder", "", "", "", "", "", "", "", "", "",
                                          12L, 1L, 10L, 2L, "Second reminder", "", "", "", "", "", "", "", "", ""})
        ' Reminder 11 costs 5 CHF and reminder 12 costs 20 CHF.
        LoggedInPortal.Rows("FROM terpSalesRemindersFees", "SalesReminderFee_SalesReminder_ID, SalesReminderFee_Amount, SalesReminderFee_Currency_ID", 11L, 5D, Chf, 12L, 20D, Chf)
        LoggedInPortal.Rows("FROM terpDunningsAmounts", "DunningAmount_Dunning_ID, DunningAmount_Currency_ID, DunningAmount_Amount", 1L, Chf, 0D)
        ' Only the column is given and no rows, so no company limits the dunning type.
        LoggedInPortal.Rows("FROM terpDunningsCompanies", "DunningCompany_Dunning_ID")
        Return New DunningSettingsService(LoggedInPortal.Portal()).GetDunningSettings()
    End Function

    Private Shared Function Invoice(id As Long, reminders As Integer, dueDaysAgo As Integer, Optional boid As Long = InvoiceBoid, Optional account As Long = Account) As BusinessItem
        ' Every invoice is 100 CHF. It fell due dueDaysAgo days before today, so a negative value
        ' puts the due date in the future. Its ReminderCount is the level it has already reached.
        Return LoggedInPortal.OpenedItem(boid, id,
            "SalesDocument_Account_ID", account, "SalesDocument_Company_ID", Company, "SalesDocument_CompanySite_ID", Site,
            "SalesDocument_Currency_ID", Chf, "SalesDocument_Status_Dimension_ID", Debtor, "SalesDocument_Edit_Status_Dimension_ID", Released,
            "SalesDocument_DateDue", Date.Today.AddDays(-dueDaysAgo), "SalesDocument_AmountTotal", 100D,
            "SalesDocument_SalesReminder_ID", 0L, "SalesDocument_ReminderCount", reminders, "SalesDocument_Number", CInt(id))
    End Function

    <Fact>
    Public Sub OverdueInvoicesRiseOneLevelAndTheHighestSetsTheNotice()
        Dim s = Settings()
        ' Invoice 3 with -5 falls due five days from today. The fees add up as 5 + 20 = 25, and
        ' the highest level, 2, is the notice's.
        Dim result = New Creator().Collect(s, {Invoice(1, 0, 30), Invoice(2, 1, 30), Invoice(3, 0, -5), Invoice(4, 0, 30, CreditNoteBoid)})
        ' Invoice 1 reaches level 1 (5), invoice 2 level 2 (20); 3 is not due, 4 is no invoice.
        Assert.Equal((2, 25D, 2), result)
    End Sub

    <Fact>
    Public Sub TheLevelStopsAtTheLastAndAnotherAccountsDocumentIsRefused()
        Dim s = Settings()
        ' With 5 reminders already sent, the invoice stays at level 2, the last one, and is
        ' charged only that level's 20.
        Assert.Equal((2, 20D, 1), New Creator().Collect(s, {Invoice(1, 5, 30)}))
        ' Account 501 differs from the parameters' 500, so Collect throws.
        Assert.Throws(Of ArgumentException)(Sub() Call New Creator().Collect(s, {Invoice(1, 0, 30, account:=501)}))
    End Sub
End Class
