' Subreport that hides its Detail section for any row whose AccountContact_ID is 0. Its data
' binder adds nothing to the base binder.
Namespace Reports.ActiveReport.Reports.Accounts

Public Class BusinessPartnerSubreport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

    Protected Overrides Sub OnFormat(Section As ARSections.ARSection)
        MyBase.OnFormat(Section)

        ' The index is read one-based, so 0 means there is no current row and formatting is
        ' skipped; index 1 reads row 0.
        If TableDetailRowIndex > 0 Then
            Select Case Section.Name
                Case "Detail"
                    Dim AccountContactID As Long = CType(TableDetail.GetValue(TableDetailRowIndex - 1, "AccountContact_ID"), Long)

                    Section.Visible = (AccountContactID <> 0)

            End Select

        End If

    End Sub

End Class

Public Class DataBusinessPartnerSubreport
    Inherits DataBinder


End Class
End Namespace
