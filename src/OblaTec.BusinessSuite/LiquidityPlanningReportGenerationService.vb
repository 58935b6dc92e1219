' Builds a liquidity planning workbook from a spreadsheet template. GenerateReport copies the
' template into the portal's temp folder and opens the copy with the Open XML SDK. It then
' replaces template label strings with translated text, writes one column per planning week
' starting at column C, and sets the page header, margins and print area before saving. Weekly
' figures come from the calculation service obtained in the constructor, and a second pass over
' the weeks chains the net changes from the first pass into a running liquidity. Cells are found
' or created through GetCell, which keeps rows and cells in sheet order, and FillReportData must
' run before the print settings because it records the last column the print area uses.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports OblaTec.BW2Browser
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.BW2Client.Extensions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Partial Public Class LiquidityPlanningReportGenerationService
    ''' <summary>
    ''' Fixed 1-based row numbers of the template layout; each week's figures run down one column
    ''' across these rows, and the print area ends at carryOverRow.
    ''' </summary>
    Private Const monthNameRow As Integer = 6
    Private Const dateRow As Integer = 7
    Private Const dueDebtorRow As Integer = 9
    Private Const forecastFromOrdersRow As Integer = 10
    Private Const forecastFromOpportunitiesRow As Integer = 11
    Private Const liquidityInflowRow As Integer = 12
    Private Const totalLiquidityInflowRow As Integer = 13
    Private Const dueCreditorRow As Integer = 15
    Private Const VATRow As Integer = 16
    Private Const totalLiquidityOutflowRow As Integer = 17
    Private Const liquidityTotalRow As Integer = 18
    Private Const netChangeInLiquidityRow As Integer = 20
    Private Const liquidityRow As Integer = 22
    Private Const carryOverRow As Integer = 23

    ''' <summary>
    ''' First column of weekly data; the weeks fill C, D, E and onward, one column per week, using
    ''' the letter list built by InitExcelSheetColumnNames.
    ''' </summary>
    Private Const reportDataStartColumnName As String = "C"

    Private ReadOnly portal As Portal
    Private ReadOnly reportData As Finance.LiquidityPlanningData
    ''' <summary>
    ''' Column letters in sheet order, indexed from 0 so that index 2 is C; it holds 104 names, A to
    ''' CZ, which caps how many week columns can be addressed.
    ''' </summary>
    Private ReadOnly excelSheetColumnNames As List(Of String)
    Private ReadOnly liquidityPlanningCalculationService As Finance.ILiquidityPlanningCalculationService
    Private ReadOnly translationsOfReportLabels As Dictionary(Of String, String)
    ''' <summary>
    ''' Index one past the last written week column; it is set only at the end of FillReportData and
    ''' read by SetPrintSetting.
    ''' </summary>
    Private lastColumnIndex As Integer

    Sub New(ByVal portal As Portal, ByVal reportData As Finance.LiquidityPlanningData)
        Me.portal = portal
        Me.reportData = reportData
        liquidityPlanningCalculationService = ContainerFactory.GetItem(Of Finance.ILiquidityPlanningCalculationService)(Nothing)
        excelSheetColumnNames = New List(Of String)
        ' InitTranslations reads portal and reportData, so both fields must be assigned before it
        ' runs.
        translationsOfReportLabels = InitTranslations()
        InitExcelSheetColumnNames()
    End Sub

    ''' <summary>
    ''' Maps the label text held by a template cell to the text that replaces it: translated
    ''' captions, plus company, chart of accounts, base currency and the date range from reportData.
    ''' Keys must match the template's shared strings exactly.
    ''' </summary>
    Private Function InitTranslations() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"ReportName", portal.Translation.GetTranslationText("LiquidityPlanningReport")},
            {"CompanyName", portal.Cache.GetItemTextMedium(reportData.CompanyId)},
            {"DateRange", $"{reportData.DateFrom.ToShortDateString()} - {reportData.DateUntil.ToShortDateString()}"},
            {"ChartOfAccounts", portal.Cache.GetItemTextMedium(reportData.ChartOfAccountsId)},
            {"CompanyCurrency", portal.Cache.GetItemTextShort(CLng(portal.Cache.GetCachedValue(reportData.CompanyId, "Company_Base_Currency_ID")))},
            {"DueDebtors", portal.Translation.GetTranslationText("DueDebtors")},
            {"ForecastFromOrderInProgress", portal.Translation.GetTranslationText("ForecastFromOrderInProgress")},
            {"ForecastFromOpportunities", portal.Translation.GetTranslationText("ForecastFromOpportunities")},
            {"OtherLiquidityInflow", portal.Translation.GetTranslationText("OtherLiquidityInflow")},
            {"TotalLiquidityInflow", portal.Translation.GetTranslationText("TotalLiquidityInflow")},
            {"DueCreditors", portal.Translation.GetTranslationText("DueCreditors")},
            {"VAT", portal.Translation.GetTranslationText("VAT")},
            {"OtherLiquidityOutflow", portal.Translation.GetTranslationText("OtherLiquidityOutflow")},
            {"LiquidityTotal", portal.Translation.GetTranslationText("LiquidityTotal")},
            {"NetChangeInLiquidity", portal.Translation.GetTranslationText("NetChangeInLiquidity")},
            {"Liquidity", portal.Translation.GetTranslationText("Liquidity")},
            {"CarryOver", portal.Translation.GetTranslationText("CarryOver")}
            }
    End Function

    Public Function GenerateReport() As String
        Dim templatePath As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "LiquidityPlanningReportTemplate.xlsx")
        ' A timestamp down to the millisecond keeps each run's file name distinct in the temp
        ' folder; if a name does repeat, File.Copy overwrites the older file.
        Dim resultFileName As String = Path.Combine(portal.TempPath, $"LiquidityPlanningReport{DateTime.Now:yyyy-MM-dd--HH-mm-ss-fff}" & ".xlsx")
        File.Copy(templatePath, resultFileName, True)

        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(resultFileName, True)
            Dim sheet As Sheet = document.WorkbookPart.Workbook.GetFirstChild(Of Sheets)().Elements(Of Sheet)().First()
            Dim workSheetPart As WorksheetPart = CType(document.WorkbookPart.GetPartById(sheet.Id.Value), WorksheetPart)
            Dim sheetData As SheetData = workSheetPart.Worksheet.GetFirstChild(Of SheetData)()
            Dim pageSetup As PageSetup = workSheetPart.Worksheet.GetFirstChild(Of PageSetup)()

            ' When the worksheet has no PageSetup element, one is placed right after SheetData so
            ' the scale can be set.
            If pageSetup Is Nothing Then
                pageSetup = New PageSetup()
                workSheetPart.Worksheet.InsertAfter(pageSetup, sheetData)
            End If

            pageSetup.Scale = 90UI

            ' Labels are translated before data is written. FillReportData then sets
            ' lastColumnIndex, which ConfigurePrintSetting needs for the print area, so this order
            ' must hold.
            UpdateTranslatedCellValues(sheetData, document)
            FillReportData(sheetData)
            ConfigurePrintSetting(workSheetPart, sheet, document.WorkbookPart)

            document.Save()
        End Using

        Return resultFileName
    End Function

    Private Sub ConfigurePrintSetting(ByVal workSheetPart As WorksheetPart, ByVal sheet As Sheet, ByVal workBookPart As WorkbookPart)
        Dim workSheet As Worksheet = workSheetPart.Worksheet
        AddHeader(workSheet)
        SetPageMargin(workSheet)
        SetPageSetting(workSheet)
        SetPrintSetting(workSheet, sheet, workBookPart)
    End Sub

    Private Sub AddHeader(ByVal workSheet As Worksheet)
        ' An empty HeaderFooter is added only when the sheet has none, so the OddHeader below
        ' always has a parent.
        If workSheet.Elements(Of HeaderFooter)().FirstOrDefault() Is Nothing Then
            workSheet.Append(New HeaderFooter())
        End If

        Dim header As HeaderFooter = workSheet.GetFirstChild(Of HeaderFooter)()
        Dim leftHeaderText As String = String.Format("{0}", portal.Translation.GetTranslationText("LiquidityPlanningReport")) & vbCrLf & $"{reportData.DateFrom.ToShortDateString()} - {reportData.DateUntil.ToShortDateString()}"
        Dim rightHeaderText As String = String.Format("{0}", portal.Cache.GetItemTextMedium(reportData.CompanyId)) & vbCrLf & String.Format("{0}", portal.Cache.GetItemTextMedium(reportData.ChartOfAccountsId)) & vbCrLf & String.Format("{0}", portal.Cache.GetItemTextShort(CLng(portal.Cache.GetCachedValue(reportData.CompanyId, "Company_Base_Currency_ID"))))

        ' &L and &R start the left and right header sections, and &B turns on bold. The left side
        ' shows the report title above the date range; the right side shows company, chart of
        ' accounts and currency on three lines.
        header.OddHeader = New OddHeader() With {
            .Text = $"&L&B{leftHeaderText}&R&B{rightHeaderText}"
        }
    End Sub

    Private Sub SetPrintSetting(ByVal workSheet As Worksheet, ByVal sheet As Sheet, ByVal workBookPart As WorkbookPart)
        Dim sheetName As String = sheet.Name
        Dim definedNames As DefinedNames = workBookPart.Workbook.Descendants(Of DefinedNames)().FirstOrDefault()
        ' Finds the first defined name whose text starts with the sheet name and keeps its
        ' LocalSheetId, so the new print area is scoped to the same sheet.
        Dim currentDefinedName As DefinedName = definedNames.Descendants(Of DefinedName)().FirstOrDefault(Function(m) m.Text.StartsWith(sheetName))
        Dim sheetIndex As UInteger = currentDefinedName?.LocalSheetId
        currentDefinedName.Remove()
        workBookPart.Workbook.Save()

        Dim newDefinedName As New DefinedName() With {.Name = "_xlnm.Print_Area", .LocalSheetId = sheetIndex}
        ' With 10 weeks, lastColumnIndex is 12 and index 11 is L, so a sheet named Report gets
        ' Report!$A$5:$L$23, spanning row 5 down to carryOverRow.
        newDefinedName.Text = $"{sheet.Name}!$A$5:${excelSheetColumnNames(lastColumnIndex - 1)}${carryOverRow}"
        currentDefinedName = newDefinedName

        definedNames.Append(currentDefinedName)
        workBookPart.Workbook.Save()
    End Sub

    ''' <summary>
    ''' Writes the weekly figures in two passes. The first fills each week's inflow, outflow and
    ''' net-change cells and stores the net change by week start; the second chains those net
    ''' changes into liquidity and carry-over.
    ''' </summary>
    Private Sub FillReportData(ByVal sheetData As SheetData)
        Dim reportDataStartColumnIndex As Integer = excelSheetColumnNames.IndexOf(reportDataStartColumnName)
        ' Each service list is read by position, not by its interval. Every list therefore needs
        ' at least one entry per element of reportData.Weeks, in the same order.
        Dim dueDebtorAmountByWeek As List(Of (DateTimeInterval, Decimal)) = liquidityPlanningCalculationService.GetDueDebtorAmountByWeek(reportData)
        Dim forecastFromOrdersInProgress As List(Of (DateTimeInterval, Decimal)) = liquidityPlanningCalculationService.GetForecastFromOrdersInProgress(reportData)
        Dim forecastFromOpportunities As List(Of (DateTimeInterval, Decimal)) = liquidityPlanningCalculationService.GetForecastFromOpportunities(reportData)
        Dim otherLiquidityInflow As List(Of (DateTimeInterval, Decimal)) = liquidityPlanningCalculationService.GetOtherLiquidityInflow(reportData)
        Dim dueCreditorAmountByWeek As List(Of (DateTimeInterval, Decimal)) = liquidityPlanningCalculationService.GetDueCreditorAmountByWeek(reportData)
        Dim otherLiquidityOutflow As List(Of (DateTimeInterval, Decimal)) = liquidityPlanningCalculationService.GetOtherLiquidityOutflow(reportData)
        ' Starts empty so the first week always writes its month name.
        Dim currentMonthname As String = String.Empty
        Dim netChangeInLiquidityMap As New Dictionary(Of Date, Decimal)

        For weekIndex As Integer = 0 To reportData.Weeks.Count - 1
            Dim week As DateTimeInterval = reportData.Weeks(weekIndex)
            Dim estimatedDueDebtor As Decimal = dueDebtorAmountByWeek(weekIndex).Item2
            Dim estimatedForecastFromOrdersInProgress As Decimal = forecastFromOrdersInProgress(weekIndex).Item2
            Dim estimatedForecastFromOpportunities As Decimal = forecastFromOpportunities(weekIndex).Item2
            Dim estimatedLiquidityInflow As Decimal = otherLiquidityInflow(weekIndex).Item2
            Dim estimatedDueCreditor As Decimal = dueCreditorAmountByWeek(weekIndex).Item2
            Dim estimatedLiquidityOutflow As Decimal = otherLiquidityOutflow(weekIndex).Item2
            ' The week's net change is inflows minus outflows; for example, inflows of 500 + 200 +
            ' 100 + 0 = 800 against outflows totalling 600 give 200.
            Dim totalLiquidityInflow As Decimal = estimatedDueDebtor + estimatedForecastFromOrdersInProgress + estimatedForecastFromOpportunities + estimatedLiquidityInflow
            Dim totalLiquidityOutflow As Decimal = estimatedDueCreditor + reportData.EstimatedVAT / 13 + estimatedLiquidityOutflow
            Dim liquidityTotal As Decimal = totalLiquidityInflow - totalLiquidityOutflow

            ' Keyed by week start; two weeks with the same start date make Add throw.
            netChangeInLiquidityMap.Add(week.Start, liquidityTotal)

            Dim newMonthname As String = week.Start.ToString("MMMM")
            ' The month name is written only when it differs from the previous week's. Weeks
            ' starting in January, February and February put January in C and February in D, and
            ' leave E's month cell untouched.
            If currentMonthname <> newMonthname Then
                currentMonthname = newMonthname
                SetCellValue(sheetData, monthNameRow, excelSheetColumnNames(reportDataStartColumnIndex), currentMonthname, CellValues.String)
            End If

            ' The date is written as text in the current culture's short format, not as a date
            ' serial.
            SetCellValue(sheetData, dateRow, excelSheetColumnNames(reportDataStartColumnIndex), week.Start.ToShortDateString(), CellValues.String)
            ' Amounts are formatted with the invariant culture so Number cells get a period as
            ' decimal separator whatever the user's locale.
            SetCellValue(sheetData, dueDebtorRow, excelSheetColumnNames(reportDataStartColumnIndex), estimatedDueDebtor.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, forecastFromOrdersRow, excelSheetColumnNames(reportDataStartColumnIndex), estimatedForecastFromOrdersInProgress.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, forecastFromOpportunitiesRow, excelSheetColumnNames(reportDataStartColumnIndex), estimatedForecastFromOpportunities.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, liquidityInflowRow, excelSheetColumnNames(reportDataStartColumnIndex), estimatedLiquidityInflow.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, totalLiquidityInflowRow, excelSheetColumnNames(reportDataStartColumnIndex), totalLiquidityInflow.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, dueCreditorRow, excelSheetColumnNames(reportDataStartColumnIndex), estimatedDueCreditor.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, VATRow, excelSheetColumnNames(reportDataStartColumnIndex), reportData.EstimatedVAT.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, totalLiquidityOutflowRow, excelSheetColumnNames(reportDataStartColumnIndex), estimatedLiquidityOutflow.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, liquidityTotalRow, excelSheetColumnNames(reportDataStartColumnIndex), totalLiquidityOutflow.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, netChangeInLiquidityRow, excelSheetColumnNames(reportDataStartColumnIndex), liquidityTotal.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            ' Moves to the next column for the next week.
            reportDataStartColumnIndex += 1
        Next

        Dim previousWeekCarryOver As Decimal = 0
        ' Resets to column C so the second pass writes into the same columns as the first.
        reportDataStartColumnIndex = excelSheetColumnNames.IndexOf(reportDataStartColumnName)

        For weekIndex As Integer = 0 To reportData.Weeks.Count - 1
            Dim currentLiquidity As Decimal = 0

            If weekIndex = 0 Then
                ' Liquidity is the previous carry-over, or LiquidityAtStartingPoint for the first
                ' week, plus that week's net change; the carry-over equals that liquidity.
                ' Start 1000, net 200 gives liquidity 1200 and carry 1200; next week net
                ' -50 gives 1150 and 1150.
                currentLiquidity = reportData.LiquidityAtStartingPoint + netChangeInLiquidityMap(reportData.Weeks(weekIndex).Start)
            Else
                currentLiquidity = previousWeekCarryOver + netChangeInLiquidityMap(reportData.Weeks(weekIndex).Start)
            End If

            previousWeekCarryOver = currentLiquidity
            SetCellValue(sheetData, liquidityRow, excelSheetColumnNames(reportDataStartColumnIndex), currentLiquidity.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            SetCellValue(sheetData, carryOverRow, excelSheetColumnNames(reportDataStartColumnIndex), previousWeekCarryOver.ToString(CultureInfo.InvariantCulture), CellValues.Number)
            reportDataStartColumnIndex += 1
        Next

        ' After the loop the index equals the start plus the week count, for example 2 + 10 = 12,
        ' and SetPrintSetting subtracts one to reach the last written column. With no weeks it
        ' stays 2, which makes B the print area's last column.
        lastColumnIndex = reportDataStartColumnIndex
    End Sub

    ''' <summary>
    ''' Walks every template cell. Shared-string cells whose text is a key in
    ''' translationsOfReportLabels get the mapped text stored directly as a String cell; all other
    ''' cells keep pointing at the shared string table.
    ''' </summary>
    Private Sub UpdateTranslatedCellValues(ByVal sheetData As SheetData, ByVal spreadSheet As SpreadsheetDocument)
        For Each row As Row In sheetData.Elements(Of Row)()
            For Each cell As Cell In row.Descendants(Of Cell)()
                If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString Then
                    Dim sharedStringTablePart As SharedStringTablePart = spreadSheet.WorkbookPart.GetPartsOfType(Of SharedStringTablePart)().FirstOrDefault()

                    Dim cellIndex As Integer
                    ' A shared-string cell's value is an index into the shared string table; the
                    ' cell is skipped when that value is not numeric or when there is no table.
                    If sharedStringTablePart IsNot Nothing AndAlso Integer.TryParse(cell.InnerText, cellIndex) Then
                        Dim translationKey As String = String.Empty
                        ' TryGetValue leaves the variable Nothing when the text is not a key, and
                        ' the IsNullOrEmpty check below treats that as no replacement. Despite its
                        ' name, the variable holds the replacement text.
                        translationsOfReportLabels.TryGetValue(sharedStringTablePart.SharedStringTable.ElementAt(cellIndex).InnerText, translationKey)

                        If Not String.IsNullOrEmpty(translationKey) Then
                            cell.CellValue = New CellValue(translationKey)
                            cell.DataType = New EnumValue(Of CellValues)(CellValues.String)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Overwrites the cell's value and type, creating the cell if needed; the value must already be
    ''' formatted to suit the given type.
    ''' </summary>
    Private Sub SetCellValue(ByVal sheetData As SheetData, rowIndex As Integer, ByVal columnName As String, ByVal value As String, ByVal dataValues As CellValues)
        Dim cell As Cell = GetCell(sheetData, rowIndex, columnName)
        cell.CellValue = New CellValue(value)
        cell.DataType = New EnumValue(Of CellValues)(dataValues)
    End Sub

    ''' <summary>
    ''' Returns the cell at the 1-based Excel row and the column letters, creating the row and the cell
    ''' in sheet order where the template has none.
    ''' </summary>
    Private Function GetCell(ByVal sheetData As SheetData, ByVal rowIndex As Integer, ByVal columnName As String) As Cell
        ' Rows without a RowIndex are never matched, so a new row is created for that index.
        Dim row As Row = sheetData.Elements(Of Row)().FirstOrDefault(Function(r) r.RowIndex IsNot Nothing AndAlso r.RowIndex.Value = CUInt(rowIndex))
        If row Is Nothing Then
            row = New Row() With {.RowIndex = CUInt(rowIndex)}
            Dim nextRow As Row = sheetData.Elements(Of Row)().FirstOrDefault(Function(r) r.RowIndex IsNot Nothing AndAlso r.RowIndex.Value > CUInt(rowIndex))
            ' Inserting the new row before the first higher-numbered row keeps rows in ascending
            ' order, which the file format expects.
            If nextRow Is Nothing Then sheetData.Append(row) Else sheetData.InsertBefore(row, nextRow)
        End If

        Dim reference As String = columnName & rowIndex.ToString(CultureInfo.InvariantCulture)
        Dim cell As Cell = row.Elements(Of Cell)().FirstOrDefault(Function(c) c.CellReference IsNot Nothing AndAlso c.CellReference.Value = reference)
        If cell Is Nothing Then
            cell = New Cell() With {.CellReference = reference}
            ' Cells of a row are kept in column order: shorter letter runs first, then alphabetical.
            Dim nextCell As Cell = row.Elements(Of Cell)().FirstOrDefault(Function(c) c.CellReference IsNot Nothing AndAlso ColumnOrder(c.CellReference.Value) > ColumnOrder(reference))
            If nextCell Is Nothing Then row.Append(cell) Else row.InsertBefore(cell, nextCell)
        End If
        Return cell
    End Function

    ''' <summary>
    ''' Builds a sort key from the letters of a reference: the letter count as two digits, then the
    ''' letters. Z9 gives 01Z and AB9 gives 02AB, so plain string comparison puts Z before AB.
    ''' </summary>
    Private Shared Function ColumnOrder(ByVal cellReference As String) As String
        Dim letters As String = New String(cellReference.TakeWhile(Function(ch) Char.IsLetter(ch)).ToArray())
        Return letters.Length.ToString("D2", CultureInfo.InvariantCulture) & letters
    End Function

    Private Sub InitExcelSheetColumnNames()
        ' The empty prefix yields A to Z, and the prefixes A, B and C then yield AA to AZ, BA to
        ' BZ and CA to CZ, 104 names in column order.
        Dim initials As String() = {"", "A", "B", "C"}

        For Each initial As String In initials
            For asciiCode As Integer = 65 To 90
                excelSheetColumnNames.Add(initial & Convert.ToChar(asciiCode))
            Next
        Next
    End Sub

End Class
