' Works like the creditor statement, but on open debtor items: it adds empty master fields for the
' account and contact name, then has AccountInfoHelper fill account information after loading.
Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataDebtorAccountStatementReport
        Inherits DataOpenDebtorItemsReport

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnAfterAddDataFields()
            MyBase.OnAfterAddDataFields()
            AddDataField(DataBinder.SQLType.Master, "RuntimeAccount", "", Nothing)
            AddDataField(DataBinder.SQLType.Master, "RuntimeAccountContactName", "", Nothing)
        End Sub

        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()
            AccountInfoHelper.AddAccountInfoToReportTables(Me)
        End Sub
    End Class
End Namespace
