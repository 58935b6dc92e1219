' Opens the engine's report file as an Excel workbook with AccessMethod.Open and keeps the
' ReportEngine in a private field.
Namespace Reports.Excel
    Public Class TemplateViewer
        Inherits OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Workbook

        Private m_RE As ReportEngine

        Public Sub New(R As ReportEngine)
            MyBase.New(R.Portal, R.ReportFile, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
            m_RE = R
        End Sub

    End Class
End Namespace
