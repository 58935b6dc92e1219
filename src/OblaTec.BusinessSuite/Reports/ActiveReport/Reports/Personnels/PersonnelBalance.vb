' Fills the first detail row with the employee's total work time from the workload service,
' counted from SqlDateTime.MinValue up to the master's DateUntil, and with the balance of actual
' hours against that total.
Imports System.Data.SqlTypes
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports Nortavex.Business.ResourceDisposition

Namespace Reports.ActiveReport.Reports.Personnels

    Public Class PersonnelBalance
        Inherits DataBinder

        Protected Overrides Sub OnAfterGetData()
            If TableDetail IsNot Nothing AndAlso TableDetail.RowCount <> 0 Then
                If TableMaster IsNot Nothing AndAlso TableMaster.RowCount <> 0 Then

                    Dim Personnel_ID = CType(TableMaster.GetValue(0, "Personnel_ID"), Long)
                    Dim DateUntil As Date = CType(TableMaster.GetValue(0, "DateUntil"), Date)
                    ' An empty DateUntil falls back to January 1 of the current year.
                    If DateUntil = Nothing Then DateUntil = New Date(Date.Now.Year, 1, 1)

                    Dim wlSvc As IEmployeeWorkload = EmployeeDispositionFactory.WorkloadInstance
                    With wlSvc
                        .Load(SqlDateTime.MinValue.Value, DateUntil, {Personnel_ID})

                        Dim total = wlSvc.GetTotalWorkTime(SqlDateTime.MinValue.Value, DateUntil, Personnel_ID, False)
                        Dim TotalQuantity As Decimal = CType(total.TotalHours, Decimal)
                        Dim ActualsQuantity As Decimal = CType(TableDetail.GetValue(0, "ActualHours"), Decimal)

                        TableDetail.SetValue(0, "TotalHours", TotalQuantity)
                        ' The balance is actual hours minus total hours: 150 actual and 160 total
                        ' give -10. Only detail row 0 is written.
                        TableDetail.SetValue(0, "BalanceHours", ActualsQuantity - TotalQuantity)

                    End With
                End If
            End If
        End Sub

    End Class
End Namespace
