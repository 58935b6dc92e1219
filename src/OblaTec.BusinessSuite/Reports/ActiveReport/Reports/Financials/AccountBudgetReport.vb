' Chart-of-accounts report variant that adds budget columns. It extends the base class's text and
' value control name lists, so the shared Detail formatting also styles the type, special and
' company-currency text boxes and the four budget and balance value boxes.
Option Explicit On

Namespace Reports.ActiveReport.Reports.Financials

    Public Class AccountBudgetReport
        Inherits ChartOfAccountsReportBase

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        ''' <summary>
        ''' Base names come first, then the extra ones. Every name must match a TextBox control in
        ''' the Detail section, because the base class casts each one to a TextBox.
        ''' </summary>
        Protected Overrides Function GetTextControlNames() As List(Of String)
            Dim result As List(Of String) = MyBase.GetTextControlNames()
            result.AddRange((New String() {"DETAIL_Type",
                                                "DETAIL_Special",
                                                "DETAIL_CompanyCurrency"}).ToList())
            Return result
        End Function

        Protected Overrides Function GetValueControlNames() As List(Of String)
            Dim value As List(Of String) = MyBase.GetValueControlNames()
            value.AddRange((New String() {"DETAIL_Budget",
                                                  "DETAIL_BudgetTotal",
                                                  "DETAIL_CurrentAccountBalance",
                                                  "DETAIL_EstimatedAccountBalance"}).ToList)
            Return value
        End Function
    End Class

End Namespace
