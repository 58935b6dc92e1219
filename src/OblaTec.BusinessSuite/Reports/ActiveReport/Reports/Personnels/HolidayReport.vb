' Builds a per-year holiday summary for one employee. Vacation balances and carry-overs come from
' the item budget table, while the detail rows already queried are converted into reported hours
' and days and summed by year. OnAfterGetData reads the date range from the subreport
' restrictions, calls GetVacationBalances, builds the yearly totals, and asks
' CalculateYearInterval for the first and last year holding any data. It then replaces TableDetail
' with a new table holding one row per year. Both helper functions are overridable, so a subclass
' can change where balances come from or how the year span is chosen.
Imports OblaTec.BW2Browser
Imports System.Collections.Generic
Imports System.Linq
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.Business.Common
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports

Namespace Reports.ActiveReport.Reports.Personnels
Public Class HolidayReport
    Inherits DataBinder

#Region " INNER CLASS "

    ''' <summary>
    ''' Balance figures for one year, taken from one budget row. Balance plus CarryOver is the
    ''' year's entitlement, and the issued days are subtracted from it.
    ''' </summary>
    Protected Class VacationBalanceData
        Public Year As Integer
        Public Balance As Decimal
        Public CarryOver As Decimal

        Public Sub New(ByVal year As Integer, ByVal balance As Decimal, _
            ByVal carryOver As Decimal)
            Me.Year = year
            Me.Balance = balance
            Me.CarryOver = carryOver
        End Sub
    End Class

    ''' <summary>
    ''' Running totals for one calendar year of service rows. The constructor starts Hours and Days
    ''' at zero so the loop in OnAfterGetData can add to them straight away.
    ''' </summary>
    Protected Class ReportedHolidaysData
        Public Year As Integer
        Public Hours As Decimal
        Public Days As Decimal

        Public Sub New(ByVal year As Integer)
            Me.Year = year
            Me.Hours = 0
            Me.Days = 0
        End Sub
    End Class

#End Region

