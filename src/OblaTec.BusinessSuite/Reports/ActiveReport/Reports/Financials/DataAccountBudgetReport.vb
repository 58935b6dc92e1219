' Data binder for the account budget report. Before the SQL runs, it reads two runtime filter
' strings from the report engine and the date and dimension filters from the business item. It
' stores the filter strings as business item properties and passes SQLDetail through ReplaceSQL.
' After the tables are filled, it gives every detail row a display code and ID, computes order and
' outline codes over the structure tree, and runs the budget calculation with the first master
' row's budget header. The filter fields filled in the first phase carry the selected filters into
' the second.
Option Explicit On
Imports OblaTec.BusinessSuite.Financials.Budgets
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataAccountBudgetReport
        Inherits DataBinder

        ''' <summary>
        ''' Filter fragments taken from the engine's runtime properties and written to the business
        ''' item before the detail SQL is rewritten.
        ''' </summary>
        Private m_Runtime_FinancialDocumentItemWhere As String
        Private m_Runtime_FinancialAccountTypeFilter As String

        ''' <summary>
        ''' Filter values copied from the business item. Each keeps its default when the property is
        ''' missing or Nothing, and all are passed to the budget calculation.
        ''' </summary>
        Private m_Filter_DateFrom As Date
        Private m_Filter_DateTo As Date
        Private m_Filter_CostUnit_ID As Long
        Private m_Filter_BusinessUnit_Dimension_ID As Long
        Private m_Filter_ProfitCenter_Dimension_ID As Long
        Private m_Filter_Project_ID As Long
        Private m_Filter_Personnel_ID As Long

        ''' <summary>
        ''' The ID and parent columns describe the structure tree; the local order column is passed
        ''' to UpdateWBSCode along with them.
        ''' </summary>
        Private m_IDColumn As String = "FinancialAccountStructure_ID"

        Private m_HierarchicalParentColumn As String = "FinancialAccountStructure_Parent_FinancialAccountStructure_ID"
        Private m_HierarchicalLocalOrderColumn As String = "FinancialAccountStructure_NodeOrder"
        Private m_AccountChartID As Long

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''' <summary>
        '''Do your stuff here before the SQL Statement will be executed.
        ''' </summary>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Protected Overrides Sub OnGettingSQL()

            ' Runtime properties are optional; when one is absent, the field stays Nothing and
            ' receives the default below.
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Report_FinancialDocumentItemWhere") Then
                m_Runtime_FinancialDocumentItemWhere = CType(ReportEngine.RuntimeProperties("Runtime_Report_FinancialDocumentItemWhere"), String)
            End If

            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Report_FinancialAccountTypeFilter") Then
                m_Runtime_FinancialAccountTypeFilter = CType(ReportEngine.RuntimeProperties("Runtime_Report_FinancialAccountTypeFilter"), String)
            End If

            ' Filters are read only when the engine has a business item; otherwise they keep their
            ' defaults.
            If Not (ReportEngine.BusinessItem Is Nothing) Then
                FillDateVariable(m_Filter_DateFrom, "Filter_DateFrom")
                FillDateVariable(m_Filter_DateTo, "Filter_DateTo")

                FillLongVariable(m_Filter_CostUnit_ID, "Filter_CostUnit_ID")
                FillLongVariable(m_Filter_BusinessUnit_Dimension_ID, "Filter_BusinessUnit_Dimension_ID")
                FillLongVariable(m_Filter_ProfitCenter_Dimension_ID, "Filter_ProfitCenter_Dimension_ID")
                FillLongVariable(m_Filter_Project_ID, "Filter_Project_ID")
                FillLongVariable(m_Filter_Personnel_ID, "Filter_Personnel_ID")
            End If

            ' Empty or missing fragments are replaced by the literal text ' AND ' with its quotes,
            ' so the business item property is never left empty.
            If String.IsNullOrEmpty(m_Runtime_FinancialDocumentItemWhere) Then
                m_Runtime_FinancialDocumentItemWhere = "' AND '"
            End If

            If String.IsNullOrEmpty(m_Runtime_FinancialAccountTypeFilter) Then
                m_Runtime_FinancialAccountTypeFilter = "' AND '"
            End If

            ' The properties are created as string properties when missing, then overwritten on
            ' every run, so a repeated run does not keep earlier values.
            If Not m_RE.BusinessItem.Properties.Exists("Runtime_FinancialDocumentItemWhere") Then
                m_RE.BusinessItem.Properties.Add("Runtime_FinancialDocumentItemWhere", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            End If

            If Not m_RE.BusinessItem.Properties.Exists("Runtime_FinancialAccountTypeFilter") Then
                m_RE.BusinessItem.Properties.Add("Runtime_FinancialAccountTypeFilter", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            End If

            m_RE.BusinessItem.Properties("Runtime_FinancialDocumentItemWhere").ManagedValue = m_Runtime_FinancialDocumentItemWhere
            m_RE.BusinessItem.Properties("Runtime_FinancialAccountTypeFilter").ManagedValue = m_Runtime_FinancialAccountTypeFilter

            ' Runs after both properties are set, so the detail SQL is rewritten with this run's
            ' filter values in place.
            Me.SQLDetail = Me.ReplaceSQL(Me.SQLDetail, Nothing, False)

        End Sub

        ''' <summary>
        ''' ByRef, so the caller's field is written directly. A missing property or a Nothing value
        ''' leaves the field untouched, and CType throws if the value cannot be converted to Date.
        ''' </summary>
        Private Sub FillDateVariable(ByRef variable As Date, ByVal propertyName As String)
            If Me.ReportEngine.BusinessItem.Properties.Exists(propertyName) Then
                If Not (Me.ReportEngine.BusinessItem.Properties(propertyName).Value Is Nothing) Then
                    variable = CType(Me.ReportEngine.BusinessItem.Properties(propertyName).Value, Date)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same pattern as FillDateVariable for Long values; an absent filter stays 0.
        ''' </summary>
        Private Sub FillLongVariable(ByRef variable As Long, ByVal propertyName As String)
            If Me.ReportEngine.BusinessItem.Properties.Exists(propertyName) Then
                If Not (Me.ReportEngine.BusinessItem.Properties(propertyName).Value Is Nothing) Then
                    variable = CType(Me.ReportEngine.BusinessItem.Properties(propertyName).Value, Long)
                End If
            End If
        End Sub


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''' <summary>
        '''Do your stuff here after the datatables are filled.
        ''' </summary>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Protected Overrides Sub OnAfterGetData()
            Dim localOrderColumn As String = m_HierarchicalLocalOrderColumn

            If Not TableDetail Is Nothing Then
                ' Columns are added only when missing, so the method also works on a table that
                ' already has them.
                If Not TableDetail.Columns.Exists("Structure_Code") Then
                    TableDetail.Columns.Add("Structure_Code", DataTypeEnum.tString)
                End If

                If Not TableDetail.Columns.Exists("Structure_Code_Text") Then
                    TableDetail.Columns.Add("Structure_Code_Text", DataTypeEnum.tLong)
                End If

                For i As Integer = 0 To TableDetail.RowCount - 1
                    Dim code As String = CType(TableDetail.GetValue(i, "FinancialAccountStructure_Code"), String)

                    ' Rows without a structure code take the account code and account ID; rows
                    ' with a structure code keep that code and the structure ID.
                    If String.IsNullOrEmpty(code) Then
                        TableDetail.SetValue(i, "Structure_Code", CType(TableDetail.GetValue(i, "FinancialAccount_Code"), String))
                        TableDetail.SetValue(i, "Structure_Code_Text", CType(TableDetail.GetValue(i, "FinancialAccountStructure_FinancialAccount_ID"), String))
                    Else
                        TableDetail.SetValue(i, "Structure_Code", code)
                        TableDetail.SetValue(i, "Structure_Code_Text", CType(TableDetail.GetValue(i, "FinancialAccountStructure_ID"), String))
                    End If
                Next

                ' Order and outline codes are computed over the whole table after the loop and
                ' before the budget calculation.
                TableUtilities.UpdateLevelOrder(TableDetail, m_IDColumn, m_HierarchicalParentColumn)
                TableUtilities.UpdateWBSCode(TableDetail, m_IDColumn, m_HierarchicalParentColumn, localOrderColumn)

                Dim companyId As Long = 0
                Dim calcData As FinancialAccountBudgetCalculationData = Nothing
                ' Without a master row or business item, calcData stays Nothing and companyId
                ' stays 0, and both are still passed to the calculation.
                If Not TableMaster Is Nothing AndAlso TableMaster.RowCount > 0 AndAlso Not ReportEngine.BusinessItem Is Nothing Then
                    companyId = CType(TableMaster.GetValue("FinancialAccountBudget_Company_ID"), Long)
                    ' The budget ID and budget end date come from the first master row. The period
                    ' and the cost unit, business unit, profit centre, project and personnel
                    ' filters come from the fields filled in OnGettingSQL.
                    calcData = New FinancialAccountBudgetCalculationData(CType(TableMaster.GetValue("FinancialAccountBudget_ID"), Long),
                                                                         m_Filter_DateFrom,
                                                                         m_Filter_DateTo,
                                                                         CType(TableMaster.GetValue("FinancialAccountBudget_DateTo"), Date),
                                                                         m_Filter_CostUnit_ID,
                                                                         m_Filter_BusinessUnit_Dimension_ID,
                                                                         m_Filter_ProfitCenter_Dimension_ID,
                                                                         m_Filter_Project_ID,
                                                                         m_Filter_Personnel_ID)
                End If

                ' Called for every non-null detail table, including when calcData is Nothing.
                FinancialAccountBudget.CalculateBudgetForTable(TableDetail, ReportEngine.Portal, calcData, companyId)
            End If
        End Sub
    End Class

End Namespace
