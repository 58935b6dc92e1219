' Provides the data and layout classes for tax forms and VAT declaration details.
' DataTaxFormReport reads company, tax chart and VAT accounting ids in OnGettingSQL and fills them
' into the queries. After loading, it writes header values into master row 0 and evaluates the
' chart's formulas over the detail rows, storing one decimal column per structure code. The ids
' are kept in fields because OnGettingSQL must run before OnAfterGetData and FillFormulas read
' them. VatDeclarationDetails hides tax controls when its parent is the VAT declaration report.
Option Compare Text
Imports System.Linq
Imports OblaTec.BusinessSuite.Reports.ReportUtilities
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Financials


    Public Class TaxFormReport
        Inherits ReportBase

        Public Sub New(R As ReportEngine)
            MyBase.New(R)

        End Sub

    End Class

    Public Class DataTaxFormReport
        Inherits DataBinder

        ''' <summary>
        ''' The fields below stay 0 when their runtime property is missing. They are set in
        ''' OnGettingSQL and read again after data loads.
        ''' </summary>
        Private m_AccountCompanyId As Long
        Private m_TaxChartId As Long
        Private m_VatAccountId As Long

        Protected Overrides Sub OnGettingSQL()
            ' ContainsKey is checked first, so an absent key keeps the previous field value
            ' instead of reading a missing entry.
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then
                m_AccountCompanyId = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID"))
            End If

            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_TaxcodeChart_ID") Then
                m_TaxChartId = CLng(ReportEngine.RuntimeProperties.Item("Runtime_TaxcodeChart_ID"))
            End If

            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_VATAccounting_ID") Then
                m_VatAccountId = CLng(ReportEngine.RuntimeProperties.Item("Runtime_VATAccounting_ID"))
            End If

            ' Company and tax chart apply only to the detail query. The VAT accounting id goes
            ' into both queries.
            SQLDetail = Replace(SQLDetail, "[{ReportCompanyID}]", m_AccountCompanyId.ToString)
            SQLDetail = Replace(SQLDetail, "[{ReportTaxChartID}]", m_TaxChartId.ToString)
            SQLDetail = Replace(SQLDetail, "[{ReportVATAccountingID}]", m_VatAccountId.ToString)
            SQLMaster = Replace(SQLMaster, "[{ReportVATAccountingID}]", m_VatAccountId.ToString)
        End Sub

        Protected Overrides Sub OnAfterGetData()
            ' If either table is missing, nothing is written and no formulas are evaluated.
            If TableDetail IsNot Nothing AndAlso TableMaster IsNot Nothing Then
                If Not TableMaster.Columns.Exists("Runtime_Account_Company_Name") Then
                    TableMaster.Columns.Add("Runtime_Account_Company_Name")
                End If
                If Not TableMaster.Columns.Exists("Runtime_VATAccounting_ID") Then
                    TableMaster.Columns.Add("Runtime_VATAccounting_ID")
                End If
                If Not TableMaster.Columns.Exists("Runtime_AdditionalTitle") Then
                    TableMaster.Columns.Add("Runtime_AdditionalTitle")
                End If
                ' Adding one row when the master is empty makes the SetValue(0, …) calls below
                ' valid.
                If TableMaster.RowCount = 0 Then
                    TableMaster.Rows.Add(1)
                End If
                TableMaster.SetValue(0, "Runtime_Account_Company_Name", ReportEngine.GetItemTextMedium(m_AccountCompanyId))
                TableMaster.SetValue(0, "Runtime_VATAccounting_ID", m_VatAccountId)
                TableMaster.SetValue(0, "Runtime_AdditionalTitle", ReportEngine.RuntimeProperties.Item("Runtime_AdditionalTitle"))

                ' This runs after master row 0 exists, because FillFormulas writes its results
                ' into that row.
                FillFormulas()
            End If
        End Sub

        Private Sub FillFormulas()
            Try
                ' The "Or 0=" clause means a chart id of 0 matches every chart, and TOP 1 then
                ' picks a single one. Structures are joined to formulas where Formula_ID equals
                ' TaxCodeStructure_ID.
                Dim ftable = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable("SELECT TaxcodeStructure_Code, Formula_ID, Formula_Expression FROM terpTaxcodesStructures INNER JOIN terpFormulas ON Formula_ID=TaxCodeStructure_ID WHERE TaxcodeStructure_TaxcodeChart_ID = (SELECT TOP 1 TaxcodeChart_ID FROM terpTaxcodesCharts WHERE TaxcodeChart_ID=" & m_TaxChartId & " Or 0=" & m_TaxChartId & ")")
                If ftable IsNot Nothing AndAlso ftable.RowCount > 0 Then
                    ' Maps the formula names BaseAmount and AmountCalculated to the detail table
                    ' columns the evaluator reads.
                    Dim fieldValueMap As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    fieldValueMap.Add("BaseAmount", "Taxcode_BaseAmount")
                    fieldValueMap.Add("AmountCalculated", "Taxcode_AmountCalculated")
                    Dim taxCodeEvaluator As MathEvaluator.ExpressionEvaluator = New MathEvaluator.ExpressionEvaluator(Globalization.CultureInfo.InvariantCulture, fieldValueMap, "Taxcode_Id", True, "Taxcode_BaseAmount")
                    Dim formulas As Dictionary(Of Long, String) = New Dictionary(Of Long, String)
                    For i = 0 To ftable.RowCount - 1
                        Dim formula As String = CStr(ftable.GetValue(i, "Formula_Expression"))
                        Dim formulatId As Long = CLng(ftable.GetValue(i, "Formula_ID"))
                        ' Formulas are keyed by id. A repeated Formula_ID makes Dictionary.Add
                        ' throw, which the Catch below logs, and then no formula columns are
                        ' written.
                        formulas.Add(formulatId, formula)
                    Next
                    ' The result is looked up by formula id in the loop below. Each structure code
                    ' becomes a decimal master column holding its value in row 0.
                    Dim result = taxCodeEvaluator.Evaluate(formulas, TableDetail)
                    For i = 0 To ftable.RowCount - 1
                        Dim formulaId As Long = CLng(ftable.GetValue(i, "Formula_ID"))
                        Dim formulaColumn As String = CStr(ftable.GetValue(i, "TaxcodeStructure_Code"))
                        Dim formulaValue As Decimal = result(formulaId)
                        TableMaster.Columns.Add(formulaColumn, BW2Global.DataTypeEnum.tDecimal)
                        TableMaster.SetValue(0, formulaColumn, formulaValue)
                    Next
                End If
            Catch ex As Exception
                ' Any failure is logged and swallowed, so the report still renders, with whatever
                ' formula columns were added before the error.
                ReportEngine.Portal.Trace.Log(ex, Me)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Class VatDeclarationDetails.
    ''' </summary>
    Public Class VatDeclarationDetails
        Inherits ReportBase

        ''' <summary>
        ''' Initializes a new instance of the <see cref="VatDeclarationDetails"/> class.
        ''' </summary>
        ''' <param name="R">The r.</param>
        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

        ''' <summary>
        ''' When overridden in a derived class, is called when a section is formatted.
        ''' </summary>
        ''' <param name="Section">The section.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnFormat(Section As ARSections.ARSection)
            ' Base formatting runs first, then the visibility rule.
            MyBase.OnFormat(Section)
            ' The ReportGUID comparison ignores case. On a match, every control in the section
            ' whose name ends in "_Tax" (also case-insensitive) is hidden.
            If ParentReport IsNot Nothing AndAlso String.Equals(ParentReport.ReportEngine.ReportGUID, Nortavex.Business.Constants.Finance.Reports.VatDeclaration.Guid, StringComparison.InvariantCultureIgnoreCase) Then
                For i = 0 To Section.Controls().Count() - 1
                    Dim Ctrl = Section.Controls()(i)
                    If Ctrl.Name.EndsWith("_Tax", StringComparison.InvariantCultureIgnoreCase) Then
                        Ctrl.Visible = False
                    End If
                Next
            End If
        End Sub
    End Class

End Namespace
