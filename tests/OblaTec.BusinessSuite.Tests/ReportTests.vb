Imports System.IO
Imports OblaTec.BusinessSuite.Reports

''' <summary>
''' A report run exported to PDF: ReportEngine reads the report's definition from the portal's item
''' cache and its layout from the download folder, its data binder reads the rows, and the section
''' report (GrapeCity stand-in) is run and exported.
''' </summary>
Public Class ReportTests

    Private Const ReportGuid As String = "7a1e0c55-0d7b-4c1e-9d7e-3f2b6c0a9b16"

    <Fact>
    Public Sub AReportRunForItsRowsIsExportedAsPdf()
        Dim portal = LoggedInPortal.Begin()
        Dim layout As String = "<Report Name=""Accounts"" PrintWidth=""6""><Section Type=""Detail"" Name=""Detail"" Height=""0.3"">" &
            "<Control Type=""TextBox"" Name=""txtName"" Left=""0"" Top=""0"" Width=""3"" Height=""0.25"" DataField=""Detail.Account_Name""></Control></Section></Report>"
        ' The layout as the last download left it; the engine joins its paths with backslashes, and
        ' the layout reader reads them as slashes: both spellings are written.
        Dim file As String = ReportEngine.GetDownloadFolder(portal) & ReportGuid & ".rpx"
        For Each name As String In {file, file.Replace("\"c, "/"c)}
            Directory.CreateDirectory(Path.GetDirectoryName(name))
            IO.File.WriteAllText(name, layout)
        Next
        LoggedInPortal.Cached("c056d7b0-5fdc-4404-a16e-4de358242596", 3001, 900, ReportGuid,
            "Report_Name", "Accounts", "Report_LayoutHash", DefinitionBase.GetLayoutHash(layout),
            "Report_SQLDetail", "SELECT Account_Name FROM terpAccounts", "Report_PrinterCountOfCopies", "1",
            "Report_BusinessObject_ID", "", "Report_BusinessSolution_GUID", "", "Report_Classname", "", "Report_DataBinderClassname", "",
            "Report_SQLMaster", "", "Report_SecurityGroup_Guid", "", "Report_Type_Dimension_ID", "", "Report_Template_Report_PDF_ID", "",
            "Report_Template_Report_ID", "", "Report_AutomationConfigurationXML", "", "Report_PrinterCode", "", "Report_PrinterCopyCode", "",
            "Report_CaptionKey01", "", "Report_CaptionKey02", "", "Report_CaptionKey03", "")
        LoggedInPortal.Rows("FROM terpAccounts", "Account_Name", "Muster AG", "Beispiel GmbH")
        Dim pdf As String = Path.GetTempFileName()
        Using engine As New ReportEngine(LoggedInPortal.OpenedItem(1, 0), ReportGuid, New Long() {})
            engine.SaveReportAs(pdf, ReportEngine.ReportSaveType.PDF)
            ' One page with a detail line per row.
            Dim page = Assert.Single(engine.ActiveReportReportBinder.Document.InnerDocument.Pages)
            Assert.Equal("Muster AG" & Environment.NewLine & "Beispiel GmbH", page.Text)
        End Using
        Assert.StartsWith("%PDF", IO.File.ReadAllText(pdf))
        IO.File.Delete(pdf)
    End Sub
End Class
