Imports OblaTec.BusinessSuite.Financials
Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' An account's balance up to a date, as an accounting entry reads it: the posted items from the
''' start of the accounting period in effect at that date.
''' </summary>
Public Class FinancialAccountBalanceTests

    ''' <summary>Exposes the balance an accounting entry reads (company 10, account 500).</summary>
    Private Class Entry
        Inherits FinancialsBase
        Function Balance(dateTo As Date) As Decimal
            Return GetFinancialAccountBalance(10, 500, 0, 0, "0", dateTo, "FAC")
        End Function
    End Class

    <Fact>
    Public Sub ABalanceInAnEarlierPeriodStartsAtThatPeriod()
        LoggedInPortal.Begin()
        LoggedInPortal.Known("e35e0fb9-e48e-459d-8bf9-e26080229e18", 90)
        LoggedInPortal.Known("430af064-8fd8-41da-8d73-d327af625986", 91)
        Dim dateTo As Date = #6/30/2025#
        ' Period documents of 1.1.2025 and 1.1.2026; the one in effect on 30.6.2025 is the first.
        LoggedInPortal.Rows("SELECT MAX(FinancialDocument_Date)", "PeriodStart", #1/1/2026#)
        LoggedInPortal.Rows(" AND FinancialDocument_Date <=" & BusinessProperty.GetTimeStamp(dateTo, DateFormat.ShortDate), "PeriodStart", #1/1/2025#)
        LoggedInPortal.Rows("FinancialDocument_Date >=" & BusinessProperty.GetTimeStamp(#1/1/2025#, DateFormat.ShortDate), "Balance", 250D)
        Dim item = CType(LoggedInPortal.OpenedItem(GetType(Entry), 1, 0), Entry)
        Assert.Equal(250D, item.Balance(dateTo))
    End Sub
End Class
