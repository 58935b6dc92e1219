Imports OblaTec.BW2Browser.baseclasses.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.Base.baseclasses.Info.Reports.ActiveReportsBase



Namespace Reports.ActiveReport.Reports.Financials
''' <summary>
''' Loads a chart of accounts' structure for printing. After the rows arrive, it computes hierarchy
''' data on the detail rows from their ID and parent columns, then puts the chart name and an extra
''' title on the first master row.
''' </summary>
Public Class DataAccountStructureReport
    Inherits DataBinder

#Region "Private Constants"
    ''' <summary>
    ''' Column names of the node ID, its parent node and its sibling order, passed to the
    ''' TableUtilities calls below.
    ''' </summary>
    Private m_IDColumn As String = "FinancialAccountStructure_ID"
    Private m_HierarchicalParentColumn As String = "FinancialAccountStructure_Parent_FinancialAccountStructure_ID"
    Private m_HierarchicalLocalOrderColumn As String = "FinancialAccountStructure_NodeOrder"
    Private m_AccountChartID As Long
#End Region

#Region "Protected Methods"
    Protected Overrides Sub OnGettingSQL()
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_AccountChart_ID") Then
            m_AccountChartID = CType(Me.ReportEngine.RuntimeProperties("Runtime_AccountChart_ID"), Long)
        End If

    End Sub

    Protected Overrides Sub OnAfterGetData()

        Dim lsOrderColumn As String = m_HierarchicalLocalOrderColumn
        If Not TableDetail Is Nothing Then
            ' Both helpers work on the detail table using the ID and parent columns; the WBS code
            ' step also gets the node-order column.
            TableUtilities.UpdateLevelOrder(TableDetail, m_IDColumn, m_HierarchicalParentColumn)
            TableUtilities.UpdateWBSCode(TableDetail, m_IDColumn, m_HierarchicalParentColumn, lsOrderColumn)

            If Not TableMaster.Columns.Exists("Runtime_Account_Chart_Name") Then TableMaster.Columns.Add("Runtime_Account_Chart_Name")
            If Not TableMaster.Columns.Exists("Runtime_AdditionalTitle") Then TableMaster.Columns.Add("Runtime_AdditionalTitle")

            ' Only the first master row gets the header values; an empty master table gets none.
            If TableMaster.RowCount > 0 Then
                TableMaster.SetValue(0, "Runtime_Account_Chart_Name", ReportEngine.GetItemTextMedium(m_AccountChartID))
                TableMaster.SetValue(0, "Runtime_AdditionalTitle", ReportEngine.RuntimeProperties("Runtime_AdditionalTitle"))
            End If
        End If
    End Sub
#End Region
End Class
End Namespace
