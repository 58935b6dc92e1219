' Reminder report that appends a payment-part report when the current business item is a
' SalesReminder with a nonzero payment-part report id. Otherwise it uses the base list of appended
' reports.
Imports OblaTec.BusinessSuite.Financials.Debtors

Namespace Reports.ActiveReport.Reports.Financials

    Public Class ReminderAppendPaymentPartReport
        Inherits ReminderReport

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

        Public Overrides ReadOnly Property AppendReportIds As IEnumerable(Of Long)
            Get
                ' TryCast returns Nothing for other item types, which falls through to the base
                ' list. An id of 0 also means there is no payment part.
                Dim ReminderObject As SalesReminder = TryCast(ReportEngine.BusinessItem, SalesReminder)
                If ReminderObject IsNot Nothing Then
                    Dim reportId As Long = ReminderObject.GetPaymentPartReportId
                    If reportId <> 0 Then
                        Return {reportId}
                    End If
                End If
                Return MyBase.AppendReportIds
            End Get
        End Property

    End Class

End Namespace
