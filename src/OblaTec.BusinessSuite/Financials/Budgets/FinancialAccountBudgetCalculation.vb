' Sums the items of one financial account budget per financial account, and splits each account's
' twelve monthly sums into three figures. FinancialAccountBudgetCalculationData carries the budget
' ID, the three dates and the five dimension IDs into GetBudgetsForFinancialAccounts. That
' function runs one grouped query and builds one FinancialAccountBudgetCalculation per returned
' account. The three figures are the months between DateFrom and DateTo, all twelve months, and
' the months after DateTo up to DatePeriodTo's month. The result is keyed by account ID, and its
' setters are private, so only this function fills the figures.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.DB
Imports OblaTec.BW2Browser.Tools

Namespace Financials.Budgets
    Public Class FinancialAccountBudgetCalculation
        ''' <summary>
        ''' Returns FinancialAccountID as index of Dictionary
        ''' </summary>
        ''' <param name="data"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetBudgetsForFinancialAccounts(ByVal data As FinancialAccountBudgetCalculationData) As Dictionary(Of Long, FinancialAccountBudgetCalculation)
            ' The query groups by account ID, so each row carries a distinct key and Add does not
            ' meet a duplicate.
            Dim result As New Dictionary(Of Long, FinancialAccountBudgetCalculation)

            ' Only the date part is kept, so the time of day cannot affect the month comparisons
            ' below.
            Dim dateFrom As Date = data.DateFrom.Date
            Dim dateTo As Date = data.DateTo.Date
            Dim datePeriodTo As Date = data.DatePeriodTo.Date


            ' The month sums are aliased BudgetMonth01 to BudgetMonth12, so the loops can rebuild
            ' each column name from the month number with ToString("00").
            Dim sql As String = "SELECT FinancialAccountBudgetItem_FinancialAccount_ID, SUM(FinancialAccountBudgetItem_AmountTotalCC) AS BudgetTotal, " _
                                & "SUM(FinancialAccountBudgetItem_AmountJanCC) AS BudgetMonth01, " _
                                & "SUM(FinancialAccountBudgetItem_AmountFebCC) AS BudgetMonth02, " _
                                & "SUM(FinancialAccountBudgetItem_AmountMarCC) AS BudgetMonth03, " _
                                & "SUM(FinancialAccountBudgetItem_AmountAprCC) AS BudgetMonth04, " _
                                & "SUM(FinancialAccountBudgetItem_AmountMayCC) AS BudgetMonth05, " _
                                & "SUM(FinancialAccountBudgetItem_AmountJunCC) AS BudgetMonth06, " _
                                & "SUM(FinancialAccountBudgetItem_AmountJulCC) AS BudgetMonth07, " _
                                & "SUM(FinancialAccountBudgetItem_AmountAugCC) AS BudgetMonth08, " _
                                & "SUM(FinancialAccountBudgetItem_AmountSepCC) AS BudgetMonth09, " _
                                & "SUM(FinancialAccountBudgetItem_AmountOctCC) AS BudgetMonth10, " _
                                & "SUM(FinancialAccountBudgetItem_AmountNovCC) AS BudgetMonth11, " _
                                & "SUM(FinancialAccountBudgetItem_AmountDecCC) AS BudgetMonth12 FROM twofFinancialAccountsBudgetsItems" _
                                & " WHERE FinancialAccountBudgetItem_FinancialAccountBudget_ID = " & data.FinancialAccountBudgetId & " "

            ' A zero dimension ID selects items whose dimension is NULL, not items of every value.
            ' For example, CostUnitId 0 adds "IS NULL" and CostUnitId 7 adds "= 7", so only items
            ' with exactly this dimension combination are summed.
            sql &= " AND FinancialAccountBudgetItem_CostUnit_ID" & CStr(IIf(data.CostUnitId <> 0, " = " & data.CostUnitId, " IS NULL"))
            sql &= " AND FinancialAccountBudgetItem_BusinessUnit_Dimension_ID" & CStr(IIf(data.BusinessUnitId <> 0, " = " & data.BusinessUnitId, " IS NULL"))
            sql &= " AND FinancialAccountBudgetItem_ProfitCenter_Dimension_ID" & CStr(IIf(data.ProfitCenterId <> 0, " = " & data.ProfitCenterId, " IS NULL"))
            sql &= " AND FinancialAccountBudgetItem_Project_ID" & CStr(IIf(data.ProjectId <> 0, " = " & data.ProjectId, " IS NULL"))
            sql &= " AND FinancialAccountBudgetItem_Personnel_ID" & CStr(IIf(data.PersonnelId <> 0, " = " & data.PersonnelId, " IS NULL"))
            sql &= " GROUP BY FinancialAccountBudgetItem_FinancialAccount_ID"

            ' The query returns one row per financial account that has matching items; with no
            ' matching items the loop is skipped and the dictionary is returned empty.
            Dim budgets As Table = Portal.CurrentInstance.GetTableNoCacheUpdate(sql)
            For ctr As Integer = 0 To budgets.RowCount - 1

                Dim calc As New FinancialAccountBudgetCalculation
                Dim monthsRemaining As Decimal = 0
                ' This is the first day of the month after DateTo, and a December DateTo rolls
                ' over into January of the next year. It depends only on the inputs, so every row
                ' gets the same value.
                Dim firstMonthOfLastScope As Date = Date.MinValue
                If dateTo.Month < 12 Then
                    firstMonthOfLastScope = New Date(dateTo.Year, dateTo.Month + 1, 1)
                Else
                    firstMonthOfLastScope = New Date(dateTo.Year + 1, 1, 1)
                End If

                ' Only the year and month of DatePeriodTo matter. When its month lies before the
                ' month after DateTo, no month is added and AmountRemaining stays 0.
                Dim datePeriodStart As New Date(datePeriodTo.Year, datePeriodTo.Month, 1)
                If datePeriodStart >= firstMonthOfLastScope Then
                    For ctr2 As Integer = 1 To 12
                        ' For example, with DateTo in March and DatePeriodTo in June, the months
                        ' April to June count here, as MonthHelper.IsMonthInPeriod judges them.
                        ' Only the month number is passed, because the columns hold months, not
                        ' years.
                        If Nortavex.Utils.MonthHelper.IsMonthInPeriod(ctr2, firstMonthOfLastScope, datePeriodStart) Then
                            monthsRemaining += CDec(budgets.GetValue(ctr, "BudgetMonth" & ctr2.ToString("00")))
                        End If
                    Next
                End If

                Dim budgetDatePeriod As Decimal = 0
                Dim budgetRemainderYear As Decimal = 0
                ' Every month column goes into the year figure, whatever the dates are; the same
                ' pass also collects the months in the DateFrom–DateTo period.
                For ctr2 As Integer = 1 To 12
                    budgetRemainderYear += CDec(budgets.GetValue(ctr, "BudgetMonth" & ctr2.ToString("00")))
                    If Nortavex.Utils.MonthHelper.IsMonthInPeriod(ctr2, dateFrom, dateTo) Then
                        budgetDatePeriod += CDec(budgets.GetValue(ctr, "BudgetMonth" & ctr2.ToString("00")))
                    End If
                Next

                ' AmountRemaining comes from the months after DateTo, Amount from the
                ' DateFrom–DateTo months, and TotalAmount from all twelve.
                calc.AmountRemaining = monthsRemaining
                calc.Amount = budgetDatePeriod
                calc.TotalAmount = budgetRemainderYear
                result.Add(CLng(budgets.GetValue(ctr, "FinancialAccountBudgetItem_FinancialAccount_ID")), calc)
            Next ctr
            budgets = Nothing

            Return result
        End Function

        ''' <summary>
        ''' Sum of the months from the one after DateTo through DatePeriodTo's month; zero when
        ''' DatePeriodTo's month is not later.
        ''' </summary>
        Private _AmountRemaining As Decimal
        ''' <summary>
        ''' Budget amount in remainder of year
        ''' </summary>
        ''' <remarks></remarks>
        Public Property AmountRemaining As Decimal
            Get
                Return _AmountRemaining
            End Get
            Private Set(value As Decimal)
                _AmountRemaining = value
            End Set
        End Property

        ''' <summary>
        ''' Sum of the month columns that MonthHelper.IsMonthInPeriod places between DateFrom and
        ''' DateTo.
        ''' </summary>
        Private _Amount As Decimal
        ''' <summary>
        ''' Budget amount in given period
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Amount As Decimal
            Get
                Return _Amount
            End Get
            Private Set(value As Decimal)
                _Amount = value
            End Set
        End Property

        ''' <summary>
        ''' Sum of all twelve month columns, whatever the dates are.
        ''' </summary>
        Private _TotalAmount As Decimal
        ''' <summary>
        ''' Budget amount in complete year
        ''' </summary>
        ''' <remarks></remarks>
        Public Property TotalAmount As Decimal
            Get
                Return _TotalAmount
            End Get
            Private Set(value As Decimal)
                _TotalAmount = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Input for GetBudgetsForFinancialAccounts. A dimension ID of zero makes the query require
    ''' NULL for that dimension.
    ''' </summary>
    Public Class FinancialAccountBudgetCalculationData
        Public FinancialAccountBudgetId As Long
        Public DateFrom As Date
        Public DateTo As Date
        ''' <summary>
        ''' Only its year and month are used; it ends the range that fills AmountRemaining.
        ''' </summary>
        Public DatePeriodTo As Date
        Public CostUnitId As Long
        Public BusinessUnitId As Long
        Public ProfitCenterId As Long
        Public ProjectId As Long
        Public PersonnelId As Long

        ''' <summary>
        ''' Leaves every ID at zero and every date at Date.MinValue, so the caller must set at least
        ''' the budget ID and the dates.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal financialAccountBudgetId As Long, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal datePeriodTo As Date, _
                       ByVal costUnitId As Long, ByVal businessUnitId As Long, ByVal profitCenterId As Long, _
                       ByVal projectId As Long, ByVal personnelId As Long)
            Me.FinancialAccountBudgetId = financialAccountBudgetId
            Me.DateFrom = dateFrom
            Me.DateTo = dateTo
            Me.DatePeriodTo = datePeriodTo
            Me.CostUnitId = costUnitId
            Me.BusinessUnitId = businessUnitId
            Me.ProfitCenterId = profitCenterId
            Me.ProjectId = projectId
            Me.PersonnelId = personnelId
        End Sub
    End Class
End Namespace
