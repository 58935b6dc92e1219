' The sub report shows or hides the BC_ controls of each GroupFooter1 by comparing the group's
' currency with the base currency control. The data binder adds a date-only copy of each service
' start date to the detail rows.
Imports DataTypeEnum = OblaTec.BW2Global.DataTypeEnum

Namespace Reports.ActiveReport.Reports.Services
    Public Class EfficiencyStatementSubReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
            MyBase.OnFormat(Section)

            If Section.Name = "GroupFooter1" Then
                ' Both currencies are read as strings and compared as text.
                Dim detailCurrency As String = CStr(Section.Controls.Item("Currency").Value())
                Dim bcCurrency As String = CStr(Section.Controls.Item("BC_Currency").Value())

                ' BC_ controls are shown for a foreign currency and hidden for the base
                ' currency, on every group footer.
                For j As Int32 = 0 To Section.Controls.Count - 1
                    Dim c As ARControls.ARControl = Section.Controls(j)
                    If c.Name.StartsWith("BC_") Then c.Visible = (detailCurrency <> bcCurrency)
                Next
            End If

        End Sub
    End Class

    Public Class DataEfficiencyStatementSubReport
        Inherits DataBinder

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnAfterGetData()
            ' MyBase.OnAfterGetData is not called here, so only this date column step runs after
            ' the data is fetched.
            If TableDetail.Columns.Exists("Service_DateStart") = True Then
                Dim DS_Index As Int32 = TableDetail.Columns.Column("Service_DateStart").Index
                Dim DSD As Int32 = 0
                If TableDetail.Columns.Exists("Service_DateStart_Date") = True Then
                    DSD = TableDetail.Columns.Column("Service_DateStart_Date").Index
                Else
                    DSD = TableDetail.Columns.Add("Service_DateStart_Date", DataTypeEnum.tDate).Index
                End If
                For i As Int32 = 0 To TableDetail.RowCount - 1
                    ' Drops the time part, so all rows of one day share the same
                    ' Service_DateStart_Date value.
                    TableDetail.SetValue(i, DSD, CDate(TableDetail.GetValue(i, DS_Index)).Date)
                Next
            End If
        End Sub

    End Class
End Namespace
