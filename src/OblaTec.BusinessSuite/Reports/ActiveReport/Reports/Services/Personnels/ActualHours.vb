' Personnel hours reports that compare target (Soll) hours with actual (Ist) hours. HoursBase
' provides a shared hours-per-day figure, a difference setter that colors negative results red,
' and a count of Monday-to-Friday days in the month of the last fetched detail row. HoursByYear
' adds empty rows for missing months in each year and sets each month's target to countable days
' times HoursADay. It adds these targets into m_SollSum, which is reset at GroupHeader2 and
' printed at GroupFooter2, so the sum is right only when GroupHeader2 is formatted before its
' GroupHeader3 sections and GroupFooter2 after them. ActualWeekHours fills in the missing weekdays
' and gives Monday to Friday a target of HoursADay.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools

Namespace Reports.ActiveReport.Reports.Services.Personnels
Public MustInherit Class HoursBase
    Inherits ReportBase

    ''' <summary>
    ''' Shared and writable, so a change applies to every instance of every hours report.
    ''' </summary>
    Public Shared HoursADay As Decimal = 8.5D

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

    ''' <summary>
    ''' Sets the Difference between Ist and Soll
    ''' </summary>
    ''' <param name="ControlDifference">Control where the Difference is set</param>
    ''' <param name="Soll">Soll value</param>
    ''' <param name="Ist">Ist value</param>
    Protected Sub SetDifference(ByVal ControlDifference As ARControls.ARControl, ByVal Soll As Decimal, ByVal Ist As Decimal)
        ' The difference is Ist minus Soll. For example, Soll 8.5 and Ist 7 give -1.5, which is
        ' shown in red; zero or more is shown in black.
        ControlDifference.Value = Ist - Soll
        If CDec(ControlDifference.Value) < 0 Then
            ControlDifference.ForeColor = System.Drawing.Color.Red
        Else
            ControlDifference.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Reads the row before TableDetailRowIndex, which is the row last fetched, and returns the
    ''' number of days in its month that fall on Monday to Friday. It returns 0 when no row has been
    ''' fetched. For example, a 31-day month that starts on a Monday has 8 weekend days, giving 23.
    ''' Public holidays are not subtracted.
    ''' </summary>
    Protected Function GetCountableDaysInMonth() As Object
        Dim res As Object
        If Me.TableDetailRowIndex - 1 >= 0 Then
            Dim Month As Int32 = TableDetail.GetValue(Me.TableDetailRowIndex - 1, "Month")
            Dim Year As Int32 = TableDetail.GetValue(Me.TableDetailRowIndex - 1, "Year")
            Dim DaysToSubstract As Int32 = DateTime.DaysInMonth(Year, Month)

            For day As Int32 = 1 To DateTime.DaysInMonth(Year, Month)
                Dim d As New Date(Year, Month, day)
                If d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday Then
                    DaysToSubstract -= 1
                End If
            Next
            res = DaysToSubstract
        Else
            res = 0
        End If

        Return res
    End Function

End Class

Public Class HoursByYear
    Inherits HoursBase

    ''' <summary>
    ''' Maps each month code to its caption in the user's language.
    ''' </summary>
    Private m_Months As New Hashtable
    ''' <summary>
    ''' Summed service quantity per calendar year, read by GetHolidayIst.
    ''' </summary>
    Private m_tbHolidayIsts As Table
    ''' <summary>
    ''' Running total of monthly targets within the current GroupHeader2 group.
    ''' </summary>
    Private m_SollSum As Decimal = 0

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)

        ' The caption column is chosen by appending the user's current language to its name.
        ' Dimension codes must convert to integers, and a duplicate code makes Hashtable.Add
        ' throw.
        Dim sql As String = "SELECT Dimension_Code, Caption_Caption" & Me.ReportEngine.Portal.User.CurrentLanguage & " FROM terpDimensions "
        sql &= "INNER JOIN terpCaptions ON Dimension_ID = Caption_ID "
        sql &= "WHERE Dimension_BOID = " & Me.ReportEngine.Portal.GetItemIDbyGUID("0940335a-5afa-4925-b847-5a49efbe280a")
        Dim t As Table = Me.ReportEngine.Portal.GetTable(sql)

        For row As Int32 = 0 To t.RowCount - 1
            m_Months.Add(CInt(t.GetValue(row, 0)), CStr(t.GetValue(row, 1)))
        Next

        ' Sums Service_Quantity per calendar year for this personnel and for one product found by
        ' its GUID.
        sql = "SELECT SUM(Service_Quantity) AS Ist, DATEPART(YEAR, Service_DateStart) AS Year "
        sql &= "FROM terpServices "
        sql &= "WHERE Service_Personnel_ID = " & R.BusinessItem.ID & " "
        sql &= "AND Service_Product_ID = " & R.Portal.GetItemIDbyGUID("0d6a3ec6-478d-4e5d-b432-1a2e8b077437") & " "
        sql &= "GROUP BY DATEPART(YEAR, Service_DateStart) "
        m_tbHolidayIsts = R.Portal.GetTable(sql)

    End Sub

    Protected Overrides Sub OnReportStart()
        MyBase.OnReportStart()

        ' With no data, one row is added for each known month code, all dated to the current year
        ' and with no quantities.
        If TableDetail.RowCount <= 0 Then
            Dim iter As System.Collections.IEnumerator = Me.m_Months.Keys.GetEnumerator
            While iter.MoveNext
                Dim month As Int32 = CInt(iter.Current)
                If TableDetail.GetRowIndex(month, "Month") < 0 Then
                    TableDetail.Rows.Add(1)
                    TableDetail.SetValue(TableDetail.RowCount - 1, "Month", month)
                    TableDetail.SetValue(TableDetail.RowCount - 1, "Year", DatePart(DateInterval.Year, Now))
                End If
            End While
        Else
            ' With data, the distinct years are collected first. Then, for each year, the month
            ' codes that have no row yet receive an empty row. For example, a year with rows only
            ' for months 1 and 3, out of 12 codes, gains 10 rows.
            Dim Years As New ArrayList
            For row As Int32 = 0 To TableDetail.RowCount - 1
                Dim year As Int32 = TableDetail.GetValue(row, "Year")
                If Years.Contains(year) = False Then Years.Add(year)
            Next

            Dim ColYearIndex As Int32 = TableDetail.Columns.Column("Year").Index
            For y As Int32 = 0 To Years.Count - 1
                Dim year As Int32 = CInt(Years.Item(y))
                Dim NotFoundMonth As New ArrayList

                ' The month lookup runs while the year filter is set. The filter is cleared again
                ' before any rows are added.
                TableDetail.Filters.Add(ColYearIndex, FilterOperator.equal, year)
                TableDetail.Filters.Filter()

                Dim iter As System.Collections.IEnumerator = Me.m_Months.Keys.GetEnumerator
                While iter.MoveNext
                    Dim month As Int32 = CInt(iter.Current)
                    If TableDetail.GetRowIndex(month, "Month") < 0 Then
                        NotFoundMonth.Add(month)
                    End If
                End While
                TableDetail.Filters.Clear()
                TableDetail.Filters.Filter()

                For m As Int32 = 0 To NotFoundMonth.Count - 1
                    TableDetail.Rows.Add(1)
                    TableDetail.SetValue(TableDetail.RowCount - 1, "Month", CInt(NotFoundMonth.Item(m)))
                    TableDetail.SetValue(TableDetail.RowCount - 1, "Year", year)
                Next
            Next
        End If

        ' New rows are appended at the end of the table, so it is sorted afterwards.
        SortTableDetail()

    End Sub

    ''' <summary>
    ''' Replaces the month number in Detail.Month with its caption. A code that is missing from the
    ''' map keeps its number.
    ''' </summary>
    Protected Overrides Sub OnFetchData(ByRef EOF As Boolean)
        MyBase.OnFetchData(EOF)
        If EOF = False AndAlso Me.TableDetailRowIndex - 1 >= 0 Then
            Dim Month As Int32 = TableDetail.GetValue(Me.TableDetailRowIndex - 1, Me.GetTableDetailColumnIndex("Detail.Month"))
            If Me.m_Months.ContainsKey(Month) Then
                Me.SetFieldValue("Detail.Month", m_Months(Month))
            End If
        End If
    End Sub

    Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
        MyBase.OnFormat(Section)

        If String.Compare(Section.Name, "GroupHeader3", True) = 0 Then
            ' The month's target is countable days times hours per day, for example 23 × 8.5 =
            ' 195.5.
            Dim soll As Decimal = GetCountableDaysInMonth() * HoursBase.HoursADay
            m_SollSum += soll

            Section.Controls("Soll").Value() = soll
            SetDifference(Section.Controls("Difference"), soll, CDec(Section.Controls("Quantity").Value))
        ElseIf String.Compare(Section.Name, "GroupHeader2", True) = 0 Then
            ' Restarts the target sum at each GroupHeader2.
            m_SollSum = 0

            ' The Ist value comes from the yearly sums; the Soll value is whatever the HolidaySoll
            ' control already holds.
            Section.Controls("HolidayIst").Value() = GetHolidayIst()
            SetDifference(Section.Controls("HolidayDifference"), CDec(Section.Controls("HolidaySoll").Value), CDec(Section.Controls("HolidayIst").Value))

        ElseIf String.Compare(Section.Name, "GroupFooter2", True) = 0 Then
            ' Shows the sum of the monthly targets added since the last GroupHeader2.
            Section.Controls("SumSoll").Value() = m_SollSum
            SetDifference(Section.Controls("SumDifference"), m_SollSum, CDec(Section.Controls("SumIst").Value))
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when no row has been fetched, when there are no yearly sums or no Year column, or
    ''' when the current row's year has no sum.
    ''' </summary>
    Private Function GetHolidayIst() As Decimal
        If Me.TableDetailRowIndex - 1 >= 0 AndAlso Me.m_tbHolidayIsts.RowCount > 0 AndAlso Me.m_tbHolidayIsts.Columns.Exists("Year") Then
            Dim i As Int32 = Me.m_tbHolidayIsts.GetRowIndex(Me.TableDetail.GetValue(Me.TableDetailRowIndex - 1, "Year"), "Year")
            If i >= 0 AndAlso i < Me.m_tbHolidayIsts.RowCount Then
                Return CDec(Me.m_tbHolidayIsts.GetValue(i, "Ist"))
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

