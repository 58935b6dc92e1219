' Colors the text of each detail row of an activities sub report with the font color of the grid
' item rule for that row's status, and hides the GroupFooter3 section when its remarks text is
' empty. OnFormat switches on the section name, so each case runs once for every formatted section
' of that name.
Namespace Reports.ActiveReport.Reports.Activities
    Public Class ActivitiesSubReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
            Select Case Section.Name
                Case "Detail"
                    Dim detailStatusId As ARControls.ARControl = Section.Controls("DETAIL_StatusID")

                    If detailStatusId IsNot Nothing AndAlso detailStatusId.Value IsNot Nothing Then
                        Dim dalStatusId As Int64 = 0
                        ' A failing GUID lookup is swallowed and leaves dalStatusId at 0. An empty
                        ' status value also skips the lookup. In both cases the row is still
                        ' colored, either by a rule stored for id 0 or in black.
                        Try
                            If CStr(detailStatusId.Value) <> "" Then
                                dalStatusId = ReportEngine.Portal.GetItemIDbyGUID(CStr(detailStatusId.Value))
                            End If
                        Catch ex As Exception
                        End Try
                        Dim gridItemRule As BW2Browser.ItemRuleCache.Rule = ReportEngine.Portal.GridItemRules.GetItemRule(dalStatusId)
                        Dim textColor As Drawing.Color

                        ' When no rule exists for the status, the text falls back to black. Rows
                        ' without a status control or value keep their current colors.
                        If gridItemRule IsNot Nothing Then
                            textColor = gridItemRule.FontColor
                        Else
                            textColor = Drawing.Color.Black
                        End If
                        For i As Int32 = 0 To Section.Controls.Count - 1
                            Dim c As ARControls.ARControl = Section.Controls(i)
                            ' Only Label, TextBox and RichTextBox controls are recolored. Lines,
                            ' pictures and other controls keep their own colors.
                            If (TypeOf c.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.Label) OrElse (TypeOf c.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.TextBox) OrElse (TypeOf c.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.RichTextBox) Then c.ForeColor = textColor
                        Next
                    End If

                Case "GroupFooter3"
                    Dim detailRemarks As ARControls.ARControl = Section.Controls("DETAIL_Remarks")
                    ' Visibility is changed only when the remarks control exists. Otherwise the
                    ' section keeps whatever visibility it already had.
                    If detailRemarks IsNot Nothing Then
                        Section.Visible = detailRemarks.Text <> ""
                    End If
            End Select
        End Sub
    End Class
End Namespace
