Imports OblaTec.BW2Browser
Imports Nortavex.Business.Finance.VatDeclaration

Namespace Reports.ActiveReport.Reports.Financials
''' <summary>
''' Builds the rows of a VAT declaration summary from a VatDeclarationModel. OnAfterGetData obtains
''' the model from CreateVatDeclaration, turns it into Line objects through the shared factory
''' methods, and appends the non-null ones to TableDetail through SetDetailTableLine.
''' </summary>
Public Class DataVatDeclarationSummary
    Inherits DataBinder


    ''' <summary>
    ''' One detail row before it is written. Each public field maps to the TableDetail column of the
    ''' same name in SetDetailTableLine. Level1Code groups rows as I (turnover), II (tax
    ''' calculation) or III (other flow of funds), and Level2Code subdivides them.
    ''' </summary>
    Public Class Line
        Public Level1 As String
        Public Level1Code As String
        Public Level2 As String
        Public Level2Code As String

        Public Code As String
        Public Caption As String

        ''' <summary>
        ''' Base amount column. Only turnover lines and tax rate lines set it, so every other kind
        ''' of line leaves it at zero.
        ''' </summary>
        Public AmountBaseCC As Decimal

        ''' <summary>
        ''' Tax amount for the line itself. Turnover lines leave it at zero.
        ''' </summary>
        Public AmountTaxCC As Decimal
        ''' <summary>
        ''' Total shown for the level 2 group. It is set only by the tax calculation and input tax
        ''' factories, and the caller passes zero except on the total lines.
        ''' </summary>
        Public Level2AmountTaxCC As Decimal

        ''' <summary>
        ''' Position on the form, taken from the shared LineNodeOrder counter.
        ''' </summary>
        Public NodeOrder As Integer

        Public Shared Function CreateTurnoverLine(portal As Portal, level2 As String, level2Code As String, code As String, caption As String, amountBaseCC As Decimal, nodeOrder As Integer) As Line
            Return New Line() With {
                    .Level1 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.Turnover"),
                    .Level1Code = "I",
                    .Level2 = portal.Translation.GetFieldCurrentCaption(level2),
                    .Level2Code = level2Code,
                    .Code = code,
                    .Caption = portal.Translation.GetFieldCurrentCaption(caption),
                    .AmountBaseCC = amountBaseCC,
                    .NodeOrder = nodeOrder
                }
        End Function

        Public Shared Function CreateTurnoverDeductionLine(portal As Portal, code As String, caption As String, amountBaseCC As Decimal?, nodeOrder As Integer) As Line
            ' A deduction line is only produced when an amount is present and non-zero. Returning
            ' Nothing lets the caller drop it without a separate check.
            If amountBaseCC Is Nothing Then
                Return Nothing
            End If

            If amountBaseCC.Value = Decimal.Zero Then
                Return Nothing
            End If

            ' Deductions are placed under level 2 code "2", between the considerations ("1") and
            ' the total taxable turnover ("3") that OnAfterGetData builds with CreateTurnoverLine.
            Return CreateTurnoverLine(portal, "Report.VatDeclarationSummary.Deductions", "2", code, caption, amountBaseCC.Value, nodeOrder)
        End Function

        ''' <summary>
        ''' Filters out null and zero in the same way as the deduction factory, but builds a level
        ''' III line with an empty level 2 caption.
        ''' </summary>
        Public Shared Function CreateOtherFlowOfFundsLine(portal As Portal, code As String, caption As String, amountBaseCC As Decimal?, nodeOrder As Integer) As Line
            If amountBaseCC Is Nothing OrElse amountBaseCC.Value = Decimal.Zero Then
                Return Nothing
            End If

            ' The amount passed in is stored as AmountTaxCC, not AmountBaseCC, so it lands in the
            ' tax column. The level 2 sum stays zero.
            Return New Line() With {
                    .Level1 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.OtherFlowOfFunds"),
                    .Level1Code = "III",
                    .Level2 = String.Empty,
                    .Level2Code = "9",
                    .Code = code,
                    .Caption = portal.Translation.GetFieldCurrentCaption(caption),
                    .AmountTaxCC = amountBaseCC.Value,
                    .Level2AmountTaxCC = 0,
                    .NodeOrder = nodeOrder
                }
        End Function

        ''' <summary>
        ''' OnAfterGetData uses this only for the total payable tax. It passes zero as the line
        ''' amount and the declaration's TotalSalesTax as the level 2 total.
        ''' </summary>
        Public Shared Function CreateTaxCalculationLine(portal As Portal, level2 As String, leve2Code As String, code As String, caption As String, amountTaxCC As Decimal, Level2AmountTaxCC As Decimal, nodeOrder As Integer) As Line
            Return New Line() With {
                    .Level1 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.TaxCalculation"),
                    .Level1Code = "II",
                    .Level2 = portal.Translation.GetFieldCurrentCaption(level2),
                    .Level2Code = leve2Code,
                    .Code = code,
                    .Caption = portal.Translation.GetFieldCurrentCaption(caption),
                    .AmountTaxCC = amountTaxCC,
                    .Level2AmountTaxCC = Level2AmountTaxCC,
                    .NodeOrder = nodeOrder
                }
        End Function

        ''' <summary>
        ''' The caption is stored as passed, not translated, because CreateTaxRateLines has already
        ''' formatted it with a translated prefix and the rate. The level captions are still
        ''' resolved from keys.
        ''' </summary>
        Public Shared Function CreateTaxRatesLine(portal As Portal, code As String, caption As String, amountBaseCC As Decimal, amountTaxCC As Decimal, nodeOrder As Integer) As Line
            Return New Line() With {
                    .Level1 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.TaxCalculation"),
                    .Level1Code = "II",
                    .Level2 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.TaxRates"),
                    .Level2Code = "4",
                    .Code = code,
                    .Caption = caption,
                    .AmountBaseCC = amountBaseCC,
                    .AmountTaxCC = amountTaxCC,
                    .NodeOrder = nodeOrder
                }
        End Function

        ''' <summary>
        ''' A null amount becomes zero instead of Nothing. Input tax lines therefore always reach
        ''' the table, unlike deduction and other-flow lines.
        ''' </summary>
        Public Shared Function CreateInputTaxLine(portal As Portal, code As String, caption As String, amountTaxCC As Decimal?, Level2AmountTaxCC As Decimal, nodeOrder As Integer) As Line
            Return New Line() With {
                    .Level1 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.TaxCalculation"),
                    .Level1Code = "II",
                    .Level2 = portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.TaxCredit"),
                    .Level2Code = "6",
                    .Code = code,
                    .Caption = portal.Translation.GetFieldCurrentCaption(caption),
                    .AmountTaxCC = If(amountTaxCC.HasValue, amountTaxCC.Value, Decimal.Zero),
                    .Level2AmountTaxCC = Level2AmountTaxCC,
                    .NodeOrder = nodeOrder
                }
        End Function
    End Class

    ''' <summary>
    ''' Numbering starts at 1 and increases by one on each call. One instance is shared across all
    ''' lines of a declaration.
    ''' </summary>
    Public Class LineNodeOrder
        Private NodeOrder As Integer = 0
        Public Function GetNext() As Integer
            NodeOrder += 1
            Return NodeOrder
        End Function
    End Class

    ''' <summary>
    ''' The new row's index is the row count read before Rows.Add(1), so each call appends exactly
    ''' one row after the existing ones. The row order is the order of the calls.
    ''' </summary>
    Private Sub SetDetailTableLine(line As Line)
        Dim rowIndex As Integer = TableDetail.RowCount

        TableDetail.Rows.Add(1)
        TableDetail.SetValue(rowIndex, "Level1", line.Level1)
        TableDetail.SetValue(rowIndex, "Level1Code", line.Level1Code)
        TableDetail.SetValue(rowIndex, "Level2", line.Level2)
        TableDetail.SetValue(rowIndex, "Level2Code", line.Level2Code)
        TableDetail.SetValue(rowIndex, "Code", line.Code)
        TableDetail.SetValue(rowIndex, "Caption", line.Caption)
        TableDetail.SetValue(rowIndex, "AmountBaseCC", line.AmountBaseCC)
        TableDetail.SetValue(rowIndex, "AmountTaxCC", line.AmountTaxCC)
        TableDetail.SetValue(rowIndex, "Level2AmountTaxCC", line.Level2AmountTaxCC)
        TableDetail.SetValue(rowIndex, "NodeOrder", line.NodeOrder)
    End Sub

    Protected Overrides Sub OnAfterGetData()
        MyBase.OnAfterGetData()

        ' Nothing when the runtime properties give neither a non-zero declaration id nor a full
        ' company and period.
        Dim declaration = CreateVatDeclaration()

        ' Rows are cleared before the null check, so a missing declaration leaves the detail table
        ' empty rather than stale.
        TableDetail.DeleteAllRows()
        If declaration IsNot Nothing Then
            Dim li As New List(Of Line)
            Dim nodeOrder As New LineNodeOrder
            ' GetNext is called once per candidate line, in this exact order, even for lines that
            ' end up as Nothing. NodeOrder therefore records the intended position on the form,
            ' not the row index.
            li.Add(Line.CreateTurnoverLine(ReportEngine.Portal, "Report.VatDeclarationSummary.Considerations", "1", "200", "Report.VatDeclarationSummary.TotalConsideration", declaration.TotalTurnover, nodeOrder.GetNext()))
            ' With the consideration line taking 1, these deduction lines take NodeOrder 2 to 8 in
            ' code order, whether or not they are kept.
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "220", "Report.VatDeclarationSummary.SuppliesToForeignCountries", declaration.SuppliesToForeignCountries, nodeOrder.GetNext()))
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "221", "Report.VatDeclarationSummary.SuppliesAbroad", declaration.SuppliesAbroad, nodeOrder.GetNext()))
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "225", "Report.VatDeclarationSummary.TransferNotificationProcedure", declaration.TransferNotificationProcedure, nodeOrder.GetNext()))
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "230", "Report.VatDeclarationSummary.SuppliesExemptFromTax", declaration.SuppliesExemptFromTax, nodeOrder.GetNext()))
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "235", "Report.VatDeclarationSummary.ReductionOfConsideration", declaration.ReductionOfConsideration, nodeOrder.GetNext()))
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "280", "Report.VatDeclarationSummary.AmountVariousDeduction", declaration.VariousDeduction, nodeOrder.GetNext()))
            ' The total deductions line goes through the same null and zero filter, so a zero
            ' total is not shown either.
            li.Add(Line.CreateTurnoverDeductionLine(ReportEngine.Portal, "289", "Report.VatDeclarationSummary.TotalDeductions", declaration.TotalDeductions, nodeOrder.GetNext()))

            li.Add(Line.CreateTurnoverLine(ReportEngine.Portal, "Report.VatDeclarationSummary.TotalTaxableTurnover", "3", "299", "Report.VatDeclarationSummary.TotalTaxableTurnoverDetails", declaration.TotalTaxableTurnover, nodeOrder.GetNext()))
            ' The rate lines share the same counter, so every line after them shifts by the number
            ' of rates in the declaration.
            li.AddRange(CreateTaxRateLines(declaration, nodeOrder))

            ' The payable tax total goes into Level2AmountTaxCC with a zero line amount. This is
            ' the reverse of the individual input tax lines below.
            li.Add(Line.CreateTaxCalculationLine(ReportEngine.Portal, "Report.VatDeclarationSummary.TotalPayableTax", "5", "399", "Report.VatDeclarationSummary.TotalPayableTaxDetails", Decimal.Zero, declaration.TotalSalesTax, nodeOrder.GetNext()))
            li.Add(Line.CreateInputTaxLine(ReportEngine.Portal, "400", "Report.VatDeclarationSummary.InputTaxMaterialAndServices", declaration.InputTaxMaterialAndServicesWithAcquisitionTax, Decimal.Zero, nodeOrder.GetNext()))
            li.Add(Line.CreateInputTaxLine(ReportEngine.Portal, "405", "Report.VatDeclarationSummary.InputTaxInvestments", declaration.InputTaxInvestments, Decimal.Zero, nodeOrder.GetNext()))
            li.Add(Line.CreateInputTaxLine(ReportEngine.Portal, "415", "Report.VatDeclarationSummary.InputTaxCorrections", declaration.InputTaxCorrections, Decimal.Zero, nodeOrder.GetNext()))
            li.Add(Line.CreateInputTaxLine(ReportEngine.Portal, "420", "Report.VatDeclarationSummary.InputTaxReductions", declaration.InputTaxReductions, Decimal.Zero, nodeOrder.GetNext()))
            ' As with the payable total, the sum goes into the level 2 column and the line amount
            ' is zero.
            li.Add(Line.CreateInputTaxLine(ReportEngine.Portal, "479", "Report.VatDeclarationSummary.TotalInputTax", Decimal.Zero, declaration.TotalInputTax, nodeOrder.GetNext()))

            ' Subsidies and donations land in the tax column, because CreateOtherFlowOfFundsLine
            ' stores its amount as AmountTaxCC.
            li.Add(Line.CreateOtherFlowOfFundsLine(ReportEngine.Portal, "900", "Report.VatDeclarationSummary.Subsidies", declaration.Subsidies, nodeOrder.GetNext()))
            li.Add(Line.CreateOtherFlowOfFundsLine(ReportEngine.Portal, "910", "Report.VatDeclarationSummary.Donations", declaration.Donations, nodeOrder.GetNext()))

            ' Only non-null lines reach the table, so deduction and other-flow lines with a null
            ' or zero amount are left out, while their NodeOrder values stay used and the row
            ' numbering can show gaps.
            For Each ln In li.Where(Function(x) x IsNot Nothing)
                ' Rows are written in list order, so table order follows the order of the Add
                ' calls above.
                SetDetailTableLine(ln)
            Next

            ' The payable amount only goes on the first master row, if there is one. Zero counts
            ' as payable and only a negative amount switches to the credit caption.
            If TableMaster.RowCount > 0 Then
                ' Only row 0 receives the payable amount and its caption. Any further master rows
                ' are left unchanged.
                TableMaster.SetValue(0, "PayableTax", declaration.PayableTax)
                TableMaster.SetValue(0, "PayableTaxCaption", If(declaration.PayableTax >= 0, ReportEngine.Portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.PayableTax"), ReportEngine.Portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.PayableTaxCredit")))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads its inputs from ReportEngine.RuntimeProperties. An absent key leaves the value null. A
    ''' present key whose value CDate or CLng cannot convert raises an exception, which is not
    ''' caught here.
    ''' </summary>
    Protected Function CreateVatDeclaration() As VatDeclarationModel
        Dim DateFrom As Date? = Nothing
        Dim DateUntil As Date? = Nothing
        Dim CompanyId As Long? = Nothing
        Dim DeclarationId As Long? = Nothing
        Dim WithProvisionals As Boolean = False

        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateFrom") Then
            DateFrom = CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom"))
        End If

        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateUntil") Then
            DateUntil = CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil"))
        End If

        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then
            CompanyId = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID"))
        End If

        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_VATAccounting_ID") Then
            DeclarationId = CLng(ReportEngine.RuntimeProperties.Item("Runtime_VATAccounting_ID"))
        End If

        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_WithProvisionals") Then
            ' Any non-empty value turns provisional entries on, whatever its text.
            WithProvisionals = Not String.IsNullOrEmpty(CStr(ReportEngine.RuntimeProperties.Item("Runtime_WithProvisionals")))
        End If

        ' The generator is resolved from the container on each call and used by both paths below.
        Dim generator = Nortavex.ContainerFactory.GetItem(Of IVatDeclarationGenerator)()

        ' A non-zero declaration id takes precedence over company and period. An id of zero falls
        ' through to the period-based build.
        If DeclarationId.HasValue AndAlso CBool(DeclarationId.Value) Then
            ' CBool on a Long is True for any non-zero value. This is why an id of zero takes the
            ' period path.
            Return generator.GenerateModel(DeclarationId.Value)
        End If

        ' All three of company, start date and end date are needed. Otherwise no declaration is
        ' built and the report shows no lines.
        If CompanyId.HasValue AndAlso DateFrom.HasValue AndAlso DateUntil.HasValue Then
            Return generator.GenerateModel(CompanyId.Value, DateFrom.Value, DateUntil.Value, WithProvisionals)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Supply rates come first, then acquisition tax rates, each taking the next NodeOrder. These
    ''' lines sit between the taxable turnover line and the payable tax total.
    ''' </summary>
    Protected Function CreateTaxRateLines(declaration As VatDeclarationModel, nodeOrder As LineNodeOrder) As IReadOnlyList(Of Line)
        ' Lines are built in the enumeration order of each collection. Empty collections produce
        ' no lines and use no NodeOrder values.
        Dim items As New List(Of Line)
        For Each tr In declaration.SuppliesPerTaxRate
            ' For example, a rate of 7.7 formats as "7.7%", 8 as "8.0%" and 2.55 as "2.55%", after
            ' the translated prefix and two spaces.
            items.Add(CreateTaxRateLine(tr, String.Format("{0}  {1:#0.0#}%", ReportEngine.Portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.Tax"), tr.Percent), nodeOrder))
        Next

        ' Acquisition lines show AcquisitionPercent in their caption rather than Percent.
        For Each tr In declaration.AcquisitionTax
            items.Add(CreateTaxRateLine(tr, String.Format("{0}  {1:#0.0#}%", ReportEngine.Portal.Translation.GetFieldCurrentCaption("Report.VatDeclarationSummary.AcquisitionTax"), tr.AcquisitionPercent), nodeOrder))
        Next

        Return items
    End Function

    Protected Function CreateTaxRateLine(taxRateType As TaxRateData, caption As String, nodeOrder As LineNodeOrder) As Line
        ' Tax rate lines get an empty code. The rate's AmountBase fills the base column and
        ' AmountCalculatedFromBase fills the tax column, and each call takes the next NodeOrder.
        Return Line.CreateTaxRatesLine(ReportEngine.Portal, String.Empty, caption, taxRateType.AmountBase, taxRateType.AmountCalculatedFromBase, nodeOrder.GetNext())
    End Function
End Class
End Namespace