End Class


Public Class ActualWeekHours
    Inherits HoursBase

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

    Protected Overrides Sub OnReportStart()
        MyBase.OnReportStart()

        ' Takes the first row as the earliest date and the last row as the latest, so the rows
        ' must already be in date order.
        If TableDetail.RowCount > 0 Then
            ' Add every Weekday before and after
            Dim MinDate As Date = CDate(TableDetail.GetValue(0, "Date"))
            Dim MaxDate As Date = CDate(TableDetail.GetValue(TableDetail.RowCount - 1, "Date"))
            ' With Monday as the first day, weekdays run from 1 (Monday) to 7 (Sunday).
            Dim MinDayOfWeek As Int32 = DatePart(DateInterval.Weekday, MinDate, FirstDayOfWeek.Monday, FirstWeekOfYear.System)
            Dim MaxDayOfWeek As Int32 = DatePart(DateInterval.Weekday, MaxDate, FirstDayOfWeek.Monday, FirstWeekOfYear.System)

            ' Every Weekday Before
            For dow As Int32 = 1 To MinDayOfWeek - 1
                ' For example, data from Wednesday (3) to Thursday (4) adds Monday and Tuesday
                ' here, then Friday to Sunday in the next loop.
                Me.AddDate(dow)
            Next

            ' Every Weekday after
            For dow As Int32 = MaxDayOfWeek + 1 To 7
                Me.AddDate(dow)
            Next

            ' Every Weekday Between
            Dim d As Date = MinDate
            ' Steps one day at a time from the first date and adds a row for each weekday whose
            ' date has no row yet.
            For dow As Int32 = MinDayOfWeek + 1 To MaxDayOfWeek - 1
                d = d.AddDays(1)
                Dim index As Int32 = TableDetail.GetRowIndex(d, "Date")
                If index < 0 OrElse index >= TableDetail.RowCount Then
                    Me.AddDate(dow)
                End If
            Next
        Else
            ' Add all Days of Week
            For dow As Int32 = 1 To 7
                Me.AddDate(dow)
            Next

        End If

        ' The added rows sit at the end of the table, so it is sorted afterwards.
        SortTableDetail()

    End Sub

    Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
        MyBase.OnFormat(Section)

        If String.Compare(Section.Name, "GroupHeader3", True) = 0 Then
            ' GroupHeader3 shows the difference for one row; GroupFooter4 shows the difference
            ' between the summed values.
            SetDifference(Section.Controls("Difference"), CDec(Section.Controls("Soll").Value), CDec(Section.Controls("Quantity").Value))
        ElseIf String.Compare(Section.Name, "GroupFooter4", True) = 0 Then
            SetDifference(Section.Controls("SumDifference"), CDec(Section.Controls("SumSoll").Value), CDec(Section.Controls("SumIst").Value))
        End If
    End Sub

    Private Sub AddDate(ByVal WeekdayIndex As Int32)
        ' Places the weekday in the week of Now, counted from Monday, and keeps the time of Now.
        ' For example, on a Wednesday, index 1 gives the Monday two days earlier.
        Dim d As Date = DateAdd(DateInterval.Day, WeekdayIndex - DatePart(DateInterval.Weekday, Now, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1), Now)
        TableDetail.Rows.Add(1)
        TableDetail.SetValue(TableDetail.RowCount - 1, "Date", d)
        ' Only Monday to Friday (weekday below 6) get HoursADay as target; Saturday and Sunday
        ' rows are left without a Soll value.
        If DatePart(DateInterval.Weekday, d, FirstDayOfWeek.Monday, FirstWeekOfYear.System) < 6 Then
            TableDetail.SetValue(TableDetail.RowCount - 1, "Soll", HoursBase.HoursADay)
        End If
    End Sub

End Class
End Namespace
