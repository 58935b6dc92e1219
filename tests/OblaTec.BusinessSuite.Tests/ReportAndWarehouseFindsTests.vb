Imports System.Reflection
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BusinessSuite.Warehouse

''' <summary>
''' Deleting a printer mapping, Word reports over several items, the identifiers an import links
''' and the packing proposal of several document lines.
''' </summary>
Public Class ReportAndWarehouseFindsTests

    ''' <summary>A message box that the user answers at once with the given button.</summary>
    Private Class Answered
        Implements IMessageBox
        ''' <summary>
        ''' A real form is handed out as Instance. The Shown handler added in the constructor closes
        ''' it as soon as it appears, so showing it never waits for input.
        ''' </summary>
        Private ReadOnly m_Form As New System.Windows.Forms.Form()
        Private ReadOnly m_Answer As MessageBoxButton
        ''' <summary>
        ''' Every question gets the same answer, whatever its message or buttons.
        ''' </summary>
        Public Sub New(answer As MessageBoxButton)
            m_Answer = answer
            AddHandler m_Form.Shown, Sub() m_Form.Close()
        End Sub
        ''' <summary>
        ''' The message, title and buttons passed in are not kept.
        ''' </summary>
        Public Sub Init(businessItem As BusinessObjects.BusinessItem, message As String, title As String, style As MessageBoxStyle, buttonStyle As MessageBoxButtonStyle, Optional buttonCaptions() As String = Nothing) Implements IMessageBox.Init
        End Sub
        Public Sub InitInfoBox() Implements IMessageBox.InitInfoBox
        End Sub
        Public ReadOnly Property Instance As System.Windows.Forms.Form Implements IMessageBox.Instance
            Get
                Return m_Form
            End Get
        End Property
        Public ReadOnly Property Result As MessageBoxButton Implements IMessageBox.Result
            Get
                Return m_Answer
            End Get
        End Property
    End Class

    <Fact>
    Public Sub YesToDeletingTheStoredPageSettingsLetsTheMappingBeDeleted()
        Dim portal = LoggedInPortal.Begin()
        ' One stored printer setting exists for mapping 5, so deleting the mapping has page
        ' settings to ask about. The cached item is mapping 5 of business object 905, named
        ' Labels.
        LoggedInPortal.Rows("FROM twofPrinterSettings WHERE PrinterSetting_PrinterMapping_ID = 5", "Count", 1L)
        LoggedInPortal.Cached("00000000-0000-0000-0000-0000000000e5", 905, 5, Guid.NewGuid().ToString(), "PrinterMapping_Name", "Labels")
        ' Every IMessageBox the container creates answers Yes.
        Nortavex.ContainerFactory.Register(Of IMessageBox)(Function(c) New Answered(MessageBoxButton.Yes))
        ' Interactive mode and a start item are set for the deletion and reset in Finally, so
        ' later tests see neither.
        portal.Application.Interactive = True
        portal.Application.StartItem = LoggedInPortal.OpenedItem(1, 1)
        Try
            ' DeleteInfo is built through its non-public instance constructor from the portal and
            ' a new DB script.
            Dim info = CType(Activator.CreateInstance(GetType(DeleteInfo), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {portal, portal.CreateDBScript()}, Nothing), DeleteInfo)
            ' No BW2CancelledException: the deletion goes on.
            Assert.Null(Record.Exception(Sub() OblaTec.BusinessSuite.Reports.PrinterMapping.OnDeleteItem(5, portal.ConfigurationInfo.BusinessObjectInfos(905L), info)))
        Finally
            portal.Application.StartItem = Nothing
            portal.Application.Interactive = False
        End Try
    End Sub

    <Fact>
    Public Sub AWordReportOverSeveralItemsPassesOverOneThatCannotBeOpened()
        Dim portal = LoggedInPortal.Begin()
        Const ReportGuid As String = "5c0d3a61-2b7e-4f0a-9e51-7d2f0b4c9e52"
        ' The Word report's file as the last download left it (both path spellings, as in ReportTests).
        Dim file As String = ReportEngine.GetDownloadFolder(portal) & ReportGuid & ".doc"
        For Each name As String In {file, file.Replace("\"c, "/"c)}
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(name))
            IO.File.WriteAllText(name, "Dear [{Account_Name}]")
        Next
        ' The layout hash is taken from the file just written, so the cached report definition and
        ' the file on disk agree. The other fields are empty.
        LoggedInPortal.Cached("a4f7a4cd-9658-46e5-9d9d-18c51a1450ad", 3002, 901, ReportGuid,
            "Report_Name", "W", "Report_LayoutHash", DefinitionBase.GetLayoutHash(DefinitionBase.GetLayout(file, True)), "Report_DataBinderClassname", "",
            "Report_SQLMaster", "", "Report_SQLDetail", "", "Report_PrinterCountOfCopies", "1",
            "Report_BusinessObject_ID", "", "Report_BusinessSolution_GUID", "", "Report_Classname", "", "Report_SecurityGroup_Guid", "",
            "Report_Type_Dimension_ID", "", "Report_Template_Report_PDF_ID", "", "Report_Template_Report_ID", "", "Report_AutomationConfigurationXML", "",
            "Report_PrinterCode", "", "Report_PrinterCopyCode", "", "Report_CaptionKey01", "", "Report_CaptionKey02", "", "Report_CaptionKey03", "")
        Dim item = LoggedInPortal.OpenedItem(1, 0)
        ' The portal's start item, opened at the login.
        portal.Application.StartItem = LoggedInPortal.OpenedItem(1, 1)
        Try
            ' The engine runs for item (1, 0) with an empty id array, and the Using block disposes
            ' it even if an assertion fails.
            Using engine As New ReportEngine(item, ReportGuid, New Long() {})
                Dim report As New OblaTec.BusinessSuite.Reports.Word.Reports.ReportBase(engine)
                ' Items 998 and 999 were deleted meanwhile: each is traced and skipped.
                Assert.Null(Record.Exception(Sub() report.ReplaceBW2PlaceHolders(item, {998L, 999L})))
                report.Close(False)
            End Using
        Finally
            ' Reset so that the start item set above does not carry into later tests.
            portal.Application.StartItem = Nothing
        End Try
    End Sub
    ''' <summary>A document line of the given quantity, nothing delivered yet.</summary>
    Private Class Line
        Inherits PackingDocument.PackingDocumentItem
        ''' <summary>
        ''' Every line reports Id 0 and product variant 7, the variant of the proposal collection
        ''' below; only the quantity differs.
        ''' </summary>
        Private ReadOnly m_Quantity As Decimal
        Public Sub New(quantity As Decimal)
            MyBase.New(New PackingDocument())
            m_Quantity = quantity
        End Sub
        Public Overrides ReadOnly Property Id As Long
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property ProductVariantId As Long
            Get
                Return 7
            End Get
        End Property
        Public Overrides ReadOnly Property Quantity As Decimal
            Get
                Return m_Quantity
            End Get
        End Property
        ''' <summary>
        ''' This is an auto-property, so it starts at 0.
        ''' </summary>
        Public Overrides Property DeliveredQuantity As Decimal
    End Class

    <Fact>
    Public Sub TwoLinesPackedFromOneSelectedPlaceItemKeepTheirOwnQuantities()
        ' Place item 40 holds 5 units of variant 7.
        Dim selected As New PackingProposalItemCollection(7)
        selected.Add(New PackingProposalItem(New Nortavex.ObjectModel.ItemUniqueId(40L), 5D))
        Dim proposal As New GridSelectionPackingProposal(selected)
        ' Both lines share Id 0, so the results can only be told apart by their order; the
        ' assertion expects them in the order the lines are passed.
        Dim result = proposal.SelectWarehouseItems(New PackingDocument.PackingDocumentItem() {New Line(3D), New Line(2D)})
        ' 3 of the 5 for the first line, the 2 left for the second.
        Assert.Equal({3D, 2D}, result.Select(Function(x) x.Item2.Quantity))
    End Sub
    ''' <summary>An import's identifier helper; the link it would create is only noted.</summary>
    Private Class Linked
        Inherits OblaTec.BusinessSuite.SharedClasses.IdentifierHelper
        ''' <summary>
        ''' Holds the IdentifierID of the last link the helper tried to create; each call overwrites
        ''' it.
        ''' </summary>
        Public Identifier As Object
        Public Sub New(portal As Portal)
            MyBase.New(portal)
        End Sub
        ''' <summary>
        ''' Keeps the identifier the helper chose for ItemID and answers with Cancel set.
        ''' </summary>
        Protected Overrides Sub OnCreateIdentifierLink(ItemID As Object, IdentifierID As Object, ByRef Cancel As Boolean)
            Identifier = IdentifierID
            Cancel = True
        End Sub
    End Class

    <Fact>
    Public Sub AnEntryUnderATopLevelParentFindsItsExistingIdentifier()
        Dim portal = LoggedInPortal.Begin()
        ' The identifier object gets id 950.
        LoggedInPortal.Known("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", 950)
        ' The identifiers: "Branche" at the top, "IT" below it; the database answers each query with its rows.
        LoggedInPortal.Rows("FROM terpDimensions", "Dimension_ID, Dimension_Code, Caption_Caption02, Dimension_Parent_Dimension_ID", 7L, "Branche", "Branche", 0L, 8L, "IT", "IT", 7L)
        ' Dimension 7 is the only top-level row, and dimension 8 is the only row with a parent.
        LoggedInPortal.Rows("AND (Dimension_Parent_Dimension_ID IS NULL)", "Dimension_ID, Dimension_Code, Caption_Caption02", 7L, "Branche", "Branche")
        LoggedInPortal.Rows("AND (NOT Dimension_Parent_Dimension_ID IS NULL)", "Dimension_ID, Dimension_Code, Caption_Caption02", 8L, "IT", "IT")
        Dim helper As New Linked(portal)
        ' Item 100 is linked to "Branche|IT", with the top-level identifier first.
        helper.CreateIdentifiers(portal.CreateDBScript(), 100L, "Branche|IT")
        ' 8 is IT under Branche (7), so the existing child is found rather than a new identifier
        ' being made.
        Assert.Equal(8L, helper.Identifier)
    End Sub
End Class
