' Adds current-year balance columns to a chart-of-accounts report and blanks the foreign-currency
' balance when it would only repeat the base currency. OnFormat stores the Detail section's saldo
' and currency controls before calling the base class. OnFormatDetail then uses those controls, so
' the Detail section must be formatted before any detail row is filled. The previous-year variant
' also totals current and prior balances over the detail table and shows their percentage change
' in the group footer.
Imports OblaTec.BW2Browser
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.Document.Section
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Financials

Public Class AccountBalanceReport
    Inherits ChartOfAccountsReportBase

    ''' <summary>
    ''' Reassigned each time the Detail section formats; both stay Nothing until then.
    ''' </summary>
    Private m_cSaldoActualYear As ReportBase.ARControls.ARControl
    Private m_cForeignCurrency As ReportBase.ARControls.ARControl

    Sub New(R As ReportEngine)
        MyBase.New(R)
    End Sub

    Protected Overrides Function GetTextControlNames() As List(Of String)
        Dim ret As List(Of String) = MyBase.GetTextControlNames()
        ret.AddRange({"DETAIL_ForeignCurrency"}.ToList())
        Return ret
    End Function

    Protected Overrides Function GetValueControlNames() As List(Of String)
        Dim ret As List(Of String) = MyBase.GetValueControlNames()
        ret.AddRange({"DETAIL_Saldo_ActualYear", "DETAIL_SaldoBC_ActualYear"}.ToList())
        Return ret
    End Function

    ''' <summary>
    ''' Reads the currency ID from row TableDetailRowIndex - 1 when that column exists. A failed
    ''' read or conversion, a missing column or an ID of 0 falls back to the calculator's global
    ''' base currency, whose ID is then turned into short text.
    ''' </summary>
    Private Function GetBaseCurrency() As String
        Dim m_CurrencyID As Long = 0

        Try
            If (TableDetail.Columns.Exists("Runtime_BC_Currency_ID")) Then
                m_CurrencyID = CLng(TableDetail.GetValue(TableDetailRowIndex - 1, "Runtime_BC_Currency_ID"))
            End If
        Catch
        End Try

        If (m_CurrencyID = 0) Then
            m_CurrencyID = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
        End If

        Return ReportEngine.GetItemTextShort(m_CurrencyID)
    End Function

    Protected Overrides Sub OnFormatDetail(code As String, count As Integer, isGrouping As Boolean, level As Integer)
        MyBase.OnFormatDetail(code, count, isGrouping, level)
        If (Not isGrouping) Then
            Dim bc As String = GetBaseCurrency()

            ' A null currency, or a non-empty one equal to the base currency ignoring case, is
            ' cleared, so only currencies other than the base remain.
            If (m_cForeignCurrency.Value Is Nothing OrElse (CStr(m_cForeignCurrency.Value) <> "" AndAlso String.Equals(CStr(m_cForeignCurrency.Value), bc, StringComparison.InvariantCultureIgnoreCase))) Then
                m_cForeignCurrency.Value = ""
            End If

            ' With no foreign currency left, the foreign-currency balance is blanked as well.
            If (CStr(m_cForeignCurrency.Value) = "") Then
                m_cSaldoActualYear.Value = ""
            End If

            m_cSaldoActualYear.Visible = True
        Else
            ' Grouping rows never show this column.
            m_cSaldoActualYear.Visible = False
        End If
    End Sub

    Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
        Select Case Section.Name
            Case "Detail"
                m_cSaldoActualYear = Section.Controls("DETAIL_Saldo_ActualYear")
                m_cForeignCurrency = Section.Controls("DETAIL_ForeignCurrency")
        End Select
        MyBase.OnFormat(Section)
    End Sub
End Class


Public Class AccountBalanceReportWithPreviousYear
    Inherits AccountBalanceReport

    Sub New(R As ReportEngine)
        MyBase.New(R)
    End Sub

    Protected Overrides Sub OnFormat(ByVal section As ReportBase.ARSections.ARSection)
        MyBase.OnFormat(section)
        Select Case section.Name
            Case "GroupFooter1"
                Dim SumToDate As Decimal = 0
                Dim SumToDatePreviousYear As Decimal = 0

                ' Totals run over every row of TableDetail, not only the rows of the current
                ' group.
                For i As Integer = 0 To Me.TableDetail.RowCount - 1
                    SumToDate += CDec(Me.TableDetail.GetValue(i, "Balance_Total_Saldo"))
                    SumToDatePreviousYear += CDec(Me.TableDetail.GetValue(i, "Balance_Total_Saldo_Prev"))
                Next

                With section.Controls("GROUP1_PercentChange")
                    ' A prior-year total of 0 shows 0 rather than dividing by zero.
                    If (SumToDatePreviousYear = 0) Then
                        .Value = Decimal.Zero
                    Else
                        ' For example, 1500 now against 1200 before gives 1500 * 100 / 1200 - 100
                        ' = 25.00.
                        .Value = Math.Round((((SumToDate * 100) / SumToDatePreviousYear) - 100), 2)
                    End If
                End With
        End Select
    End Sub

    Protected Overrides Function GetValueControlNames() As List(Of String)
        Dim ret As List(Of String) = MyBase.GetValueControlNames()
        ret.AddRange({"DETAIL_SaldoBC_PreviousYear", "DETAIL_PercentChange"}.ToList())
        Return ret
    End Function
End Class
End Namespace
