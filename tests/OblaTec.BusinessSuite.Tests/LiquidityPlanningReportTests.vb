Imports System.Reflection
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Nortavex
Imports Nortavex.Business.Finance

''' <summary>
''' The liquidity planning report as the analyses overview makes it: the calculation service gives
''' the amounts per week, and the report fills the week columns of its sheet (from column C) with
''' each week's liquidity (row 22) and the carry-over into the next week (row 23).
''' </summary>
Public Class LiquidityPlanningReportTests

    ''' <summary>Other inflow of 200 in the first week and other outflow of 50 in the second.</summary>
    Private Class Amounts
        Implements ILiquidityPlanningCalculationService

        Private Shared Function PerWeek(data As LiquidityPlanningData, ParamArray amounts As Decimal()) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal))
            Return data.Weeks.Select(Function(w, i) (w, If(i < amounts.Length, amounts(i), 0D))).ToList()
        End Function

        Public Function GetDueDebtorAmountByWeek(data As LiquidityPlanningData) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal)) Implements ILiquidityPlanningCalculationService.GetDueDebtorAmountByWeek
            Return PerWeek(data)
        End Function
        Public Function GetForecastFromOrdersInProgress(data As LiquidityPlanningData) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal)) Implements ILiquidityPlanningCalculationService.GetForecastFromOrdersInProgress
            Return PerWeek(data)
        End Function
        Public Function GetForecastFromOpportunities(data As LiquidityPlanningData) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal)) Implements ILiquidityPlanningCalculationService.GetForecastFromOpportunities
            Return PerWeek(data)
        End Function
        Public Function GetOtherLiquidityInflow(data As LiquidityPlanningData) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal)) Implements ILiquidityPlanningCalculationService.GetOtherLiquidityInflow
            Return PerWeek(data, 200D)
        End Function
        Public Function GetDueCreditorAmountByWeek(data As LiquidityPlanningData) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal)) Implements ILiquidityPlanningCalculationService.GetDueCreditorAmountByWeek
            Return PerWeek(data)
        End Function
        Public Function GetOtherLiquidityOutflow(data As LiquidityPlanningData) As List(Of (DateInterval As DateTimeInterval, Amount As Decimal)) Implements ILiquidityPlanningCalculationService.GetOtherLiquidityOutflow
            Return PerWeek(data, 0D, 50D)
        End Function
    End Class

    <Fact>
    Public Sub TheCarryOverIsTheWeeksLiquidity()
        Dim portal = LoggedInPortal.Begin()
        ContainerFactory.Register(Of ILiquidityPlanningCalculationService)(Function(c) New Amounts())
        ' The company the report is made for, as the item cache holds it.
        LoggedInPortal.Cached(Nortavex.Business.Constants.Organization.Objects.Company.Guid, 3101, 10, Guid.NewGuid().ToString(), "Company_Name", "Muster AG", "Company_Base_Currency_ID", "0")
        Dim data As New LiquidityPlanningData() With {.LiquidityAtStartingPoint = 1000D, .CompanyId = 10}
        data.SetDates(New DateTimeInterval(New Date(2026, 3, 4), New Date(2026, 3, 11)))
        Dim report As New LiquidityPlanningReportGenerationService(portal, data)
        ' As GenerateReport fills the template's sheet.
        Dim sheet As New SheetData()
        GetType(LiquidityPlanningReportGenerationService).GetMethod("FillReportData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(report, {sheet})
        Dim cell = Function(reference As String) CDec(sheet.Descendants(Of Cell)().Single(Function(c) c.CellReference.Value = reference).CellValue.Text)
        ' Start 1000, net change 200: liquidity 1200, carried over; then net change -50: 1150.
        Assert.Equal({1200D, 1200D, 1150D, 1150D}, {cell("C22"), cell("C23"), cell("D22"), cell("D23")})
    End Sub
End Class
