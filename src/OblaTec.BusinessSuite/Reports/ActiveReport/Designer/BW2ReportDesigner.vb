' Hosts an ActiveReports section-report designer with fixed grid, unit and snapping settings, and
' opens a report at construction. Loading falls back in stages: the given report file first, then
' an existing template file, and finally a new blank A4 portrait report from CreateReport.
' QueryActionEnabled turns string menu keys into base designer action checks and adds two local
' rules: a cap on group headers and protection of the Detail section from deletion.
Imports System.ComponentModel.Design
Imports GrapeCity.ActiveReports.Design
Imports GrapeCity.ActiveReports.SectionReportModel
Imports GrapeCity.ActiveReports.Document.Section
Imports System.Drawing.Printing
Imports System.IO

Namespace Reports.ActiveReport.Designer

    Friend Class BW2ReportDesigner
        Inherits GrapeCity.ActiveReports.Design.Designer

#Region "new"

        Public Sub New(ReportFile As String, Optional TemplatePath As String = "")

            Name = "Designer"
            MyBase.DesignerUnits = MeasurementUnits.Centimeters
            MyBase.GridX = 10
            MyBase.GridY = 10
            Dock = System.Windows.Forms.DockStyle.None
            TabIndex = 0
            MyBase.DrawGrid = True
            MyBase.IsDirty = False
            MyBase.LockControls = False
            MyBase.ShowDataSourceIcon = False
            MyBase.SnapGrid = True
            MyBase.ToolBoxItem = Nothing

            ' Any exception from loading the report file triggers the fallback, so a missing or
            ' unreadable file ends up on the template or on a blank report rather than failing
            ' construction.
            Try
                Dim f As FileInfo = New FileInfo(ReportFile)
                LoadReport(f)
            Catch ex As Exception
                If File.Exists(TemplatePath) Then
                    Try
                        Dim f As FileInfo = New FileInfo(TemplatePath)
                        LoadReport(f)
                    Catch ex2 As Exception
                        ' A template that exists but cannot be loaded also ends in a blank report.
                        CreateReport()
                    End Try
                Else
                    CreateReport()
                End If
            End Try

        End Sub


#End Region

        ''' <summary>
        ''' Replaces the current report, so it is meant for a fresh start and not for resetting an
        ''' open report's settings.
        ''' </summary>
        Public Sub CreateReport()
            MyBase.NewReport()

            Dim sr = Report
            sr.PageSettings.Orientation = PageOrientation.Portrait
            sr.PageSettings.PaperKind = PaperKind.A4
            ' Print width is set to the paper width minus the left and right margins, so the body
            ' fills the page between the margins.
            sr.PrintWidth = sr.PageSettings.PaperWidth - sr.PageSettings.Margins.Left - sr.PageSettings.Margins.Right
        End Sub

#Region "Actions"
        Friend Overloads Function QueryActionEnabled(ByVal MItemKey As String) As Boolean
            If MItemKey = "Section.ReportSection" Then
                Return MyBase.QueryActionEnabled(DesignerAction.ReportSection)
            ElseIf MItemKey = "Section.PageSection" Then
                Return MyBase.QueryActionEnabled(DesignerAction.PageSection)
            ElseIf MItemKey = "Section.GroupSection" Then
                Dim i As Integer = 0
                Dim esr As GrapeCity.ActiveReports.SectionReport
                esr = Report
                ' Counts group headers and disables adding another once 15 exist; with 14 the base
                ' check decides.
                For k As Integer = 0 To esr.Sections.Count - 1
                    Select Case esr.Sections(k).Type
                        Case SectionType.GroupHeader
                            i += 1
                            If i >= 15 Then
                                Return False
                            End If
                    End Select
                Next

                Return MyBase.QueryActionEnabled(DesignerAction.GroupSection)
            ElseIf MItemKey = "Section.Paste" Then
                Return MyBase.QueryActionEnabled(DesignerAction.Paste)
            ElseIf MItemKey = "Section.Delete" Then
                ' Ignores the base designer: delete is allowed when nothing is selected or the
                ' first selected item is not the Detail section.
                Return MyBase.Selection.Count <= 0 OrElse Not (TypeOf MyBase.Selection.Item(0) Is Detail)
            ElseIf MItemKey = "Control.Cut" Then
                Return MyBase.QueryActionEnabled(DesignerAction.Cut)
            ElseIf MItemKey = "Control.Copy" Then
                Return MyBase.QueryActionEnabled(DesignerAction.Copy)
            ElseIf MItemKey = "Control.Paste" Then
                Return MyBase.QueryActionEnabled(DesignerAction.Paste)
            ElseIf MItemKey = "Control.Delete" Then
                Return MyBase.QueryActionEnabled(DesignerAction.Delete)
            ElseIf MItemKey = "Control.FormatBorder" Then
                Return MyBase.QueryActionEnabled(DesignerAction.FormatBorder)
            End If
            ' Unrecognised keys are always reported as disabled.
            Return False
        End Function

#End Region
    End Class

End Namespace