#Region " OVERRIDES "

    ''' <summary>
    ''' Runs after the detail query, whose rows are service entries with Service_Date and
    ''' QuantityIssued. On a normal exit TableDetail is a new yearly table. On either early exit the
    ''' queried table stays as it is.
    ''' </summary>
    Protected Overrides Sub OnAfterGetData()

        ' SubQueryPropValue is the employee ID the subreport runs for. It drives both the budget
        ' query and the absence converter.
        Dim PersonnelID As Long = ReportEngine.SubReportProperties.SubQueryPropValue
        Dim Restrictions As Hashtable = ReportEngine.SubReportProperties.Restrictions
        Dim ReportDateFrom, ReportDateUntil As DateTime
        ' A missing restriction leaves its date at the default value. The checks below replace
        ' that value with the first or last day of the current year, so with no DateUntil the
        ' range ends on 31 December of this year.
        If Not Restrictions Is Nothing AndAlso Restrictions.Count > 0 Then
            If Restrictions.ContainsKey("DateFrom") Then
                ReportDateFrom = CDate(Restrictions("DateFrom"))
            End If
            If Restrictions.ContainsKey("DateUntil") Then
                ReportDateUntil = CDate(Restrictions("DateUntil"))
            End If
        End If
        If ReportDateFrom = Nothing Then ReportDateFrom = New DateTime(DateTime.Now.Year, 1, 1)
        If ReportDateUntil = Nothing Then ReportDateUntil = New DateTime(DateTime.Now.Year, 12, 31)


        'get the vacation balance from the item budget table
        Dim HistHolidayData As Dictionary(Of Integer, VacationBalanceData) = _
            Me.GetVacationBalances(PersonnelID, ReportDateFrom, ReportDateUntil)

        'load the consolidated table ecart/year
        If TableDetail.RowCount = 0 AndAlso HistHolidayData.Count = 0 Then Exit Sub
        ' Reached only when there is a detail row or a balance row. This means at least one of the
        ' two dictionaries later passed to CalculateYearInterval is non-empty.
        Dim ConsolidatedData As Dictionary(Of Integer, ReportedHolidaysData) = _
            New Dictionary(Of Integer, ReportedHolidaysData)
        Dim converter As IEmployeeAbsenceTimeConverter = ContainerFactory.GetItem(Of IEmployeeAbsenceTimeConverter)()
        ' The time part of ReportDateUntil is dropped and one day is added, so the end bound is
        ' midnight after the last report day.
        converter.Init(PersonnelID, ReportDateFrom.Date, ReportDateUntil.Date.AddDays(1))
        For iRow As Integer = 0 To TableDetail.RowCount - 1
            ' The time of day is dropped. Only the year is used for grouping, but the date itself
            ' is passed to the converter together with the quantity.
            Dim service_Date As DateTime = CDate(TableDetail.GetValue(iRow, "Service_Date")).Date
            Dim service_qty As Decimal = TableDetail.GetValue(iRow, "QuantityIssued")
            Dim service_Year As Integer = service_Date.Year
            Dim serviceYearData As ReportedHolidaysData = Nothing
            ' The first row of a year creates its accumulator and later rows of that year reuse
            ' it, so each year appears once in ConsolidatedData.
            If ConsolidatedData.ContainsKey(service_Year) Then
                serviceYearData = ConsolidatedData(service_Year)
            Else
                serviceYearData = New ReportedHolidaysData(service_Year)
                ConsolidatedData.Add(service_Year, serviceYearData)
            End If
            ' Each row's QuantityIssued is turned into both hours and days and added to the year's
            ' totals. For example, three rows in one year each converted to 8 hours and 1 day give
            ' Hours 24 and Days 3.
            serviceYearData.Hours += converter.GetReportedHours(service_Date, service_qty)
            serviceYearData.Days += converter.GetReportedDays(service_Date, service_qty)
        Next

        'Now, we have some idea of the yearly data recorded.
        '--------------------------------------------------------------------------------------------
        'In the new detail table we will record all the portion of data
        '- Item budget data including -> Balance, Carry Over
        '- Consolidated table data
        '--------------------------------------------------------------------------------------------
        Dim NewTableDetail As New Tools.Table
        ' This table replaces the queried one at the end, so the report layout binds to these
        ' columns.
        NewTableDetail.Columns.Add("Service_Date_Year", DataTypeEnum.tInteger)
        NewTableDetail.Columns.Add("QuantityIssued", DataTypeEnum.tDecimal)
        NewTableDetail.Columns.Add("HolidayBalance", DataTypeEnum.tDecimal)
        NewTableDetail.Columns.Add("HolidayCarryOver", DataTypeEnum.tDecimal)
        NewTableDetail.Columns.Add("HolidaysTotal", DataTypeEnum.tDecimal)
        NewTableDetail.Columns.Add("HolidaysRemaining", DataTypeEnum.tDecimal)
        NewTableDetail.Columns.Add("HoursPerDay", DataTypeEnum.tDecimal)
        NewTableDetail.Columns.Add("DaysIssued", DataTypeEnum.tDecimal)

        Dim yearFrom, yearUntil As Integer
        ' Gives the span from the smallest to the largest year found in either dictionary.
        Dim tYear As Tuple(Of Integer, Integer) = Me.CalculateYearInterval(HistHolidayData, ConsolidatedData)
        yearFrom = tYear.Item1
        yearUntil = tYear.Item2

        ' A zero bound ends the method before the swap, leaving the queried TableDetail as the
        ' report data.
        If yearFrom = 0 OrElse yearUntil = 0 Then Exit Sub

        Dim yearData As ReportedHolidaysData
        Dim yearBalanceData As VacationBalanceData
        ' Years inside the span that have neither a balance nor reported holidays get no row, so
        ' the result can have gaps between years.
        For y As Integer = yearFrom To yearUntil
            yearData = Nothing
            yearBalanceData = Nothing
            If HistHolidayData.ContainsKey(y) Then yearBalanceData = HistHolidayData(y)
            If ConsolidatedData.ContainsKey(y) Then yearData = ConsolidatedData(y)
            If Not yearBalanceData Is Nothing OrElse Not yearData Is Nothing Then 'if there is something to add in the new table

                ' A missing source counts as zero. A year with only budget data shows nothing
                ' issued, and a year with only issued rows can end with a negative remainder.
                Dim tbBalance As Decimal = 0
                Dim tbCarryOver As Decimal = 0
                Dim tbReportedHours As Decimal = 0
                Dim tbmissholiday As Decimal = 0
                Dim tbTotalHours As Decimal = 0
                Dim tbQtyIssued As Decimal = 0
                'load the qty issued
                If Not yearData Is Nothing Then
                    tbReportedHours = yearData.Hours

                    tbQtyIssued = yearData.Days
                End If
                'calculate
                If Not yearBalanceData Is Nothing Then
                    tbBalance = yearBalanceData.Balance
                    tbCarryOver = yearBalanceData.CarryOver
                End If
                'load the qty total
                tbmissholiday = Math.Round(tbBalance + tbCarryOver - tbQtyIssued, 2)

                ' Remaining is balance plus carry-over minus issued days, and Total is balance
                ' plus carry-over, each rounded to two decimals. For example, balance 25,
                ' carry-over 3 and 10.5 days issued give Total 28 and Remaining 17.5.
                tbTotalHours = Math.Round(tbBalance + tbCarryOver, 2)

                'load the line within the table
                NewTableDetail.Rows.Add(1)
                ' Index of the row just appended.
                Dim inewrow As Integer = NewTableDetail.RowCount - 1
                ' Where quantity issued = hour and year be found from data debut
                NewTableDetail.SetValue(inewrow, "Service_Date_Year", y)
                ' QuantityIssued holds the converted hours while DaysIssued holds the converted
                ' days. HolidaysRemaining was computed from the days, not from this column.
                NewTableDetail.SetValue(inewrow, "QuantityIssued", tbReportedHours)
                NewTableDetail.SetValue(inewrow, "HolidayBalance", tbBalance)
                NewTableDetail.SetValue(inewrow, "HolidayCarryOver", tbCarryOver)
                NewTableDetail.SetValue(inewrow, "HolidaysTotal", tbTotalHours)
                NewTableDetail.SetValue(inewrow, "HolidaysRemaining", tbmissholiday)
                NewTableDetail.SetValue(inewrow, "DaysIssued", tbQtyIssued)
            End If
        Next

        ' The yearly table replaces the queried detail table, so the report prints one line per
        ' year instead of one per service entry.
        TableDetail = NewTableDetail

        'sort the final table
        Me.TableDetail.SortIndexes.Clear()
        ' Years are compared as text, which orders four-digit years the same way as numbers.
        Me.TableDetail.SortIndexes.Add("Service_Date_Year", False, Tools.SortAsDataTypes.asString)
        Me.TableDetail.SortIndexes.Sort()

    End Sub

#End Region

#Region " METHODS "

    ''' <summary>
    ''' Reads the per-year balance rows for the employee from terpItemsBudgets. The rows are limited
    ''' to the budget object whose ID is looked up from a fixed GUID and to the calendar years
    ''' touched by the report range. Budget01 becomes the balance and Budget02 the carry-over.
    ''' </summary>
    Protected Overridable Function GetVacationBalances(ByVal personnelId As Long, ByVal ReportDateFrom As DateTime, ByVal ReportDateUntil As DateTime) As Dictionary(Of Integer, VacationBalanceData)

        Dim BOID As Long = ReportEngine.Portal.GetItemIDbyGUID("ab09a12a-19ba-4c90-a0d3-67a1a690a88c")
        Dim sqlqueryDicofHolidayData As String = _
            "SELECT ItemBudget_Year As HistHolidayYear, " & _
            "ItemBudget_Budget01 As HistHolidayBalance, " & _
            "ItemBudget_Budget02 as HistHolidayCarryOver " & _
            "FROM terpItemsBudgets " & _
            "WHERE ItemBudget_Item_ID = " & personnelId & _
            " AND ItemBudget_BOID = " & BOID & _
            " AND ItemBudget_Year >= " & ReportDateFrom.Year & _
            " AND ItemBudget_Year <= " & ReportDateUntil.Year & _
            " ORDER BY ItemBudget_Year"

        Dim HistHolidayVacationTable As Tools.Table = Me.ReportEngine.Portal.GetTable(sqlqueryDicofHolidayData)
        Dim HistHolidayData As New Dictionary(Of Integer, VacationBalanceData)
        ' The rows are keyed by year. Dictionary.Add raises an exception if two rows share a year,
        ' instead of merging them.
        For iRow As Integer = 0 To HistHolidayVacationTable.RowCount - 1
            Dim year As Integer = HistHolidayVacationTable.GetValue(iRow, "HistHolidayYear")
            Dim HistHolidayDataRow As New VacationBalanceData( _
                year, _
                HistHolidayVacationTable.GetValue(iRow, "HistHolidayBalance"), _
                HistHolidayVacationTable.GetValue(iRow, "HistHolidayCarryOver"))
            HistHolidayData.Add(year, HistHolidayDataRow)
        Next

        'use build HistHolidayData table
        Return HistHolidayData

    End Function

    ''' <summary>
    ''' Returns (from, until) as the smallest and largest year present in either dictionary. If
    ''' balances cover years Y to Y+1 and reported holidays cover Y+1 to Y+3, the result is (Y,
    ''' Y+3). When only one dictionary has entries, its own bounds are used; OnAfterGetData never
    ''' calls this with both empty.
    ''' </summary>
    Protected Overridable Function CalculateYearInterval(ByVal vacationBalances As Dictionary(Of Integer, VacationBalanceData), _
           ByVal consolidatedData As Dictionary(Of Integer, ReportedHolidaysData)) As Tuple(Of Integer, Integer)
        Dim yearFrom, yearUntil As Integer
        yearFrom = 0
        yearUntil = 0
        If consolidatedData.Count > 0 AndAlso vacationBalances.Count > 0 Then
            yearFrom = Math.Min(vacationBalances.Keys.Min, consolidatedData.Keys.Min)
            yearUntil = Math.Max(vacationBalances.Keys.Max, consolidatedData.Keys.Max)
        ElseIf consolidatedData.Count = 0 Then
            yearFrom = vacationBalances.Keys.Min
            yearUntil = vacationBalances.Keys.Max
        ElseIf vacationBalances.Count = 0 Then
            yearFrom = consolidatedData.Keys.Min
            yearUntil = consolidatedData.Keys.Max
        End If

        Return New Tuple(Of Integer, Integer)(yearFrom, yearUntil)
    End Function


#End Region


End Class
End Namespace
