Imports System.IO
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.Reports

''' <summary>
''' Reports as the client runs them: ReportEngine reads the report's definition from the portal's
''' item cache and its layout from the download folder, its data binder reads the rows, and the
''' section report (GrapeCity stand-in) is run and exported.
''' </summary>
Public Class ReportTests

    Private Const ReportGuid As String = "7a1e0c55-0d7b-4c1e-9d7e-3f2b6c0a9b16"

    ''' <summary>A report with the given layout as the last download left it, for an item of the given class.</summary>
    Private Shared Function Report(item As Type, dataBinder As Type, sqlMaster As String, sqlDetail As String, layout As String) As ReportEngine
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
        names(dataBinder.FullName) = dataBinder
        LoggedInPortal.Cached("c056d7b0-5fdc-4404-a16e-4de358242596", 3001, 900, ReportGuid,
            "Report_Name", "R", "Report_LayoutHash", DefinitionBase.GetLayoutHash(layout), "Report_DataBinderClassname", dataBinder.FullName,
            "Report_SQLMaster", sqlMaster, "Report_SQLDetail", sqlDetail, "Report_PrinterCountOfCopies", "1",
            "Report_BusinessObject_ID", "", "Report_BusinessSolution_GUID", "", "Report_Classname", "", "Report_SecurityGroup_Guid", "",
            "Report_Type_Dimension_ID", "", "Report_Template_Report_PDF_ID", "", "Report_Template_Report_ID", "", "Report_AutomationConfigurationXML", "",
            "Report_PrinterCode", "", "Report_PrinterCopyCode", "", "Report_CaptionKey01", "", "Report_CaptionKey02", "", "Report_CaptionKey03", "")
        Return New ReportEngine(LoggedInPortal.OpenedItem(item, 1, 0), ReportGuid, New Long() {})
    End Function

    Private Shared Function TextBox(name As String, left As Integer, field As String) As String
        Return "<Control Type=""TextBox"" Name=""" & name & """ Left=""" & left & """ Top=""0"" Width=""2"" Height=""0.25"" DataField=""" & field & """></Control>"
    End Function

    <Fact>
    Public Sub AReportRunForItsRowsIsExportedAsPdf()
        LoggedInPortal.Begin()
        LoggedInPortal.Rows("FROM terpAccounts", "Account_Name", "Muster AG", "Beispiel GmbH")
        Dim layout As String = "<Report Name=""Accounts"" PrintWidth=""6""><Section Type=""Detail"" Name=""Detail"" Height=""0.3"">" & TextBox("txtName", 0, "Detail.Account_Name") & "</Section></Report>"
        Dim pdf As String = Path.GetTempFileName()
        Using engine = Report(GetType(OblaTec.BusinessSuite.Accounts.AccountSearch), GetType(ActiveReport.DataBinder), "", "SELECT Account_Name FROM terpAccounts", layout)
            engine.SaveReportAs(pdf, ReportEngine.ReportSaveType.PDF)
            ' One page with a detail line per row.
            Dim page = Assert.Single(engine.ActiveReportReportBinder.Document.InnerDocument.Pages)
            Assert.Equal("Muster AG" & Environment.NewLine & "Beispiel GmbH", page.Text)
        End Using
        Assert.StartsWith("%PDF", IO.File.ReadAllText(pdf))
        IO.File.Delete(pdf)
    End Sub

    ''' <summary>
    ''' An invoice's totals as its printout shows them: a VAT line per rate (exclusive and inclusive),
    ''' the total over every rate, and the subtotal of a group of lines.
    ''' </summary>
    <Fact>
    Public Sub TheInvoiceShowsItsVatLinesTotalAndGroupSubtotal()
        LoggedInPortal.Begin()
        Const Product As Long = 4001, Subtotal As Long = 4002
        LoggedInPortal.Known(Constants.Sales.Objects.ProductLine.Guid, Product)
        LoggedInPortal.Known(Constants.Sales.Objects.SubtotalLine.Guid, Subtotal)
        LoggedInPortal.Known(Constants.Sales.Objects.DocumentDiscountLine.Guid, 4003)
        LoggedInPortal.Known(Constants.Sales.Objects.SubtotalDiscountLine.Guid, 4004)
        LoggedInPortal.Known(Constants.Purchase.Objects.ProductLine.Guid, 4005)
        LoggedInPortal.Known(Constants.Purchase.Objects.SubtotalLine.Guid, 4006)
        LoggedInPortal.Known(Constants.Sales.Objects.Invoice.Guid, 342)
        LoggedInPortal.Known(Constants.Sales.Objects.DeliveryNote.Guid, 4007)
        LoggedInPortal.Known(Constants.Sales.Objects.SupportRequestDeliveryNote.Guid, 4008)
        ' No account: an account's salutation comes from part 006's salutation service.
        LoggedInPortal.Rows("FROM terpSalesDocuments WHERE", "SalesDocument_ID, SalesDocument_BOID, SalesDocument_Number, SalesDocument_Date, Dimension_Name, SalesDocument_Currency_ID, " &
            "SalesDocument_AddressInvoiceTo, SalesDocument_AddressDocumentTo, SalesDocument_Account_ID, SalesDocument_AccountContact_ID, SalesDocument_Company_ID",
            1L, 342L, 1042L, Date.Today, "01", 0L, "Muster AG", "Muster AG", 0L, 0L, 10L)
        ' A group (subtotal line) with two products at 8.1 %, one of them 10 % discounted; a product
        ' at 2.6 % outside the group.
        LoggedInPortal.Rows("FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = 1",
            "SalesDocumentItem_ID, SalesDocumentItem_Parent_SalesDocumentItem_ID, SalesDocumentItem_NodeOrder, SalesDocumentItem_BOID, SalesDocumentItem_Amount, " &
            "SalesDocumentItem_AmountTax, SalesDocumentItem_AmountDisplay, SalesDocumentItem_IncludeInSum, SalesDocumentItem_DiscountPercent",
            10L, 0L, 1L, Subtotal, 0D, 0D, 0D, True, 0D,
            11L, 10L, 1L, Product, 90D, 7.29D, 90D, True, 10D,
            12L, 10L, 2L, Product, 60D, 4.86D, 60D, True, 0D,
            13L, 0L, 2L, Product, 200D, 5.2D, 205.2D, True, 0D)
        ' The sums per rate, as the database groups the document's lines.
        LoggedInPortal.Rows("GROUP BY Taxcode_Code HAVING SUM",
            "Taxcode_Code, TaxPercent, Amount, AmountDisplay, AmountBC, AmountTax, AmountTaxBC, TaxCaption, TaxIsInclusive",
            "V81", 8.1D, 150D, 150D, 150D, 12.15D, 12.15D, "VAT", 0,
            "V26", 2.6D, 200D, 205.2D, 200D, 5.2D, 5.2D, "VAT", 1)
        Dim layout As String = "<Report Name=""Invoice"" PrintWidth=""6""><Section Type=""ReportHeader"" Name=""ReportHeader"" Height=""0.3"">" &
            TextBox("t1", 0, "Master.RuntimeTaxesCaptions") & TextBox("t2", 2, "Master.RuntimeTaxesAmounts") & TextBox("t3", 4, "Master.RuntimeAmountTotalDisplay") & TextBox("t6", 5, "Master.RuntimeTaxesPercents") &
            "</Section><Section Type=""Detail"" Name=""Detail"" Height=""0.3"">" & TextBox("t4", 0, "Detail.BW2WBSCode") & TextBox("t5", 2, "Detail.SalesDocumentItem_AmountSum") & "</Section></Report>"
        Using engine = Report(GetType(OblaTec.BusinessSuite.Sales.Documents.Invoice), GetType(ActiveReport.Reports.Sales.DataDocumentAndDocumentItemBaseReport),
                              "SELECT * FROM terpSalesDocuments WHERE SalesDocument_ID = 1", "SELECT * FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = 1", layout)
            engine.RunReport()
            ' Header: the VAT lines (the inclusive rate's amount in brackets), the total over every
            ' rate and each rate's percent; lines: outline code and subtotal (the group's 90 + 60).
            Assert.Equal({"R_SalesDocument_AmountTax 8.1 % R_exclusive (150.00)", "R_SalesDocument_AmountTax 2.6 % R_inclusive (205.20)", "12.15", "(5.20)", "355.20", "8.1", "2.6",
                          "1", "150", "1.1", "0", "1.2", "0", "2", "0"},
                         engine.ActiveReportReportBinder.Document.InnerDocument.Pages(0).Text.Split({vbCrLf, vbLf}, StringSplitOptions.None))
            Assert.True(CType(engine.ActiveReportDataBinder, ActiveReport.Reports.Sales.DataDocumentAndDocumentItemBaseReport).HasDiscount)
        End Using
    End Sub

    ''' <summary>A purchase order with lines at two VAT rates lists both rates, one line each.</summary>
    <Fact>
    Public Sub APurchaseOrderListsEachVatRate()
        LoggedInPortal.Begin()
        LoggedInPortal.Known(Constants.Purchase.Objects.Order.Guid, 343)
        LoggedInPortal.Rows("FROM terpPurchaseDocuments WHERE", "PurchaseDocument_ID, PurchaseDocument_BOID, PurchaseDocument_Number, PurchaseDocument_Date, Dimension_Name, " &
            "PurchaseDocument_AddressDocumentTo, PurchaseDocument_Account_ID, PurchaseDocument_AccountContact_ID, PurchaseDocument_Company_ID",
            1L, 343L, 2042L, Date.Today, "01", "Muster AG", 0L, 0L, 10L)
        LoggedInPortal.Rows("GROUP BY Taxcode_Code HAVING SUM",
            "Taxcode_Code, TaxPercent, Amount, AmountDisplay, AmountBC, AmountTax, AmountTaxBC, TaxCaption, TaxIsInclusive",
            "V81", 8.1D, 150D, 150D, 150D, 12.15D, 12.15D, "VAT", 0,
            "V26", 2.6D, 200D, 200D, 200D, 5.2D, 5.2D, "VAT", 0)
        Dim layout As String = "<Report Name=""Order"" PrintWidth=""6""><Section Type=""ReportHeader"" Name=""ReportHeader"" Height=""0.3"">" &
            TextBox("t1", 0, "Master.RuntimeTaxesCodes") & TextBox("t2", 2, "Master.RuntimeTaxesPercents") & TextBox("t3", 4, "Master.RuntimeAmountTotalsExcl") & "</Section></Report>"
        Using engine = Report(GetType(OblaTec.BusinessSuite.Purchase.Documents.Order), GetType(ActiveReport.Reports.Purchase.DataDocumentAndDocumentItemBaseReport),
                              "SELECT * FROM terpPurchaseDocuments WHERE PurchaseDocument_ID = 1", "", layout)
            engine.RunReport()
            Assert.Equal({"V81", "V26", "8.1", "2.6", "150.00", "200.00"},
                         engine.ActiveReportReportBinder.Document.InnerDocument.Pages(0).Text.Split({vbCrLf, vbLf}, StringSplitOptions.None))
        End Using
    End Sub

    ''' <summary>A check-in whose upload fails keeps the layout the user edited locally.</summary>
    <Fact>
    Public Sub AFailedCheckInKeepsTheLocalLayout()
        LoggedInPortal.Begin()
        Using Report(GetType(OblaTec.BusinessSuite.Accounts.AccountSearch), GetType(ActiveReport.DataBinder), "", "", "<Report/>")
        End Using
        Dim file As String = ReportEngine.GetLocalFolder(LoggedInPortal.Portal()) & ReportGuid & ".rpx"
        For Each name As String In {file, file.Replace("\"c, "/"c)}
            Directory.CreateDirectory(Path.GetDirectoryName(name))
            IO.File.WriteAllText(name, "<Report Name=""Edited""/>")
        Next
        ' The report item is not in the database, so opening it for the upload fails.
        ReportManager.CheckIn(LoggedInPortal.OpenedItem(1, 0), ReportGuid)
        Assert.True(IO.File.Exists(file.Replace("\"c, "/"c)))
    End Sub
End Class
