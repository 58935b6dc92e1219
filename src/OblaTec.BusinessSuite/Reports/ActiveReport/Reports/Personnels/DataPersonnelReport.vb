Imports OblaTec.BW2Browser
Imports System.Collections.Generic
Imports System.Linq
Imports OblaTec.Win32.NativeMethods
Imports OblaTec.BW2Global
Imports Nortavex.Business.Common
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports
Imports Nortavex.Business.ResourceDisposition

Namespace Reports.ActiveReport.Reports.Personnels
Public Class DataPersonnelReport
    Inherits DataBinder

#Region " ON AFTER ADD DATA FIELDS "

    ''' <summary>
    ''' Registers the three computed fields. Their columns are created and filled only in
    ''' OnAfterGetData.
    ''' </summary>
    Protected Overrides Sub OnAfterAddDataFields()
        MyBase.OnAfterAddDataFields()
        AddDataField(DataBinder.SQLType.Detail, "Service_Plan_Hours", "", Nothing)
        AddDataField(DataBinder.SQLType.Detail, "Service_Date_Month_Medium", "", Nothing)
        AddDataField(DataBinder.SQLType.Detail, "Service_Actual_Target_Diff", "", Nothing)

    End Sub

#End Region

#Region " ON DATA QUERIED "

    Protected Overrides Sub OnAfterGetData()

        ' With no service rows, the computed columns are never added and no empty months are
        ' generated.
        If TableDetail.RowCount = 0 Then Exit Sub

        'get the starting/end date of the report
        Dim PersonnelID As Long = ReportEngine.SubReportProperties.SubQueryPropValue
        Dim Restrictions As Hashtable = ReportEngine.SubReportProperties.Restrictions
        Dim ReportDateFrom, ReportDateUntil As DateTime
        If Restrictions IsNot Nothing AndAlso Restrictions.Count > 0 Then
            If Restrictions.ContainsKey("DateFrom") Then
                ReportDateFrom = Restrictions("DateFrom")
            End If
            If Restrictions.ContainsKey("DateUntil") Then
                ReportDateUntil = Restrictions("DateUntil")
            End If
        End If
        ' A missing restriction leaves the DateTime default in place, so that bound falls back to
        ' the current calendar year.
        If ReportDateFrom = Nothing Then ReportDateFrom = New DateTime(DateTime.Now.Year, 1, 1)
        If ReportDateUntil = Nothing Then ReportDateUntil = New DateTime(DateTime.Now.Year, 12, 31)

        'add new columns
        TableDetail.Columns.Add("Service_Plan_Hours", DataTypeEnum.tDecimal)
        TableDetail.Columns.Add("Service_Date_Month_Medium", DataTypeEnum.tString)
        TableDetail.Columns.Add("Service_Actual_Target_Diff", DataTypeEnum.tDecimal)

        'get a emp workload instance
        Dim EmpWL As IEmployeeWorkload = EmployeeDispositionFactory.WorkloadInstance
        ' The end passed is the day after ReportDateUntil, which is the same end the last month
        ' window below uses.
        EmpWL.Load(ReportDateFrom, ReportDateUntil.AddDays(1), New Long() {PersonnelID})

        'get the total time by month for the emp workload instance created above
        Dim tsMonthFrom As DateTime = New DateTime(ReportDateFrom.Year, ReportDateFrom.Month, 1)
        Dim tiDic As New Dictionary(Of String, Decimal)
        While tsMonthFrom <= ReportDateUntil
            Dim key As String = tsMonthFrom.Year & Format(tsMonthFrom.Month, "00")
            Dim tsMonthTo As DateTime = tsMonthFrom.AddMonths(1)
            If tsMonthTo > ReportDateUntil Then tsMonthTo = ReportDateUntil.AddDays(1).Date
            Dim tiDuration As TimeSpan = EmpWL.GetTotalWorkTime(tsMonthFrom, tsMonthTo, PersonnelID, False)
            tiDic.Add(key, tiDuration.TotalHours)

            tsMonthFrom = tsMonthFrom.AddMonths(1)
        End While

        'populate the new and existing col for the detail table
        For iRow As Integer = 0 To TableDetail.RowCount - 1

            'populate the existing data
            Dim yearGroupBy As String = TableDetail.GetValue(iRow, "Service_Date_YearMonth")
            Dim Service_Date_Month As Integer = TableDetail.GetValue(iRow, "Service_Date_Month")
            Dim service_Plan_Hours As Decimal = 0
            ' A month with no workload window gets 0 plan hours.
            If tiDic.ContainsKey(yearGroupBy) Then
                service_Plan_Hours = tiDic(yearGroupBy)
            End If

            'populate the plan hour col
            TableDetail.SetValue(iRow, "Service_Plan_Hours", service_Plan_Hours)
            ' Year 2000 only serves to build a date. The month name comes out in the report
            ' language, and a month outside 1-12 throws.
            TableDetail.SetValue(iRow, "Service_Date_Month_Medium", New Date(2000, Service_Date_Month, 1).ToString("MMMM", ReportEngine.GetLanguageCulture))

            'populate the difference col where difference = actual hours - plan hours
            Dim actual_hours As Decimal = TableDetail.GetValue(iRow, "Service_SUM_Quantity")
            TableDetail.SetValue(iRow, "Service_Actual_Target_Diff", actual_hours - service_Plan_Hours)
        Next


        'Create a brand new row for the time pool data non existing on the report
        '+ populate this new row with the plan hours 
        '+ populate the difference with the plan hours
        'Need to add the len of the table with the time pool hours
        Dim tsCurrent As DateTime = New DateTime(ReportDateFrom.Year, ReportDateFrom.Month, 1)
        Dim keyCurrent As String
        ' The loop steps one month at a time from the first day of ReportDateFrom's month, and it
        ' always runs at least once.
        Do
            keyCurrent = tsCurrent.Year & Format(tsCurrent.Month, "00")
            Dim ret As Integer = TableDetail.GetRowIndex(keyCurrent, "Service_Date_YearMonth")
            ' A month with no service row gets a row of its own. Nothing was booked, so its
            ' difference is minus the plan hours.
            If ret < 0 Then

                ret = TableDetail.RowCount
                TableDetail.Rows.Add(1)

                TableDetail.SetValue(ret, "Service_Date_Year", tsCurrent.Year)

                Dim service_Plan_Hours As Decimal = 0
                If tiDic.ContainsKey(keyCurrent) Then
                    service_Plan_Hours = tiDic(keyCurrent)
                End If
                TableDetail.SetValue(ret, "Service_Plan_Hours", service_Plan_Hours)
                TableDetail.SetValue(ret, "Service_Date_YearMonth", keyCurrent)
                TableDetail.SetValue(ret, "Service_Date_Month_Medium", New Date(2000, tsCurrent.Month, 1).ToString("MMMM", ReportEngine.GetLanguageCulture))
                TableDetail.SetValue(ret, "Service_Actual_Target_Diff", -service_Plan_Hours)
            End If

            tsCurrent = tsCurrent.AddMonths(1)
        Loop While tsCurrent <= ReportDateUntil

        'sort the table, so the new column are all group together
        TableDetail.SortIndexes.Clear()
        ' Added rows sit at the end of the table. Sorting the "yyyyMM" keys as strings puts every
        ' month in calendar order.
        TableDetail.SortIndexes.Add("Service_Date_YearMonth", False, Tools.SortAsDataTypes.asString)
        TableDetail.SortIndexes.Sort()

    End Sub

#End Region

End Class
End Namespace
