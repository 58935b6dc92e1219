Imports System.IO
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.Reports

''' <summary>
''' Financial reports as the client runs them: ReportEngine reads the report's definition from the
''' portal's item cache and its layout from the download folder, and the report class formats the
''' rows its data binder reads.
''' </summary>
Public Class FinancialReportTests

    Private Const ReportGuid As String = "5c0e7f2a-8d41-4b6e-a3f9-1e2d7c4b0a48"

    ''' <summary>A report of the given class with the given layout as the last download left it.</summary>
    Private Shared Function Report(reportClass As Type, sqlDetail As String, layout As String) As ReportEngine
        Dim portal = LoggedInPortal.Portal()
        ' The engine joins its paths with backslashes and the layout reader reads them as slashes:
        ' both spellings are written.
        Dim file As String = ReportEngine.GetDownloadFolder(portal) & ReportGuid & ".rpx"
        For Each name As String In {file, file.Replace("\"c, "/"c)}
            Directory.CreateDirectory(Path.GetDirectoryName(name))
            IO.File.WriteAllText(name, layout)
        Next
        ' The client registers the classes of its folder's assemblies by name at start.
        Dim names = CType(GetType(OblaTec.BW2Browser.BusinessObjects.BusinessItems).GetField("m_typenames", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(portal.Application.BusinessItems), IDictionary(Of String, Type))
        names(reportClass.FullName) = reportClass
        names(GetType(ActiveReport.DataBinder).FullName) = GetType(ActiveReport.DataBinder)
        LoggedInPortal.Cached("c056d7b0-5fdc-4404-a16e-4de358242596", 3001, 901, ReportGuid,
            "Report_Name", "R", "Report_LayoutHash", DefinitionBase.GetLayoutHash(layout), "Report_DataBinderClassname", GetType(ActiveReport.DataBinder).FullName,
            "Report_SQLMaster", "", "Report_SQLDetail", sqlDetail, "Report_PrinterCountOfCopies", "1",
            "Report_BusinessObject_ID", "", "Report_BusinessSolution_GUID", "", "Report_Classname", reportClass.FullName, "Report_SecurityGroup_Guid", "",
            "Report_Type_Dimension_ID", "", "Report_Template_Report_PDF_ID", "", "Report_Template_Report_ID", "", "Report_AutomationConfigurationXML", "",
            "Report_PrinterCode", "", "Report_PrinterCopyCode", "", "Report_CaptionKey01", "", "Report_CaptionKey02", "", "Report_CaptionKey03", "")
        Return New ReportEngine(LoggedInPortal.OpenedItem(GetType(OblaTec.BusinessSuite.Accounts.AccountSearch), 1, 0), ReportGuid, New Long() {})
    End Function

    Private Shared Function TextBox(name As String, left As Single, field As String) As String
        Return "<Control Type=""TextBox"" Name=""" & name & """ Left=""" & left & """ Top=""0"" Width=""0.5"" Height=""0.25"" DataField=""" & field & """></Control>"
    End Function

    ''' <summary>
    ''' A grouping row of the account budget report whose level dimension is missing takes its level
    ''' from its code: code 12 is a level-2 structure row, shown with its structure name.
    ''' </summary>
    <Fact>
    Public Sub AGroupingRowWithoutLevelDimensionShowsItsStructure()
        LoggedInPortal.Begin()
        LoggedInPortal.Known(Constants.Finance.Objects.GeneralLedgerGrouping.Guid, 5001)
        LoggedInPortal.Known(Constants.Finance.Objects.GeneralLedgerFormula.Guid, 5002)
        ' The six report level dimensions; the row's detail level (0) is none of them.
        Dim levelDimensions = {Constants.Common.Dimensions.ReportLevel1, Constants.Common.Dimensions.ReportLevel2, Constants.Common.Dimensions.ReportLevel3,
                               Constants.Common.Dimensions.ReportLevel4, Constants.Common.Dimensions.ReportLevel5, Constants.Common.Dimensions.ReportLevel6}
        For i As Integer = 0 To levelDimensions.Length - 1
            LoggedInPortal.Known(levelDimensions(i).Guid, 5101 + i)
        Next
        LoggedInPortal.Rows("FROM terpFinancialAccountStructures", "Code, DetailLevel, Structure, Account, BOID", "12", 0L, "Current assets", "", 5001L)
        Dim controls As String = TextBox("DETAIL_Level", 0, "Detail.Code") & TextBox("DETAIL_DetailLevel", 0.5F, "Detail.DetailLevel") &
            TextBox("DETAIL_Structure", 1, "Detail.Structure") & TextBox("DETAIL_Account", 1.5F, "Detail.Account") & TextBox("DETAIL_BOID", 2, "Detail.BOID")
        ' The budget report's own columns, empty for this row.
        For Each name In {"DETAIL_Type", "DETAIL_Special", "DETAIL_CompanyCurrency", "DETAIL_Budget", "DETAIL_BudgetTotal", "DETAIL_CurrentAccountBalance", "DETAIL_EstimatedAccountBalance"}
            controls &= TextBox(name, 3, "Detail.Nothing")
        Next
        Dim layout As String = "<Report Name=""Budget"" PrintWidth=""6""><Section Type=""Detail"" Name=""Detail"" Height=""0.3"">" & controls & "</Section></Report>"
        Using engine = Report(GetType(ActiveReport.Reports.Financials.AccountBudgetReport), "SELECT Code, DetailLevel, Structure, Account, BOID FROM terpFinancialAccountStructures", layout)
            engine.RunReport()
            Assert.Contains("Current assets", engine.ActiveReportReportBinder.Document.InnerDocument.Pages(0).Text)
        End Using
    End Sub
End Class
