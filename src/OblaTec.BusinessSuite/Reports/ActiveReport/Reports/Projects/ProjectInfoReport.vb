' Shows, hides and colours sections of a project information report while it is formatted. From
' the second detail row on, the previous row's ProjectTask_BOID decides whether group headers 2 to
' 6 or the detail section are shown. A visible detail section has its text controls recoloured
' with the font colour of the rule attached to the row's status.
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports.Base
Imports OblaTec.BW2Browser
Imports System.Linq
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Projects
Public Class ProjectInfoReport
    Inherits _ProjectBaseReport

#Region " CONSTRUCTOR "

    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub

#End Region

#Region " ON FORMAT "

    Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)
        MyBase.OnFormat(Section)

        ' Reads the row before TableDetailRowIndex, so nothing changes while the index is 0.
        If TableDetailRowIndex > 0 Then
            ' True when that row's BOID belongs to the group identified by the fixed GUID.
            Dim HeaderVisibility As Boolean = _
                ReportEngine.Portal.IsBOIDInGroup( _
                    TableDetail.GetValue(TableDetailRowIndex - 1, "ProjectTask_BOID"), _
                    "41b15e4b-6c18-4ff3-a376-4d335ce94839")
            ' Group headers 2 to 6 are shown only outside that group, and the detail section only
            ' inside it. Other sections return unchanged, so only Detail reaches the colouring
            ' below.
            Select Case Section.Name
                Case "GroupHeader2", "GroupHeader3", "GroupHeader4", "GroupHeader5", "GroupHeader6"
                    Section.Visible = Not HeaderVisibility
                    Exit Sub
                Case "Detail"
                Case Else
                    Exit Sub
            End Select

            Section.Visible = HeaderVisibility

            If Section.Visible Then
                Dim fld As ReportBase.ARControls.ARControl
                ' This control holds the status GUID. A missing or empty value leaves all colours
                ' as they are.
                fld = Section.Controls().Item("DETAIL_StatusID")

                If fld Is Nothing = False AndAlso fld.Value Is Nothing = False _
                AndAlso CStr(fld.Value) <> "" Then
                    Dim StatusID As Long = ReportEngine.Portal.GetItemIDbyGUID(CStr(fld.Value))
                    Dim ItemRule As ItemRuleCache.Rule = _
                        ReportEngine.Portal.GridItemRules.GetItemRule(StatusID)

                    Dim TextColor As System.Drawing.Color
                    ' When no rule exists for the status, text falls back to black.
                    If ItemRule Is Nothing = False Then
                        TextColor = ItemRule.FontColor
                    Else
                        TextColor = Color.Black
                    End If

                    ' Controls whose names start with LEAVE_ keep their colour, and only labels,
                    ' text boxes and rich text boxes are recoloured.
                    For iCtrl As Integer = 0 To Section.Controls().Count() - 1
                        Dim ctrl As ReportBase.ARControls.ARControl = Section.Controls()(iCtrl)

                        '//clear all SubReport from the style update
                        If Not ctrl.Name.StartsWith("LEAVE_") Then

                            '//Only set label,texbox and richtext box
                            If TypeOf ctrl.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.Label OrElse _
                            TypeOf ctrl.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.TextBox OrElse _
                            TypeOf ctrl.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.RichTextBox Then

                                ctrl.ForeColor = TextColor

                            End If
                        End If
                    Next
                End If
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
