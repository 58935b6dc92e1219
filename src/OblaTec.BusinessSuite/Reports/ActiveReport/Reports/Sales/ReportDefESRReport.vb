' Defines the ESR invoice report, which uses no anchor prefix for any section, and a reminder data
' report that cancels when several master rows are present.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Reports.Sales

    Public Class ESRReport
        Inherits InvoiceReport

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Function GetAnchorPrefix(ByVal Section As ReportBase.ARSections.ARSection) As String
            Return ""
        End Function

    End Class


    Public Class DataReminderESRReport
        Inherits DataESRReport

        Protected Overrides Sub OnGettingData()
            ' The RowCount > 0 test is implied by RowCount > 1, so this cancels with the
            ' NoPaymentSlip key whenever two or more master rows are present.
            If Me.TableMaster IsNot Nothing AndAlso Me.TableMaster.RowCount > 0 AndAlso Me.TableMaster.RowCount > 1 Then
                Throw New BW2CancelledException("CollectiveReminders.NoPaymentSlip")
            End If
        End Sub
    End Class
End Namespace
