' Open debtor items report that also filters by how long items have been due. The day count is
' substituted into the detail query and, after loading, copied into a master column for display.
Option Compare Text
Imports OblaTec.BW2Browser.ArchiveDocument
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Reports.ReportUtilities


Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataOpenDebtorItemsToDunReport
        Inherits DataOpenDebtorItemsReport

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()
            ' The column is added only when it does not exist yet, so repeated loads do not add it
            ' twice.
            If Not TableMaster.Columns.Exists("Runtime_DueSinceDays") Then
                TableMaster.Columns.Add("Runtime_DueSinceDays", DataTypeEnum.tInteger)
            End If
            ' Only the first master row gets the value. An empty master table gets none.
            If TableMaster.RowCount > 0 Then
                TableMaster.SetValue(0, "Runtime_DueSinceDays", CInt(ReportEngine.RuntimeProperties.Item("Runtime_DueSinceDays")))
            End If
        End Sub

        Protected Overrides Sub OnGettingSQL()
            MyBase.OnGettingSQL()
            ' Only the detail query has this placeholder; the master query is not touched.
            SQLDetail = Replace(SQLDetail, "[{ReportDueSinceDays}]", CStr(ReportEngine.RuntimeProperties.Item("Runtime_DueSinceDays")))
        End Sub

    End Class

End Namespace
