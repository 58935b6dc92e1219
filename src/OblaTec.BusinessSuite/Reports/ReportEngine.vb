' Loads a report definition's settings from the portal cache, makes sure a current layout file
' exists on disk, and then creates, runs, shows, designs, prints or saves the report as one of
' five kinds: active report, Word, Excel, HTML or spreadsheet. A constructor stores the business
' item, the report id and GUID and any id lists, then InitializeReport reads every setting,
' downloads the layout when its hash no longer matches, fills template data and builds the data
' binder. RunReport creates the report class and stores the result in m_Document, which
' ShowReport, PrintReport and SaveReportAs reuse, or create first when it is missing; a failure in
' any of them disposes that document and rethrows. Active reports are printed to a printer
' resolved from a code, a print job configuration or a dialog, with a per-printer page offset.
' Shared helpers build the folder and file paths and clear out temporary copies.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Xml.Serialization
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Diagnostics.Extensions

Namespace Reports
    ''' <summary>
    ''' Holds one report definition and at most one live report instance at a time (m_Document).
    ''' Most public operations follow the same pattern: run the report if no document exists yet,
    ''' dispatch on m_ReportType, and on any exception call DisposeReport before rethrowing. Dispose
    ''' may leave the document alive for active reports that are still attached to a print
    ''' controller.
    ''' </summary>
    Public Class ReportEngine
        Implements IDisposable

#Region "Constants, Variables, Types and Events"

        ''' <summary>
        ''' Export formats handed unchanged to the active report binder's SaveAs. SaveReportAs
        ''' throws for every other report type, so these values only matter for active reports.
        ''' </summary>
        Public Enum ReportSaveType
            HTML
            PDF
            RTF
            TIF
            TXT
            XLSX
            SignedPDF
            PDFA3
        End Enum

        ''' <summary>
        ''' The report kind decides which ReportBase subclass is created, which file extension the
        ''' layout uses and which branch each operation takes. GetReportType returns 0 for an
        ''' unknown business object GUID, and 0 matches no member, so such a report falls through
        ''' every Select Case in this class.
        ''' </summary>
        Public Enum ReportType As Byte
            ActiveReport = 1
            Excel = 2
            Word = 3
            HTML = 4
            SpreadSheet = 5
        End Enum

        ''' <summary>
        ''' Decides how PreviewReport obtains ids. Dataset prompts for a single item, Selection
        ''' prompts for several items, and SQL shows the report directly without any ids.
        ''' </summary>
        Public Enum ReportOrientation As Byte
            Dataset = 1
            Selection = 2
            SQL = 3
        End Enum

        ''' <summary>
        ''' Raised only by ShowReport, directly before and directly after the viewer or application
        ''' is shown, with m_Document as the argument.
        ''' </summary>
        Public Event OnBeforeShow(ByVal Report As Object)
        Public Event OnAfterShow(ByVal Report As Object)

        ''' <summary>
        ''' Assigned from m_BI.Portal as the first step of InitializeReport. The Portal property and
        ''' all GetItem* helpers read it, so they cannot be used before that step.
        ''' </summary>
        Private m_Portal As Portal = Nothing

        ''' <summary>
        ''' The business item the report runs for. DesignReport replaces it with the designer item,
        ''' ReOpenBItem replaces it with a freshly opened instance, and DisposeInner sets it to
        ''' Nothing.
        ''' </summary>
        Private m_BI As BusinessObjects.BusinessItem = Nothing
        ''' <summary>
        ''' Holds an ARDocument for active reports and the Word, Excel, HTML or spreadsheet
        ''' ReportBase for the other kinds. Nothing means the report has not been run, or its
        ''' document has been disposed after a failure.
        ''' </summary>
        Private m_Document As Object = Nothing
        Private m_SQLMaster As String = ""
        Private m_SQLDetail As String = ""
        Private m_ReportID As Long = 0
        Private m_ReportGuid As String = ""
        Private m_ReportBOGuid As String = ""
        Private m_ReportSecurityGroupGuid As String = ""
        ''' <summary>
        ''' Stays 0, which is no enum member, until InitializeReport sets it from the report's
        ''' business object GUID.
        ''' </summary>
        Private m_ReportType As ReportType = Nothing
        Private m_ReportOrientation As ReportOrientation = Nothing

        Private m_ReportBusinessSolutionGUID As String = ""
        Private m_ReportBusinessObjectID As Long = 0
        Private m_ReportAutomationConfigurationXML As String = ""
        Private m_ReportTemplateID As Long = 0
        ''' <summary>
        ''' First set to the download path by DownloadDefaultReport. A design copy in the local
        ''' folder replaces it when that file exists; otherwise Word and Excel reports are switched
        ''' to a private temporary copy.
        ''' </summary>
        Private m_ReportFile As String = ""
        Private m_ReportAsPdf As Boolean
        Private m_ReportAdditionalCaption1 As String = ""
        Private m_ReportAdditionalCaption2 As String = ""
        Private m_ReportAdditionalCaption3 As String = ""
        Private m_DataBinderClassName As String = ""
        Private m_ReportClassName As String = ""
        Private m_ReportPrinterCode As String = ""
        ''' <summary>
        ''' Overwritten from the definition in InitializeReport. PrintActiveReport uses this value
        ''' when the caller asks for exactly one copy.
        ''' </summary>
        Private m_ReportPrinterCountOfCopies As Integer = 1
        Private m_ReportPrinterCopyCode As String = ""
        Private m_PrinterName As String = String.Empty 'Used to overwrite the prime settings for the printer when set
        Public IsCopy As Boolean = False 'Flag for printing active report in duplex when two different paper sources are being used.
        Private m_ReportAuthorized As Boolean = True

        ''' <summary>
        ''' Maps each dataset-oriented id to its 1-based position in the array given to the
        ''' constructor. Hashtable.Add throws on a repeated key, so that constructor fails when the
        ''' same id appears twice.
        ''' </summary>
        Private m_DatasetOrientedIDs As New Hashtable
        ''' <summary>
        ''' Ids the report runs for. Excel and HTML reports use them when m_PreviewIDs is empty, and
        ''' the serial letter info uses them when m_PreviewIDs is Nothing.
        ''' </summary>
        Private m_DefaultIDs() As Long
        Private m_DefaultIDs2() As Long
        Private m_DefaultIDs3() As Long
        ''' <summary>
        ''' Ids saved with the report definition for previewing. LoadPreviewIDs and PreviewReport
        ''' fill them, and when present they take precedence over m_DefaultIDs.
        ''' </summary>
        Private m_PreviewIDs() As Long
        ''' <summary>
        ''' Filled in InitializeReport from the business item's properties whose names start with
        ''' "Runtime", then overlaid with the sub report's own runtime properties.
        ''' </summary>
        Private m_RuntimeProperties As New Hashtable
        Private m_CustomData As New Hashtable

        Private m_ColorFaultyData As Color = Color.Black

        ''' <summary>
        ''' Holds ReportTemplateInfo entries and is exposed through Templates. DisposeInner sets it
        ''' to Nothing, so Templates returns Nothing after disposal.
        ''' </summary>
        Private m_Templates As New ArrayList
        Friend m_DefaultReportTemplatePrefix As String = "Template"

        ''' <summary>
        ''' Starts as an empty instance so that InitializeReport and SetReportDataBinder can read
        ''' its members for top-level reports without null checks. The sub report constructor
        ''' replaces it.
        ''' </summary>
        Private m_SubReportInfo As SubReportInfo = New SubReportInfo
        Private m_SelectedSubReportFilters As Hashtable = New Hashtable


        Private m_InDesignMode As Boolean = False
        Private m_Cancelled As Boolean = False

        Protected m_Disposing As Boolean = False

        ''' <summary>
        ''' -1 means no report language is set. GetCaptionByKey then falls back to the business
        ''' item's own caption lookup. SetLanguage overwrites the value when the item supplies an
        ''' Int32 Report_Language.
        ''' </summary>
        Private m_LanguageNo As Integer = -1
        Private m_ARDataBinder As ActiveReport.DataBinder
        Private m_ARReportBinder As ActiveReport.Reports.ReportBase

        ''' <summary>
        ''' Appended to the directory of the report file. DirectoryName has no trailing separator,
        ''' hence the leading backslash. ApplySerialLetterInfo links document infos only when this
        ''' file exists.
        ''' </summary>
        Private m_WordSerialLetterName As String = "\_docinfo.dat"

        Private m_WordApp As Tools.OfficeIntegration.Word.Application = Nothing

        ''' <summary>
        ''' Set only when portal table logging is on. DisposeInner uses it to log the engine's total
        ''' lifetime.
        ''' </summary>
        Private m_StartDate As Date

        ''' <summary>
        ''' Resolved from the container on first use, so reports that never touch serial letters
        ''' never create the service.
        ''' </summary>
        Private ReadOnly serialLetterDocumentService As New Lazy(Of ISerialLetterDocumentService)(Function() Nortavex.ContainerFactory.GetItem(Of ISerialLetterDocumentService)(Nothing))

        ''' <summary>
        ''' Set to True by ShowReport and never cleared anywhere in this class.
        ''' </summary>
        Private m_InPreviewMode As Boolean

#End Region

        ''' <summary>
        ''' One trace source shared by every engine instance. Verbose-level checks against its
        ''' switch guard the more expensive trace output.
        ''' </summary>
        Private Shared ts As TraceSource = New TraceSource("Portal.Printing")

#Region " Properties "

#End Region

#Region "Construction / Destruction"

        ''' <summary>
        ''' Resolves the report GUID from the id; the other public constructors do the reverse. The
        ''' AsPDF flag selects the PDF template if the definition has one.
        ''' </summary>
        Public Sub New(ByVal BI As BusinessObjects.BusinessItem, ByVal ReportID As Long, _
          Optional ByVal InDesignMode As Boolean = False, Optional ByVal AsPDF As Boolean = False)

            m_BI = BI
            m_ReportID = ReportID
            m_ReportGuid = m_BI.Portal.GetItemGUIDbyID(ReportID)
            InitializeReport(InDesignMode, AsPDF)
        End Sub

        Public Sub New(ByVal BI As BusinessObjects.BusinessItem, ByVal ReportGuid As String, _
          Optional ByVal InDesignMode As Boolean = False, Optional ByVal AsPDF As Boolean = False)

            m_BI = BI
            m_ReportID = m_BI.Portal.GetItemIDbyGUID(ReportGuid)
            m_ReportGuid = ReportGuid
            InitializeReport(InDesignMode, AsPDF)
        End Sub

        ''' <summary>
        ''' Copies the optional dataset-oriented selection into m_DatasetOrientedIDs with 1-based
        ''' positions. For example, {42, 17} becomes 42→1 and 17→2. This overload never requests the
        ''' PDF template.
        ''' </summary>
        Public Sub New(ByVal BI As BusinessObjects.BusinessItem, ByVal ReportGuid As String, _
          ByVal IDs() As Long, Optional ByVal InDesignMode As Boolean = False, Optional ByVal DOSelectedIDs() As Long = Nothing)

            m_BI = BI
            m_ReportID = m_BI.Portal.GetItemIDbyGUID(ReportGuid)
            m_ReportGuid = ReportGuid
            m_DefaultIDs = IDs
            If Not DOSelectedIDs Is Nothing Then
                For i As Integer = 0 To DOSelectedIDs.Length - 1
                    m_DatasetOrientedIDs.Add(DOSelectedIDs(i), i + 1)
                Next
            End If
            InitializeReport(InDesignMode)
        End Sub

        ''' <summary>
        ''' Accepts up to three id lists. IDs3 is stored only when given. The report is always
        ''' initialised outside design mode and without the PDF template.
        ''' </summary>
        Public Sub New(ByVal BI As BusinessObjects.BusinessItem, ByVal ReportGuid As String, _
          ByVal IDs() As Long, ByVal IDs2() As Long, Optional ByVal IDs3() As Long = Nothing)

            m_BI = BI
            m_ReportID = m_BI.Portal.GetItemIDbyGUID(ReportGuid)
            m_ReportGuid = ReportGuid
            m_DefaultIDs = IDs
            m_DefaultIDs2 = IDs2
            If Not IDs3 Is Nothing Then m_DefaultIDs3 = IDs3
            InitializeReport(InDesignMode:=False)
        End Sub
        ''' <summary>
        ''' Used for sub reports: the default ids come from the SubReportInfo. A SelectedFilters
        ''' argument of Nothing replaces the empty default table, so SelectedSubReportFilters can
        ''' then be Nothing.
        ''' </summary>
        Friend Sub New(ByVal BI As BusinessObjects.BusinessItem, ByVal ReportGuid As String, _
          ByVal SubReportProperties As SubReportInfo, Optional ByVal InDesignMode As Boolean = False, _
          Optional ByVal SelectedFilters As Hashtable = Nothing, Optional ByVal AsPDF As Boolean = False)
            m_BI = BI
            m_ReportID = m_BI.Portal.GetItemIDbyGUID(ReportGuid)
            m_ReportGuid = ReportGuid
            m_SubReportInfo = SubReportProperties
            m_DefaultIDs = m_SubReportInfo.DefaultIDs
            m_SelectedSubReportFilters = SelectedFilters
            InitializeReport(InDesignMode, AsPDF)
        End Sub

        ''' <summary>
        ''' The order of these steps matters. The portal and the language must be set before any
        ''' GetItemText call, because those calls read m_LanguageNo through Portal. The layout file
        ''' must be downloaded before the local file check. The binder is created last, once every
        ''' field it can read through this engine has been set.
        ''' </summary>
        Private Sub InitializeReport(ByVal InDesignMode As Boolean, Optional ByVal AsPDF As Boolean = False)
            m_Portal = m_BI.Portal
            SetLanguage()
            m_InDesignMode = InDesignMode

            If (OblaTec.BW2Browser.Portal.LogGetTables) Then
                m_StartDate = Date.Now
                m_Portal.Trace.Log(".... Start ReportEngine", Me)
            End If

            ' Creates the download folder before DownloadDefaultReport tries to write the layout
            ' into it.
            FileTools.AssertPathExists(ReportEngine.GetDownloadFolder(Portal))
            m_ReportBusinessObjectID = GetItemID(m_ReportID, "[{Report_BusinessObject_ID}]")
            m_ReportBusinessSolutionGUID = GetItemGuid(m_ReportID, "[{Report_BusinessSolution_GUID}]")
            m_ReportClassName = GetItemText(m_ReportID, "[{Report_Classname}]")
            m_DataBinderClassName = GetItemText(m_ReportID, "[{Report_DataBinderClassname}]")
            m_SQLMaster = GetItemText(m_ReportID, "[{Report_SQLMaster}]")
            m_SQLDetail = GetItemText(m_ReportID, "[{Report_SQLDetail}]")
            m_ReportBOGuid = m_BI.Portal.GetItemBOGUID(m_ReportID)
            m_ReportSecurityGroupGuid = GetItemGuid(m_ReportID, "[{Report_SecurityGroup_Guid}]")
            m_ReportType = ReportEngine.GetReportType(m_ReportBOGuid)
            ' The orientation is found in two lookups: the linked type dimension's id is read from
            ' the definition, turned into its GUID, and that GUID is mapped to the enum. An
            ' unmapped GUID gives 0.
            m_ReportOrientation = ReportEngine.GetReportOrientation(m_BI.Portal.GetItemGUIDbyID(GetItemID(m_ReportID, "[{Report_Type_Dimension_ID}]")))
            ' When a PDF is wanted and the definition links a separate PDF template (id not 0),
            ' that template is used. Otherwise the standard template id is used; for example, with
            ' AsPDF True but a PDF template id of 0, the standard template is chosen.
            If AsPDF AndAlso GetItemID(m_ReportID, "[{Report_Template_Report_PDF_ID}]") <> 0 Then
                m_ReportTemplateID = GetItemID(m_ReportID, "[{Report_Template_Report_PDF_ID}]")
            Else
                m_ReportTemplateID = GetItemID(m_ReportID, "[{Report_Template_Report_ID}]")
            End If
            m_ReportAutomationConfigurationXML = GetItemText(m_ReportID, "[{Report_AutomationConfigurationXML}]")
            m_ReportPrinterCode = GetItemText(m_ReportID, "[{Report_PrinterCode}]")
            ' The copy count is stored as text in the definition and converted with CInt.
            m_ReportPrinterCountOfCopies = CInt(GetItemText(m_ReportID, "[{Report_PrinterCountOfCopies}]"))
            ' These values are caption keys. They are translated now and translated again by
            ' LanguageChanged whenever LanguageNumber changes.
            m_ReportPrinterCopyCode = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_PrinterCopyCode}]"))
            m_ReportAdditionalCaption1 = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_CaptionKey01}]"))
            m_ReportAdditionalCaption2 = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_CaptionKey02}]"))
            m_ReportAdditionalCaption3 = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_CaptionKey03}]"))
            ' Only property names that begin with "Runtime" (case-sensitive) are copied.
            ' ContainsKey keeps the first value if a name repeats.
            For Each strPropertyName As String In m_BI.Properties.GetNames()
                If strPropertyName.StartsWith("Runtime") AndAlso Not RuntimeProperties.ContainsKey(strPropertyName) Then
                    RuntimeProperties.Add(strPropertyName, m_BI.Properties(strPropertyName).Value)
                End If
            Next
            ' Indexer assignment overwrites, so a sub report's runtime property wins over the
            ' same-named property of the business item.
            If m_SubReportInfo.RuntimeProperties IsNot Nothing Then
                For Each propertyName As String In m_SubReportInfo.RuntimeProperties.Keys()
                    RuntimeProperties(propertyName) = m_SubReportInfo.RuntimeProperties(propertyName)
                Next
            End If
            ' DownloadDefaultReport leaves m_ReportFile pointing at the download folder. A layout
            ' file with the same GUID name in the local design folder then takes precedence over
            ' it.
            DownloadDefaultReport()
            Dim strFile As String = GetFileName(m_BI.Portal, m_ReportGuid, m_ReportType, ReportEngine.GetLocalFolder(Portal))
            If File.Exists(strFile) Then
                m_ReportFile = strFile
            Else
                ' Word and Excel documents are opened from a copy in a fresh GUID-named temp
                ' folder, so the downloaded file itself is never opened by the engine. Other
                ' report types keep the download path.
                Select Case m_ReportType
                    Case ReportType.Word, ReportType.Excel
                        CopyToTemporaryFolder()
                End Select
            End If
            ReportName = GetItemText(m_ReportID, "Medium")
            m_ReportAsPdf = AsPDF
            ' The colour is read by name from a registry entry. Color.FromName does not throw for
            ' an unknown name; it returns a colour with that name whose ARGB value is zero.
            m_ColorFaultyData = Color.FromName(Portal.RegistryEntry("a0ab5a4f-9ada-44ea-828e-357e49ef0833"))

            ' Template infos are filled before the template layouts are replaced, and both happen
            ' before the data binder is built. None of these three steps does anything for Word or
            ' Excel reports.
            FillTemplateInfos(AsPDF)
            ReplaceTemplateLayouts()
            SetReportDataBinder()
        End Sub

        ''' <summary>
        ''' Refreshes only the language-dependent texts: the report name, the copy code and the
        ''' three additional captions. The SQL texts, class names and printer code keep the values
        ''' read in InitializeReport.
        ''' </summary>
        Private Sub LanguageChanged()
            ReportName = GetItemText(m_ReportID, "Medium")
            m_ReportPrinterCopyCode = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_PrinterCopyCode}]"))
            m_ReportAdditionalCaption1 = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_CaptionKey01}]"))
            m_ReportAdditionalCaption2 = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_CaptionKey02}]"))
            m_ReportAdditionalCaption3 = GetCaptionByKey(GetItemText(m_ReportID, "[{Report_CaptionKey03}]"))
        End Sub

#End Region

#Region "Destruction"

        ''' <summary>
        ''' Returns True only for an active report whose document printer still has a print
        ''' controller. In that case Dispose leaves the document alive. Any exception, for example
        ''' when the document is not an ARDocument, yields False, and so does an active report
        ''' without a document.
        ''' </summary>
        Private Function IgnoreDispose() As Boolean
            Select Case m_ReportType
                Case ReportType.ActiveReport
                    Try
                        If m_Document IsNot Nothing Then
                            Return (TryCast(m_Document, ActiveReport.Reports.ReportBase.ARDocument)).InnerDocument.Printer.PrintController IsNot Nothing
                        End If
                    Catch
                        Return False
                    End Try
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' m_Disposing is set before the check. When IgnoreDispose returns True the flag stays set,
        ''' so a later DisposeInner call from inside the assembly can still finish the cleanup.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            'dont dispose report after print because this has to be set back to portal.CurrentReport
            'otherwise binder.ShowEx would be executed from this instance which is never for this scenario
            On Error Resume Next

            m_Disposing = True

            If Me.IgnoreDispose Then
                Exit Sub
            End If
            Me.DisposeInner()
        End Sub

        ''' <summary>
        ''' Does nothing unless Dispose has already run, which protects against cleanup being
        ''' triggered on an engine that was never disposed. After it runs, Templates,
        ''' SubReportProperties and BusinessItem all return Nothing.
        ''' </summary>
        Friend Sub DisposeInner()
            On Error Resume Next
            If (Not m_Disposing) Then Exit Sub
            If (OblaTec.BW2Browser.Portal.LogGetTables) Then
                Dim endTime As DateTime = DateTime.Now
                m_Portal.Trace.LogTiming(".... End ReportEngine: " & Format(endTime, "HH:mm:ss.ffff"), CInt(endTime.Subtract(m_StartDate).TotalMilliseconds))
            End If
            For Each tmp As ReportTemplateInfo In m_Templates
            Next
            m_Templates = Nothing
            m_SubReportInfo = Nothing
            m_BI = Nothing
            Me.DisposeReport()
        End Sub
        ''' <summary>
        ''' Closes Word and Excel documents without saving and disposes an active report's
        ''' ReportBase. m_Document is cleared even when closing throws. HTML and spreadsheet
        ''' documents are not handled, so m_Document keeps them.
        ''' </summary>
        Friend Sub DisposeReport()
            Select Case m_ReportType
                Case ReportType.ActiveReport
                    Try
                        If m_Document IsNot Nothing Then
                            CType(m_Document, ActiveReport.Reports.ReportBase.ARDocument).ReportBase.Dispose()
                            m_Document = Nothing
                        End If
                    Catch
                        m_Document = Nothing
                    End Try
                Case ReportType.Word
                    Try
                        If m_Document IsNot Nothing Then
                            CType(m_Document, Word.Reports.ReportBase).Close(False)
                            m_Document = Nothing
                        End If
                    Catch
                        m_Document = Nothing
                    End Try
                Case ReportType.Excel
                    Try
                        If m_Document IsNot Nothing Then
                            CType(m_Document, Excel.Reports.ReportBase).Close(False)
                            m_Document = Nothing
                        End If
                    Catch
                        m_Document = Nothing
                    End Try
            End Select
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property InPreviewMode() As Boolean
            Get
                Return m_InPreviewMode
            End Get
        End Property

        ''' <summary>
        ''' The setter re-reads Report_Language from the new item. The language changes only if that
        ''' item supplies an Int32 value; otherwise the previous number stays.
        ''' </summary>
        Public Property BusinessItem() As BusinessObjects.BusinessItem
            <DebuggerStepThrough()> Get
                Return m_BI
            End Get
            <DebuggerStepThrough()> Set(ByVal Value As BusinessObjects.BusinessItem)
                m_BI = Value
                SetLanguage()
            End Set
        End Property

        Public ReadOnly Property Portal() As Portal
            <DebuggerStepThrough()> Get
                Return m_Portal
            End Get
        End Property

        Public ReadOnly Property ActiveReportDataBinder() As ActiveReport.DataBinder
            <DebuggerStepThrough()> Get
                Return Me.m_ARDataBinder
            End Get
        End Property

        Public ReadOnly Property ActiveReportReportBinder() As ActiveReport.Reports.ReportBase
            <DebuggerStepThrough()> Get
                Return Me.m_ARReportBinder
            End Get
        End Property

        Friend Sub SetActiveReportReportBinder(ByVal ReportBinder As ActiveReport.Reports.ReportBase)
            m_ARReportBinder = ReportBinder
        End Sub

        ''' <summary>
        ''' Returns an empty string rather than Nothing, so callers can test the result with
        ''' &lt;&gt; "" directly.
        ''' </summary>
        Public ReadOnly Property SQLMaster() As String
            <DebuggerStepThrough()> Get
                Return If(m_SQLMaster, "")
            End Get
        End Property

        Public ReadOnly Property SQLDetail() As String
            <DebuggerStepThrough()> Get
                Return If(m_SQLDetail, "")
            End Get
        End Property

        Public ReadOnly Property ReportFile() As String
            <DebuggerStepThrough()> Get
                Return m_ReportFile
            End Get
        End Property

        ''' <summary>
        ''' Set in InitializeReport and LanguageChanged from the definition's "Medium" text. It is
        ''' also used as the document name for printing and as the base of the default file name.
        ''' </summary>
        Public Property ReportName As String

        ''' <summary>
        ''' Returns a default name for the report to be saved when the report is opened in the viewer
        ''' </summary>
        ''' <returns>the default name for the report</returns>
        ''' <remarks></remarks>
        Public Function GetDefaultSaveAsFileName() As String
            ' Reads ActiveReportReportBinder, which is assigned only by RunReport for active
            ' reports or by SetActiveReportReportBinder; before that the property is Nothing. A
            ' non-empty name from the binder is returned unchanged.
            Dim defaultFileName As String = ActiveReportReportBinder.GetDefaultSaveAsFileName()
            If Not String.IsNullOrEmpty(defaultFileName) Then Return defaultFileName

            defaultFileName = ReportName

            Dim bi As BusinessObjects.BusinessItem = Me.BusinessItem
            ' Item-specific parts are appended only for an open, saved item (ID not 0).
            ' Invalid-character replacement also happens only in this branch, so a plain
            ' ReportName is returned unmodified.
            If bi IsNot Nothing AndAlso bi.ID <> 0 AndAlso Not bi.IsClosed Then
                Dim medium As String = Trim(Portal.Cache.GetItemTextShort(bi))
                If medium <> "" Then
                    ' Rich text captions are converted to plain text so that markup does not end
                    ' up in the file name.
                    If medium.StartsWith("<bw2html", True, Nothing) Then medium = OblaTec.BW2Browser.Tools.FormattedTextConverter.Html2Text(medium)
                    ' The object caption is appended only when it differs from the report name,
                    ' which avoids names such as "Order_Order_4711". Example: ReportName
                    ' "Invoice", caption "Order", medium "4711/A" gives "Invoice_Order_4711_A"
                    ' after the slash is replaced.
                    If String.Compare(bi.BusinessObject.CurrentCaption, ReportName) <> 0 Then defaultFileName += "_" + bi.BusinessObject.CurrentCaption
                    defaultFileName += "_" + medium
                End If

                'remove invalid file name characters
                For Each invalidChar As Char In IO.Path.GetInvalidFileNameChars()
                    defaultFileName = defaultFileName.Replace(invalidChar, "_"c)
                Next
            End If
            Return defaultFileName
        End Function

        ''' <summary>
        ''' Returns a default subject for a email containing the report as an attachment
        ''' </summary>
        ''' <returns>the default subject for the email</returns>
        ''' <remarks></remarks>
        Public Function GetDefaultSendAsEmailSubject() As String
            ' Same precondition as GetDefaultSaveAsFileName: the active report binder must have
            ' been set by RunReport.
            Return ActiveReportReportBinder.GetDefaultSendAsEmailSubject()
        End Function

        Public ReadOnly Property ReportID() As Long
            <DebuggerStepThrough()> Get
                Return Me.m_ReportID
            End Get
        End Property
        Public ReadOnly Property ReportGUID() As String
            <DebuggerStepThrough()> Get
                Return Me.m_ReportGuid
            End Get
        End Property
        Public ReadOnly Property ReportAsPdf As Boolean
            <DebuggerStepThrough()> Get
                Return m_ReportAsPdf
            End Get
        End Property
        Public ReadOnly Property ReportSecurityGroupGuid() As String
            <DebuggerStepThrough()> Get
                Return Me.m_ReportSecurityGroupGuid
            End Get
        End Property
        Public Property ReportAuthorized() As Boolean
            <DebuggerStepThrough()> Get
                Return Me.m_ReportAuthorized
            End Get
            <DebuggerStepThrough()> Set(ByVal Value As Boolean)
                Me.m_ReportAuthorized = Value
            End Set
        End Property
        Public ReadOnly Property ReportBOGUID() As String
            <DebuggerStepThrough()> Get
                Return Me.m_ReportBOGuid
            End Get
        End Property
        Public ReadOnly Property Type() As ReportType
            <DebuggerStepThrough()> Get
                Return m_ReportType
            End Get
        End Property
        Public ReadOnly Property Orientation() As ReportOrientation
            <DebuggerStepThrough()> Get
                Return m_ReportOrientation
            End Get
        End Property
        Public ReadOnly Property ReportBusinessSolutionGUID() As String
            <DebuggerStepThrough()> Get
                Return m_ReportBusinessSolutionGUID
            End Get
        End Property
        Public ReadOnly Property ReportBusinessObjectID() As Long
            <DebuggerStepThrough()> Get
                Return m_ReportBusinessObjectID
            End Get
        End Property
        Public ReadOnly Property ReportTemplateID() As Long
            <DebuggerStepThrough()> Get
                Return m_ReportTemplateID
            End Get
        End Property
        Public ReadOnly Property ReportPrinterCode() As String
            <DebuggerStepThrough()> Get
                Return m_ReportPrinterCode
            End Get
        End Property
        Public ReadOnly Property ReportPrinterCountOfCopies As Integer
            Get
                Return m_ReportPrinterCountOfCopies
            End Get
        End Property
        Public ReadOnly Property ReportPrinterCopyCode() As String
            <DebuggerStepThrough()> Get
                Return m_ReportPrinterCopyCode
            End Get
        End Property
        Public ReadOnly Property ReportAdditionalCaption1() As String
            Get
                Return m_ReportAdditionalCaption1
            End Get
        End Property
        Public ReadOnly Property ReportAdditionalCaption2() As String
            Get
                Return m_ReportAdditionalCaption2
            End Get
        End Property
        Public ReadOnly Property ReportAdditionalCaption3() As String
            Get
                Return m_ReportAdditionalCaption3
            End Get
        End Property
        Public ReadOnly Property ReportClassName() As String
            <DebuggerStepThrough()> Get
                Return Me.m_ReportClassName
            End Get
        End Property
        Public ReadOnly Property DataBinderClassName() As String
            <DebuggerStepThrough()> Get
                Return Me.m_DataBinderClassName
            End Get
        End Property
        Public ReadOnly Property Templates() As ArrayList
            <DebuggerStepThrough()> Get
                Return m_Templates
            End Get
        End Property
        Public Property SubReportProperties() As SubReportInfo
            <DebuggerStepThrough()> Get
                Return m_SubReportInfo
            End Get
            Set(ByVal Value As SubReportInfo)
                m_SubReportInfo = Value
            End Set
        End Property
        ''' <summary>
        ''' True when the report's business object is in one fixed business object group. Every call
        ''' looks up both the id and the group membership again.
        ''' </summary>
        Public ReadOnly Property IsSubReport() As Boolean
            <DebuggerStepThrough()> Get
                Return Portal.IsBOIDInGroup(Portal.GetItemIDbyGUID(Me.m_ReportBOGuid), "5fec98ec-85fa-4316-a778-f99fd888d4fa")
            End Get
        End Property
        ''' <summary>
        ''' Keys are ids and values are their 1-based positions, as filled by the dataset-oriented
        ''' constructor. The table is empty for every other constructor.
        ''' </summary>
        Public ReadOnly Property DatasetOrientedIDs() As Hashtable
            <DebuggerStepThrough()> Get
                Return Me.m_DatasetOrientedIDs
            End Get
        End Property
        Public ReadOnly Property DefaultIDs() As Long()
            <DebuggerStepThrough()> Get
                Return Me.m_DefaultIDs
            End Get
        End Property
        Public ReadOnly Property DefaultIDs2() As Long()
            <DebuggerStepThrough()> Get
                Return Me.m_DefaultIDs2
            End Get
        End Property
        Public ReadOnly Property DefaultIDs3() As Long()
            <DebuggerStepThrough()> Get
                Return Me.m_DefaultIDs3
            End Get
        End Property
        Public ReadOnly Property PreviewIDs() As Long()
            <DebuggerStepThrough()> Get
                Return Me.m_PreviewIDs
            End Get
        End Property
        ''' <summary>
        ''' Callers may replace the table as a whole. InitializeReport writes into whatever table is
        ''' current at that moment.
        ''' </summary>
        Public Property RuntimeProperties() As Hashtable
            <DebuggerStepThrough()> Get
                Return Me.m_RuntimeProperties
            End Get
            <DebuggerStepThrough()> Set(ByVal Value As Hashtable)
                Me.m_RuntimeProperties = Value
            End Set
        End Property
        Public ReadOnly Property Document() As Object
            <DebuggerStepThrough()> Get
                Return Me.m_Document
            End Get
        End Property
        ''' <summary>
        ''' Lets other report classes in the assembly install a document, for example after running
        ''' a report themselves. The previous document is not disposed.
        ''' </summary>
        Friend Sub SetDocument(ByVal Document As Object)
            m_Document = Document
        End Sub
        Public ReadOnly Property InDesignMode() As Boolean
            <DebuggerStepThrough()> Get
                Return Me.m_InDesignMode
            End Get
        End Property
        Public Property PrinterName As String
            <DebuggerStepThrough()> Get
                Return m_PrinterName
            End Get
            <DebuggerStepThrough()> Set(value As String)
                m_PrinterName = value
            End Set
        End Property
        Public Property SelectedSubReportFilters() As Hashtable
            <DebuggerStepThrough()> Get
                Return Me.m_SelectedSubReportFilters
            End Get
            <DebuggerStepThrough()> Set(ByVal Value As Hashtable)
                Me.m_SelectedSubReportFilters = Value
            End Set
        End Property
        Public Property Cancelled() As Boolean
            <DebuggerStepThrough()> Get
                Return Me.m_Cancelled
            End Get
            <DebuggerStepThrough()> Set(ByVal Value As Boolean)
                Me.m_Cancelled = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting the number translates the report name and captions again at once, through
        ''' LanguageChanged.
        ''' </summary>
        Public Property LanguageNumber() As Integer
            Get
                Return Me.m_LanguageNo
            End Get
            Set(ByVal Value As Integer)
                Me.m_LanguageNo = Value
                Me.LanguageChanged()
            End Set
        End Property

        ''' <summary>
        ''' Uses the engine's language number, which may be -1 if no report language has been set.
        ''' </summary>
        Public Function GetLanguageCulture() As System.Globalization.CultureInfo
            Return m_Portal.User.GetLanguageCulture(m_LanguageNo)
        End Function

        Public Property CustomData As Hashtable
            <DebuggerStepThrough()> Get
                Return m_CustomData
            End Get
            <DebuggerStepThrough()> Set(ByVal value As Hashtable)
                m_CustomData = value
            End Set
        End Property
        Public Property ColorFaultyData As Color
            <DebuggerStepThrough()> Get
                Return Me.m_ColorFaultyData
            End Get
            <DebuggerStepThrough()> Set(ByVal Value As Color)
                Me.m_ColorFaultyData = Value
            End Set
        End Property

        Public Property WordApplication As Tools.OfficeIntegration.Word.Application
            Get
                Return Me.m_WordApp
            End Get
            Set(value As Tools.OfficeIntegration.Word.Application)
                Me.m_WordApp = value
            End Set
        End Property


#End Region

#Region " Public Functions "

        ''' <summary>
        ''' Returns a BusinessItem's text value
        ''' </summary>
        ''' <param name="itemID">BusinessItem's name</param>
        ''' <param name="format">The format used to return the BusinessItem's name</param>
        ''' <returns>Returns the BusinessItem's name for the specified Format</returns>
        ''' <remarks></remarks>
        Public Function GetItemText(ByVal itemID As Long, ByVal format As String) As String
            Return Portal.Cache.GetItemText(Me.m_LanguageNo, itemID, format)
        End Function

        ''' <summary>
        ''' Returns a BusinessItem's short caption
        ''' </summary>
        ''' <param name="itemID">BusinessItem's ID</param>
        ''' <returns>Returns the BusinessItem's short caption</returns>
        ''' <remarks></remarks>
        Public Function GetItemTextShort(ByVal itemID As Long) As String
            Return Portal.Cache.GetItemText(Me.m_LanguageNo, itemID, "short")
        End Function

        ''' <summary>
        ''' Returns a business item's medium caption
        ''' </summary>
        ''' <param name="itemID">BusinessItem's ID</param>
        ''' <returns>Returns the BusinessItem's medium caption</returns>
        ''' <remarks></remarks>
        Public Function GetItemTextMedium(ByVal itemID As Long) As String
            Return Portal.Cache.GetItemText(Me.m_LanguageNo, itemID, "medium")
        End Function

        ''' <summary>
        ''' Returns a business item's long caption
        ''' </summary>
        ''' <param name="itemID">BusinessItem's ID</param>
        ''' <returns>Returns the business item's long caption</returns>
        ''' <remarks></remarks>
        Public Function GetItemTextLong(ByVal itemID As Long) As String
            Return Portal.Cache.GetItemText(Me.m_LanguageNo, itemID, "long")
        End Function

        ''' <summary>
        ''' Returns a business item's ID
        ''' </summary>
        ''' <param name="itemID">BusinessItem's ID</param>
        ''' <returns>Returns a BusinessItem's ID based on ItemID</returns>
        ''' <remarks></remarks>
        Public Function GetItemID(ByVal itemID As Long, ByVal format As String) As Long
            Return Portal.Cache.GetItemID(itemID, format)
        End Function

        ''' <summary>
        ''' Returns a business item's Globally Unique Identifier (GUID)
        ''' </summary>
        ''' <param name="itemID">BusinessItem's ID</param>
        ''' <returns>Returns a BusinessItem's guid based on ItemID</returns>
        ''' <remarks></remarks>
        Public Function GetItemGuid(ByVal itemID As Long, ByVal format As String) As String
            Return Portal.Cache.GetItemText(itemID, format)
        End Function

        ''' <summary>
        ''' Returns a business item's caption
        ''' </summary>
        ''' <param name="key">BusinessItem's Key</param>
        ''' <returns>Returns the translated caption in the culture&language set in the BusinessItem</returns>
        ''' <remarks></remarks>
        Public Function GetCaptionByKey(ByVal key As String) As String
            If key = "" Then
                Return ""
            ElseIf m_LanguageNo >= 0 Then
                Dim caption As String = m_BI.Portal.Translation.GetFieldCaption(key, Format(m_LanguageNo, "00"), CType(m_BI.BusinessSolution, OblaTec.BW2Browser.Infos.StreamBasedInfo).GUID)
                If caption = OblaTec.BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then Return key
                Return caption
            End If
            Return m_BI.GetCaptionByKey(key)
        End Function

        ''' <summary>
        ''' Sets the language based on the business item's reporting language
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SetLanguage()
            ' Only an Int32 value is accepted. A missing value, or a value of any other type,
            ' keeps the current number, which is -1 for a new engine.
            Dim reportLanguage As Object = m_BI.GetObject("Report_Language")
            If TypeOf reportLanguage Is Int32 Then m_LanguageNo = DirectCast(reportLanguage, Int32)
        End Sub

        ''' <summary>
        ''' Returns the reporttype for the specified report
        ''' </summary>
        ''' <param name="BOGUID">Guid of the report</param>
        ''' <returns>Reporttype of the report</returns>
        ''' <remarks></remarks>
        Public Shared Function GetReportType(ByVal BOGUID As String) As ReportType
            ' Several business object GUIDs map to ActiveReport. Any GUID not listed returns
            ' Nothing, which for this enum is 0 and is no member.
            Select Case BOGUID
                Case "c056d7b0-5fdc-4404-a16e-4de358242596", "3333653c-c377-4b6a-ac38-e06a81bac4e5", "025bee34-19cc-4889-bdd3-4ec5a5c24ac2"
                    ' ActiveReports
                    Return ReportType.ActiveReport
                Case "e4d53026-4105-4201-9bae-d54c77bdddbd"
                    ' Excel
                    Return ReportType.Excel
                Case "a4f7a4cd-9658-46e5-9d9d-18c51a1450ad"
                    ' Word
                    Return ReportType.Word
                Case "5f37b391-5bb1-4b49-a7a1-5ddac3696821"
                    ' Html
                    Return ReportType.HTML
                Case "e6ca5de7-6df6-476f-bc83-9375c52f1989"
                    ' SpreadSheet
                    Return ReportType.SpreadSheet
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the report orientation of the specified report
        ''' </summary>
        ''' <param name="OrientationGUID">Guid of the report</param>
        ''' <returns>Report orientation of the specified report</returns>
        ''' <remarks></remarks>
        Public Shared Function GetReportOrientation(ByVal OrientationGUID As String) As ReportOrientation
            ' There is no Return after the Select, so an unlisted GUID gives the enum's default of
            ' 0. PreviewReport then treats such a report as neither SQL, Dataset nor Selection.
            Select Case OrientationGUID
                Case "a0331683-3905-46b6-92ce-0641ef316e7a"
                    Return ReportOrientation.Dataset
                Case "3c1da96b-a00a-443c-804d-981271abeff2"
                    Return ReportOrientation.Selection
                Case "5c521d29-9c89-4fd9-895b-cbfe67e39ffb"
                    Return ReportOrientation.SQL
            End Select
        End Function

        ''' <summary>
        ''' Sets the databinder for the report
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SetReportDataBinder()
            Try
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        Dim DataBinder As ActiveReport.DataBinder = Nothing
                        Dim DataBinderType As Type = GetType(ActiveReport.DataBinder)
                        If m_DataBinderClassName <> "" Then
                            Try
                                ' A class name that cannot be resolved is ignored, and the default
                                ' binder type is used instead.
                                DataBinderType = m_BI.Application.BusinessItems().GetType(m_DataBinderClassName)
                            Catch ex As Exception
                                ' DataBinder type can not be resolved
                            End Try
                        End If
                        DataBinder = CType(m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(ActiveReport.DataBinder), DataBinderType), ActiveReport.DataBinder)
                        DataBinder.Init(Me, m_SubReportInfo.Restrictions)
                        m_ARDataBinder = DataBinder
                    Case ReportType.Excel

                    Case ReportType.Word

                    Case ReportType.HTML

                End Select
            Catch ex As ReportException
                Me.DisposeReport()
                Throw New Exception(ex.Message)
            Catch ex As Exception
                DisposeReport()
                Throw New Exception(m_BI.GetCaptionByKey("BW2DataboundFailed") & vbCrLf & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Reopens the item only if it exists and is closed. The return value tells the caller
        ''' whether it now owns a fresh instance that it should close when done, as
        ''' PrintActiveReport does.
        ''' </summary>
        Friend Function ReOpenBItem() As Boolean
            If Not m_BI Is Nothing AndAlso m_BI.IsClosed Then
                m_BI = Portal.OpenItem(m_BI.ID)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Downloads a default report, if it is not existing or the hash value is not equal 
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub DownloadDefaultReport()
            ' asPdf starts True, and True means the layout is downloaded. It becomes False when
            ' the existing file's layout hash matches the definition's stored hash, or when the
            ' file exists but cannot be read.
            m_ReportFile = GetFileName(m_BI.Portal, m_ReportGuid, m_ReportType, ReportEngine.GetDownloadFolder(Portal))
            Dim asPdf As Boolean = True
            If File.Exists(m_ReportFile) Then
                Try
                    Dim Reopen As Boolean = False
                    Select Case m_ReportType
                        ' Word and Excel layouts are read with the reopen flag set. Other types
                        ' read their layout file directly.
                        Case ReportType.Word, ReportType.Excel
                            Reopen = True
                    End Select
                    Dim b As Boolean = True
                    Dim layout = ""
                    ' A BW2Exception while reading the layout only clears b. The hash is then not
                    ' compared and the file is downloaded again.
                    Try
                        layout = DefinitionBase.GetLayout(m_ReportFile, Reopen)
                    Catch ex As BW2Exception
                        b = False
                    End Try
                    ' Example: a stored hash equal to the hash of the file's layout keeps the
                    ' file; any difference, including an empty stored hash, downloads the layout
                    ' again.
                    If b AndAlso DefinitionBase.GetLayoutHash(layout) = Me.GetItemText(Me.m_ReportID, "[{Report_LayoutHash}]") Then
                        asPdf = False
                    End If
                Catch ex As IOException
                    asPdf = False
                Catch ex As BW2Exception
                    ' Only a BW2Exception whose message starts with "unable to read file:"
                    ' suppresses the download. Any other BW2Exception leaves the flag True.
                    If ex.Message.StartsWith("unable to read file:") Then
                        asPdf = False
                    End If
                End Try
            End If
            If asPdf = True Then DownloadReport(Me.m_BI, Me.m_ReportGuid, Me.m_ReportFile)
        End Sub

        ''' <summary>
        ''' Opens the report definition through the business item and writes its layout to ToPath.
        ''' Any failure is replaced by a generic exception whose text is the translated download
        ''' error with [{FileName}] replaced by ToPath. The definition is always closed.
        ''' ChooseTemplateIfEmpty is not read.
        ''' </summary>
        Public Shared Sub DownloadReport(ByVal BItem As BusinessObjects.BusinessItem, ByVal ReportGUID As String, ByVal ToPath As String, Optional ByVal ChooseTemplateIfEmpty As Boolean = False)
            Dim Report As DefinitionBase = Nothing
            Try
                Report = DirectCast(BItem.OpenItem(ReportGUID), DefinitionBase)
                Report.SaveLayoutToFile(ToPath)
            Catch Ex As Exception
                Throw New Exception(Replace(BItem.GetCaptionByKey("BW2DownloadReportFailed"), "[{FileName}]", ToPath))
            Finally
                If Not Report Is Nothing Then
                    Report.Close()
                    Report = Nothing
                End If
            End Try
        End Sub
#Region "Create / Run / Print Report"

        ''' <summary>
        ''' Creates a new report instance for the current type without running it and without
        ''' storing it in m_Document. The caller owns the returned object. An unknown report type
        ''' returns Nothing.
        ''' </summary>
        Public Function CreateReport() As Object
            Try
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        Dim ReportType As Type = GetType(ActiveReport.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                ReportType = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found. Return default
                            End Try
                        End If
                        ' CreateInstance receives the report id, the expected base type and the
                        ' resolved concrete type, and passes this engine as the single constructor
                        ' argument.
                        Return m_BI.Application.BusinessItems().CreateInstance(m_ReportID, GetType(ActiveReport.Reports.ReportBase), ReportType, New Object() {Me})
                    Case ReportType.Word
                        Dim ReportType As Type = GetType(Word.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                ReportType = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found
                            End Try
                        End If
                        Return m_BI.Application.BusinessItems().CreateInstance(m_ReportID, GetType(Word.Reports.ReportBase), ReportType, New Object() {Me})
                    Case ReportType.Excel
                        Dim ReportType As Type = GetType(Excel.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                ReportType = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found. Return default
                            End Try
                        End If
                        Return m_BI.Application.BusinessItems().CreateInstance(m_ReportID, GetType(Excel.Reports.ReportBase), ReportType, New Object() {Me})
                    Case ReportType.HTML
                        Dim ReportType As Type = GetType(Html.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                ReportType = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found. Return default
                            End Try
                        End If
                        Return m_BI.Application.BusinessItems().CreateInstance(m_ReportID, GetType(Html.Reports.ReportBase), ReportType, New Object() {Me})

                    Case ReportType.SpreadSheet
                        Dim rt As Type = GetType(SpreadSheet.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                rt = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch e As Exception
                                ' Business item cannot be found. Return default
                            End Try

                        End If
                        Return m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(SpreadSheet.Reports.ReportBase), rt, New Object() {Me})
                End Select
            Catch ex As ReportException
                Me.DisposeReport()
                Throw New Exception(ex.Message)
            Catch ex As Exception
                DisposeReport()
                Throw New Exception(m_BI.GetCaptionByKey("BW2RunReportFailed") & vbCrLf & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Every call creates a new report instance and replaces m_Document. That is how
        ''' PrintActiveReport and PrintActiveReportFromConfiguration obtain a fresh document for a
        ''' copy. The timing message is written only when the run succeeds.
        ''' </summary>
        Public Sub RunReport()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ts.TraceEvent(TraceEventType.Verbose, 0, "Running report [{0}] id [{1}] for language [{2}] ...", Me.ReportName, Me.m_ReportID, Me.m_LanguageNo)
            Try
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        Dim rb As ActiveReport.Reports.ReportBase = Nothing
                        Dim rt As Type = GetType(ActiveReport.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                rt = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found
                            End Try
                        End If
                        ' The binder is stored before Run so that code reached during the run can
                        ' already see it through ActiveReportReportBinder. The document is read
                        ' only after Run has finished.
                        rb = CType(m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(ActiveReport.Reports.ReportBase), rt, New Object() {Me}), ActiveReport.Reports.ReportBase)
                        Me.m_ARReportBinder = rb
                        rb.Run()
                        m_Document = rb.Document
                    Case ReportType.Word
                        ' Serial letter document infos must exist before the Word report opens the
                        ' file, and they are linked to the document once it has been created.
                        Me.CreateSerialLetterInfo()
                        Dim rb As Word.Reports.ReportBase = Nothing
                        Dim rt As Type = GetType(Word.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                rt = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found
                            End Try
                        End If
                        rb = CType(m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(Word.Reports.ReportBase), rt, New Object() {Me}), Word.Reports.ReportBase)
                        Me.ApplySerialLetterInfo(rb)
                        m_Document = rb
                    Case ReportType.Excel
                        Dim rb As Excel.Reports.ReportBase = Nothing
                        Dim rt As Type = GetType(Excel.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                rt = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found
                            End Try
                        End If
                        rb = CType(m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(Excel.Reports.ReportBase), rt, New Object() {Me}), Excel.Reports.ReportBase)
                        ' Preview ids win when the array has at least one element. Nothing or an
                        ' empty array falls back to m_DefaultIDs; for example, m_PreviewIDs = {}
                        ' uses the default ids.
                        If m_PreviewIDs Is Nothing OrElse m_PreviewIDs.GetUpperBound(0) < 0 Then rb.ReplaceBW2PlaceHolders(m_BI, m_DefaultIDs) Else rb.ReplaceBW2PlaceHolders(m_BI, m_PreviewIDs)
                        m_Document = rb
                    Case ReportType.HTML
                        Dim rb As Html.Reports.ReportBase = Nothing
                        Dim rt As Type = GetType(Html.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                rt = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found
                            End Try
                        End If
                        rb = CType(m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(Html.Reports.ReportBase), rt, New Object() {Me}), Html.Reports.ReportBase)
                        If m_PreviewIDs Is Nothing OrElse m_PreviewIDs.GetUpperBound(0) < 0 Then rb.ReplaceBW2PlaceHolders(m_BI, m_DefaultIDs) Else rb.ReplaceBW2PlaceHolders(m_BI, m_PreviewIDs)
                        m_Document = rb

                    Case ReportType.SpreadSheet
                        Dim rb As SpreadSheet.Reports.ReportBase = Nothing
                        Dim rt As Type = GetType(SpreadSheet.Reports.ReportBase)
                        If m_ReportClassName <> "" Then
                            Try
                                rt = m_BI.Application.BusinessItems().GetType(m_ReportClassName)
                            Catch ex As Exception
                                ' Business item cannot be found
                            End Try
                        End If
                        rb = CType(m_BI.Application.BusinessItems.CreateInstance(m_ReportID, GetType(SpreadSheet.Reports.ReportBase), rt, New Object() {Me}), SpreadSheet.Reports.ReportBase)

                        ' Spreadsheet reports are run here. Word, Excel and HTML reports are only
                        ' filled with placeholders and are not run.
                        rb.Run()
                        m_Document = rb
                End Select
            Catch ex As ReportException
                DisposeReport()
                Throw New Exception(ex.Message)
            Catch ex As Exception
                DisposeReport()
                Throw New Exception(m_BI.GetCaptionByKey("BW2RunReportFailed") & vbCrLf & ex.Message)
            End Try
            sw.Stop()
            ts.Information0(String.Format("Finished running report [{0}] in [{1}] ms", Me.ReportName, sw.ElapsedMilliseconds))
        End Sub

        ''' <summary>
        ''' Marks the engine as previewing, runs the report when no document exists, and shows it in
        ''' the viewer or application that fits its type. Cancelled is checked again after the run,
        ''' because running can set it.
        ''' </summary>
        Public Sub ShowReport()
            m_InPreviewMode = True
            Dim startTime As DateTime
            Try
                If Cancelled Then Exit Sub
                If (OblaTec.BW2Browser.Portal.LogGetTables) Then
                    startTime = DateTime.Now
                    m_Portal.Trace.Log("START ShowReport", Me)
                End If
                Dim printer As String
                If m_Document Is Nothing Then
                    ' The printer code is resolved without falling back to the system default. An
                    ' unmapped code, or the dialog marker, leaves PrinterName unchanged.
                    If Not String.IsNullOrEmpty(ReportPrinterCode) Then
                        ts.TraceEvent(TraceEventType.Information, 0, "Printer code is defined for report: [{0}]. Resolving to printer name...", ReportPrinterCode)
                        printer = GetPrinterNameByCode(ReportPrinterCode, False)
                        If Not String.IsNullOrEmpty(printer) Then
                            ts.TraceEvent(TraceEventType.Information, 0, "Printer code [{0}] has been resolved to printer name [{1}]. Printer name is assigned to the report engine", ReportPrinterCode, printer)
                            PrinterName = printer
                        End If
                    End If
                    Me.RunReport()
                End If
                If Cancelled Then Exit Sub
                RaiseEvent OnBeforeShow(m_Document)
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        ' The viewer receives this engine and works with its document. The
                        ' document is therefore not disposed after Show.
                        Dim ARReportBinder As ActiveReport.Viewer = CType(m_BI.CreateItem("0405602f-7cea-4e69-a81d-b998c817707e", False), ActiveReport.Viewer)
                        ARReportBinder.ReportEngine = Me

                        If PrinterName <> "" Then CType(m_Document, ActiveReport.Reports.ReportBase.ARDocument).InnerDocument.Printer.PrinterName = PrinterName
                        ARReportBinder.Show()
                        ' leave document alive
                    Case ReportType.Word
                        ' Word and Excel are made visible and then released, so the user keeps
                        ' working with the document in the Office application.
                        CType(m_Document, Word.Reports.ReportBase).Application.Show()
                        CType(m_Document, Word.Reports.ReportBase).Release()
                    Case ReportType.Excel
                        CType(m_Document, Excel.Reports.ReportBase).Application.Show()
                        CType(m_Document, Excel.Reports.ReportBase).Release()
                    Case ReportType.HTML
                        CType(m_Document, Html.Reports.ReportBase).Show()
                    Case ReportType.SpreadSheet
                        Dim ARReportBinder As SpreadSheet.Viewer = CType(m_BI.CreateItem("18e1effa-2793-4698-ba16-408ac4e79564", False), SpreadSheet.Viewer)
                        ARReportBinder.ReportEngine = Me
                        ARReportBinder.Show()
                End Select
                RaiseEvent OnAfterShow(m_Document)
                If (OblaTec.BW2Browser.Portal.LogGetTables) Then
                    Dim endTime As DateTime = DateTime.Now
                    m_Portal.Trace.LogTiming("END ShowReport: " & Format(endTime, "HH:mm:ss.ffff"), CInt(endTime.Subtract(startTime).TotalMilliseconds))
                End If
            Catch ex As Exception
                DisposeReport()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' For active reports the designer item replaces m_BI, so later lookups through
        ''' BusinessItem use the designer. HTML throws NotImplementedException, which the handler
        ''' below also passes through after disposing the document.
        ''' </summary>
        Public Sub DesignReport()
            Try
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        Dim ARDesigner As ActiveReport.Designer.Designer = CType(m_BI.CreateItem("e1b97701-fd6b-4d0a-9e1d-2ff01d4398c7", False), ActiveReport.Designer.Designer)
                        ARDesigner.ReportEngine = Me
                        m_BI = ARDesigner
                        ARDesigner.Show()
                    Case ReportType.Word
                        ' As in RunReport, serial letter infos are created before the Word
                        ' template viewer opens the file, and linked afterwards.
                        CreateSerialLetterInfo()

                        Dim Word As New Word.TemplateViewer(Me)
                        ApplySerialLetterInfo(Word)
                        Word.Application.Show()
                        Word.Release()
                    Case ReportType.Excel
                        Dim Excel As New Excel.TemplateViewer(Me)
                        Excel.Application.Show()
                        Excel.Release()
                    Case ReportType.HTML
                        Throw New NotImplementedException("Html report designer is not supported")
                    Case ReportType.SpreadSheet
                        Dim sp = New SpreadSheet.TemplateViewer(Me)
                        sp.Application.Show()
                        sp.Release()
                End Select
            Catch ex As Exception
                DisposeReport()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Forwards directly to PrintReportInner. An empty UsePrinterName means the printer is
        ''' resolved from the report's own settings.
        ''' </summary>
        Public Sub PrintReport(Optional ShowPrinterDialog As Boolean = True, Optional UsePrinterName As String = "", Optional numberOfCopies As Integer = 1)
            PrintReportInner(ShowPrinterDialog, UsePrinterName, numberOfCopies)
        End Sub
        ''' <summary>
        ''' Retrieve print job configuration and page settings from configuration by id
        ''' </summary>
        ''' <param name="printJobConfigurationId">Id of configuration</param>
        ''' <param name="configurationList">Target list for person job configurations</param>
        ''' <returns></returns>
        Protected Function GetPrintJobConfigurations(ByVal printJobConfigurationId As Long, ByVal configurationList As List(Of ActiveReportPrintJob)) As Boolean
            ' The id is a Long, so CStr produces digits only when it is concatenated into the
            ' query.
            Dim Table As Tools.Table = Portal.GetTable("SELECT * FROM twofPrintJobs WHERE PrintJob_PrintJobConfiguration_ID = " & CStr(printJobConfigurationId) & " ORDER BY PrintJob_OrderNumber ASC")
            ts.TraceEvent(TraceEventType.Verbose, 0, "Loading printer job configuration by id [{0}]. Found {1} job definition(s)", _
                          printJobConfigurationId, Table.RowCount)
            For i As Integer = 0 To Table.RowCount - 1
                Dim tmp As New ActiveReportPrintJob
                configurationList.Add(tmp)
                ' The job is added to the list before its settings are read, so it is already in
                ' the list if a later step returns False.
                tmp.countOfCopies = CInt(Table.GetValue(i, "PrintJob_Copies"))
                Dim bi As Long = CLng(Table.GetValue(i, "PrintJob_FirstPage_PrinterMapping_ID"))
                If bi <> 0 Then
                    Dim pm As BusinessObjects.BusinessItem = Portal.OpenItem(bi)
                    Try
                        If pm IsNot Nothing Then
                            Dim settings As String = CStr(pm.Properties("Runtime_PrinterSetting_PageSettingsStream").Value)
                            If String.IsNullOrEmpty(settings) Then
                                Dim mapName As String = CType(pm.Properties("PrinterMapping_Name").Value, String)
                                BusinessItem.MsgBox(String.Format(GetCaptionByKey("PrintErrorNoLocalPrinterSettingsForMappingName"), mapName), "PrinterError", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                Return False
                            Else
                                tmp.firstPageSettings = settings
                            End If
                        End If
                    Finally
                        If pm IsNot Nothing Then
                            pm.Close()
                        End If
                    End Try
                End If
                ' The next-page mapping is handled exactly like the first-page mapping. Only the
                ' caption context in the message box differs.
                bi = CLng(Table.GetValue(i, "PrintJob_NextPage_PrinterMapping_ID"))
                If bi <> 0 Then
                    Dim pm As BusinessObjects.BusinessItem = Portal.OpenItem(bi)
                    Try
                        If pm IsNot Nothing Then
                            Dim settings As String = CStr(pm.Properties("Runtime_PrinterSetting_PageSettingsStream").Value)
                            If String.IsNullOrEmpty(settings) Then
                                Dim mapName As String = CType(pm.Properties("PrinterMapping_Name").Value, String)
                                BusinessItem.MsgBox(String.Format(GetCaptionByKey("PrintErrorNoLocalPrinterSettingsForMappingName"), mapName), "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                Return False
                            Else
                                tmp.nextPageSettings = settings
                            End If
                        End If
                    Finally
                        If pm IsNot Nothing Then
                            pm.Close()
                        End If
                    End Try
                End If
            Next
            Return True
        End Function
        ''' <summary>
        ''' Returns a pagesettings object from the xml, if available
        ''' </summary>
        ''' <returns></returns>
        Private Shared Function GetPrintDefaultPageSettings(pageSettingsXml As String) As PageSettings
            Dim defaultSettings As PageSettings = Nothing
            Dim ps As New XmlSerializer(GetType(PageSettings))
            Dim sr As StringReader = Nothing
            Try
                If Not String.IsNullOrEmpty(pageSettingsXml) Then
                    sr = New StringReader(pageSettingsXml)
                    defaultSettings = CType(ps.Deserialize(sr), PageSettings)
                End If
                Return defaultSettings
            Catch ex As Exception
                Portal.CurrentInstance.Application.StartItem.MsgBox(ex.Message, "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Portal.CurrentInstance.Trace.Log(ex)
            Finally
                If sr IsNot Nothing Then
                    sr.Close()
                    sr = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Prints one job per configuration and counts copies across all of them in pageCount. When
        ''' the count reaches exactly 2, IsCopy is set and the report is run again; later copies
        ''' reuse that second run. A configuration with neither first-page nor next-page settings
        ''' prints nothing.
        ''' </summary>
        Private Sub PrintActiveReportFromConfiguration(ByVal printJobConfigurations As List(Of ActiveReportPrintJob))
            ts.TraceEvent(TraceEventType.Verbose, 0, "Running report with job [{0}] configurations...", _
                If(printJobConfigurations IsNot Nothing, printJobConfigurations.Count, 0))
            Try
                ' Only active reports can be printed from a job configuration. Other types throw,
                ' and the handler disposes the document and rethrows.
                If Me.m_ReportType <> ReportType.ActiveReport Then Throw New InvalidOperationException
                Me.m_Cancelled = False
                IsCopy = False
                Dim pageCount = 0
                For Each c As ActiveReportPrintJob In printJobConfigurations
                    ' PrintDocument sets Cancelled when the user aborts a print, so checking it
                    ' between jobs stops all remaining output.
                    If Cancelled Then Exit Sub
                    RunReport()
                    Dim ardoc As ActiveReport.Reports.ReportBase.ARDocument = Nothing
                    If Not String.IsNullOrEmpty(c.nextPageSettings) Then
                        ' With next-page settings, each copy is printed as two jobs: page 1 with
                        ' the first-page settings, then pages 2 to the last page with the
                        ' next-page settings. Three copies therefore make six print jobs.
                        For j As Integer = 1 To c.countOfCopies
                            pageCount += 1
                            If pageCount = 2 Then
                                IsCopy = True
                                RunReport()
                            End If
                            ardoc = CType(Me.m_Document, ActiveReport.Reports.ReportBase.ARDocument)
                            ardoc.InnerDocument.Name = ReportName

                            Dim ab As GrapeCity.ActiveReports.SectionReport = CType(ardoc.ReportBase.InnerActiveReport, GrapeCity.ActiveReports.SectionReport)
                            ' The page settings are applied to the section report's printer, and
                            ' its printer settings are copied to the inner document that actually
                            ' prints.
                            CType(ab.Document.Printer, PrintDocument).DefaultPageSettings = GetPrintDefaultPageSettings(c.firstPageSettings)

                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings = CType(ab.Document.Printer, PrintDocument).DefaultPageSettings.PrinterSettings
                            ' Restricts this job to page 1 only, one copy, on the first-page paper
                            ' size.
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.PrintRange = PrintRange.SomePages
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.FromPage = 1
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.ToPage = 1
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.Copies = 1
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.DefaultPageSettings.PaperSize = CType(ab.Document.Printer, PrintDocument).DefaultPageSettings.PaperSize

                            TraceDefaultPageSettings(ab, "first page")
                            ' First page
                            Dim offset As PointF = GetOffsetByPrinterName(CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.PrinterName)
                            Dim offsetHandler As OffsetPage = Nothing
                            If offset.X <> 0 OrElse offset.Y <> 0 Then offsetHandler = New OffsetPage(offset)
                            PrintDocument(ardoc, offsetHandler)
                            If Cancelled Then Exit Sub
                            ' rest of pages
                            If ardoc.InnerDocument.Pages.Count >= 2 Then
                                CType(ab.Document.Printer, PrintDocument).DefaultPageSettings = GetPrintDefaultPageSettings(c.nextPageSettings)

                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings = CType(ab.Document.Printer, PrintDocument).DefaultPageSettings.PrinterSettings
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.PrintRange = PrintRange.SomePages
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.FromPage = 2
                                ' MaximumPage is the upper bound for the page range, so every page
                                ' from 2 on is printed.
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.ToPage = CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.MaximumPage
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.Copies = 1
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.DefaultPageSettings.PaperSize = CType(ab.Document.Printer, PrintDocument).DefaultPageSettings.PaperSize

                                TraceDefaultPageSettings(ab, "next pages")
                                offset = GetOffsetByPrinterName(CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.PrinterName)
                                offsetHandler = Nothing
                                If offset.X <> 0 OrElse offset.Y <> 0 Then offsetHandler = New OffsetPage(offset)
                                PrintDocument(ardoc, offsetHandler)
                                If Cancelled Then Exit Sub
                            End If
                        Next
                    ElseIf Not String.IsNullOrEmpty(c.firstPageSettings) Then
                        ' Without next-page settings, the whole document uses the first-page
                        ' settings for all pages.
                        For j = 1 To c.countOfCopies
                            pageCount += 1
                            If pageCount = 2 Then
                                IsCopy = True
                                RunReport()
                            End If
                            ardoc = CType(Me.m_Document, ActiveReport.Reports.ReportBase.ARDocument)
                            ardoc.InnerDocument.Name = ReportName

                            Dim ab As GrapeCity.ActiveReports.SectionReport = CType(ardoc.ReportBase.InnerActiveReport, GrapeCity.ActiveReports.SectionReport)
                            CType(ab.Document.Printer, PrintDocument).DefaultPageSettings = GetPrintDefaultPageSettings(c.firstPageSettings)
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings = CType(ab.Document.Printer, PrintDocument).DefaultPageSettings.PrinterSettings
                            CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.PrintRange = PrintRange.AllPages

                            TraceDefaultPageSettings(ab, "all pages")


                            Dim offset As PointF = GetOffsetByPrinterName(CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.PrinterName)
                            Dim offsetHandler As OffsetPage = Nothing
                            If offset.X <> 0 OrElse offset.Y <> 0 Then
                                offsetHandler = New OffsetPage(offset)
                            End If

                            ' The first copy is printed on its own. The second iteration prints
                            ' the remaining copies as a single job and leaves the loop. Example:
                            ' countOfCopies 3 gives one job with 1 copy, then one job with 2
                            ' copies.
                            If j = 1 Then
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.Copies = 1
                                PrintDocument(ardoc, offsetHandler)
                            Else
                                CType(ardoc.InnerDocument.Printer, PrintDocument).PrinterSettings.Copies = CShort(c.countOfCopies - 1) ' make a copy of printjob only one copy
                                PrintDocument(ardoc, offsetHandler)
                                Exit For
                            End If

                        Next
                    End If

                Next
            Catch e As Exception
                Me.DisposeReport()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes only when the switch is exactly Verbose. The printer name and paper source are
        ''' read defensively, and any exception while formatting them is swallowed so tracing can
        ''' never stop a print.
        ''' </summary>
        Private Sub TraceDefaultPageSettings(ByVal ar As GrapeCity.ActiveReports.SectionReport, ByVal appliedToPages As String)
            If ts.Switch.Level = SourceLevels.Verbose Then
                If CType(ar.Document.Printer, PrintDocument).DefaultPageSettings Is Nothing Then
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Applied page settings for [{0}]. DefaultPageSettings are null.", appliedToPages)
                Else
                    Try
                        ts.TraceEvent(TraceEventType.Verbose, 0, "Applied page settings for [{0}]. Printer name [{1}], paper source [{2}]", _
                           appliedToPages, If(CType(ar.Document.Printer, PrintDocument).DefaultPageSettings.PrinterSettings IsNot Nothing, CType(ar.Document.Printer, PrintDocument).DefaultPageSettings.PrinterSettings.PrinterName, "-"), _
                           If(CType(ar.Document.Printer, PrintDocument).DefaultPageSettings.PaperSource IsNot Nothing AndAlso CInt(CType(ar.Document.Printer, PrintDocument).DefaultPageSettings.PaperSource.Kind) > 0, CObj(CType(ar.Document.Printer, PrintDocument).DefaultPageSettings.PaperSource), "-"))
                    Catch e As Exception
                        ' ignore trace failures
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' The offset handler is attached only for this single print and detached in Finally, so
        ''' repeated prints on the same document never stack handlers. A False result from Print
        ''' marks the engine as cancelled; a True result does not clear an earlier cancellation.
        ''' </summary>
        Private Sub PrintDocument(ByVal doc As ActiveReport.Reports.ReportBase.ARDocument, ByVal offsetHanlder As OffsetPage, Optional ShowPrintDialog As Boolean = False)
            Dim wasPrinted As Boolean = False
            If offsetHanlder IsNot Nothing Then
                AddHandler CType(doc.InnerDocument.Printer, PrintDocument).PrintPage, AddressOf offsetHanlder.ApplyOffset
                Try
                    wasPrinted = doc.Print(ShowPrintDialog, True, True)
                Finally
                    RemoveHandler CType(doc.InnerDocument.Printer, PrintDocument).PrintPage, AddressOf offsetHanlder.ApplyOffset
                End Try
            Else
                wasPrinted = doc.Print(ShowPrintDialog, True, True)
            End If

            ' handle cancelled report
            If Not wasPrinted Then m_Cancelled = True
        End Sub

        ''' <summary>
        ''' Returns Nothing when the report has no linked print job configuration. It returns an
        ''' empty list when a configuration was found but could not be loaded, which leads
        ''' PrintActiveReport to print nothing. The link is looked up with the flag True first, then
        ''' with False.
        ''' </summary>
        Private Function CheckForPrinterDefinedByReport() As List(Of ActiveReportPrintJob)
            Dim configurationList As List(Of ActiveReportPrintJob) = Nothing
            Dim reportPrintJobConfiguration As Long = 0
            Dim reportID As Long = 0
            Try
                reportID = Portal.GetItemIDbyGUID(ReportGUID)
            Catch
                reportID = 0
            End Try
            ' Try to resolve printer settings from associated report setup in PackageManager
            ' Get printer id from report link
            If reportID <> 0 Then
                reportPrintJobConfiguration = _
                    ActiveReport.Definition.GetAssociatedPrintJobConfigurationLinkProperty(reportID, _
                                                                              "PrintJobConfigurationLink_PrintJobConfiguration_ID", _
                                                                              True)
                If reportPrintJobConfiguration = 0 Then
                    reportPrintJobConfiguration = _
                        ActiveReport.Definition.GetAssociatedPrintJobConfigurationLinkProperty(reportID, _
                                                                                  "PrintJobConfigurationLink_PrintJobConfiguration_ID", _
                                                                                  False)
                End If
                If reportPrintJobConfiguration <> 0 Then
                    configurationList = New List(Of ActiveReportPrintJob)
                    ' Run report with configuration list
                    If Not GetPrintJobConfigurations(reportPrintJobConfiguration, configurationList) Then
                        configurationList.Clear()
                    End If
                End If
            End If
            Return configurationList
        End Function

        ''' <summary>
        ''' Runs the report if needed and resets Cancelled before printing. Word, Excel and HTML
        ''' print numberOfCopies separate jobs. Spreadsheet has no branch here, so nothing is
        ''' printed for it.
        ''' </summary>
        Private Sub PrintReportInner(ByVal ShowPrinterDialog As Boolean, ByVal UsePrinterName As String, ByVal numberOfCopies As Integer)
            Try
                If m_Document Is Nothing Then
                    RunReport()
                End If
                m_Cancelled = False
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        PrintActiveReport(ShowPrinterDialog, UsePrinterName, numberOfCopies)
                    Case ReportType.Word
                        For i As Integer = 1 To numberOfCopies
                            CType(m_Document, Word.Reports.ReportBase).Print(Tools.OfficeIntegration.Word.Document.PrintRange.Document)
                        Next
                    Case ReportType.Excel
                        For i As Integer = 1 To numberOfCopies
                            CType(m_Document, Excel.Reports.ReportBase).Print(1, False)
                        Next
                    Case ReportType.HTML
                        For i As Integer = 1 To numberOfCopies
                            CType(m_Document, Html.Reports.ReportBase).Print(ShowPrinterDialog)
                        Next
                End Select
            Catch ex As Exception
                Me.DisposeReport()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Resolves the printer in this order: an explicit UsePrinterName together with the
        ''' caller's dialog flag; the printer mapped from the report's printer code; a linked print
        ''' job configuration; and finally an empty printer name with the print dialog shown.
        ''' </summary>
        Private Sub PrintActiveReport(ByVal ShowPrinterDialog As Boolean, ByVal UsePrinterName As String, ByVal numberOfCopies As Integer)
            Dim printer As String = String.Empty
            ' The dialog flag is kept as text ("True"/"False") and turned back into a Boolean with
            ' CBool when printing.
            Dim showDialog As String = CStr(False)
            Dim printJobConfigurations As List(Of ActiveReportPrintJob) = Nothing
            Dim offset As New PointF
            Dim ab As ActiveReport.Reports.ReportBase.ARDocument = Nothing
            Dim offsetHandler As OffsetPage = Nothing
            Dim repoenAfterSecondPrint = False

            If String.IsNullOrEmpty(UsePrinterName) Then 'print is to execute as usual
                printer = GetPrinterNameByCode(ReportPrinterCode, False)

                If String.IsNullOrEmpty(printer) Then
                    ' Try to resolve a printer config
                    printJobConfigurations = CheckForPrinterDefinedByReport()
                    If printJobConfigurations Is Nothing Then
                        showDialog = CStr(True)
                        ts.TraceEvent(TraceEventType.Verbose, 0, "Found no printer job configuration.")
                    Else
                        ' The summary shows at most the first 10 characters of each settings
                        ' string plus its hash code, so different settings can be told apart in
                        ' the trace without dumping the whole XML.
                        If ts.Switch.Level = SourceLevels.Verbose Then
                            Dim strbuf As New StringBuilder
                            strbuf.Append("Found ").Append(printJobConfigurations.Count).Append(" configuration(s): ")
                            For Each c As ActiveReportPrintJob In printJobConfigurations
                                strbuf.Append("[first page = ").Append(If(c.firstPageSettings Is Nothing, "", If(c.firstPageSettings.Length > 10, c.firstPageSettings.Substring(0, 10) & "...", c.firstPageSettings) & " hash " & CStr(c.firstPageSettings.GetHashCode()))).Append(", next pages = ").Append(If(c.nextPageSettings Is Nothing, "", If(c.nextPageSettings.Length > 10, c.nextPageSettings.Substring(0, 10) & "...", c.nextPageSettings) & " hash " & CStr(c.nextPageSettings.GetHashCode()))).Append(", copies = ").Append(c.countOfCopies).Append("]")
                            Next
                            ts.TraceEvent(TraceEventType.Verbose, 0, strbuf.ToString)
                        End If
                        showDialog = CStr(False)
                    End If
                Else
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Printing active report with printer [{0}]. The printer is either defined as standard in prime or set by code [{1}]", _
                                  printer, ReportPrinterCode)
                    showDialog = CStr(False)
                End If
            Else
                ts.TraceEvent(TraceEventType.Verbose, 0, "Printing active report with printer [{0}] defined by a parameter", _
                              UsePrinterName)
                printer = UsePrinterName
                showDialog = CStr(ShowPrinterDialog)
            End If

            ' Print without configuration list
            If printJobConfigurations Is Nothing Then
                ' The definition's copy count applies only when the caller asked for exactly one
                ' copy. Example: caller 1 and definition 3 gives 3; caller 2 and definition 3
                ' gives 2.
                If numberOfCopies = 1 AndAlso ReportPrinterCountOfCopies > 1 Then numberOfCopies = ReportPrinterCountOfCopies
                ab = CType(Me.m_Document, ActiveReport.Reports.ReportBase.ARDocument)
                If String.IsNullOrEmpty(printer) Then
                    ab.InnerDocument.Printer.PrinterName = String.Empty
                Else
                    ab.InnerDocument.Printer.PrinterName = printer
                End If
                ab.InnerDocument.Name = ReportName
                ' The offset is looked up for the printer name the document finally carries, which
                ' may be the system default when the name was left empty.
                offset = GetOffsetByPrinterName((CType(ab.InnerDocument.Printer, PrintDocument)).PrinterSettings.PrinterName)
                If offset.X <> 0 OrElse offset.Y <> 0 Then
                    offsetHandler = New OffsetPage(offset)
                End If

                PrintDocument(ab, offsetHandler, CBool(showDialog))
                ' Each extra copy runs the report again with IsCopy set, so the report can print
                ' differently on copies. IsCopy remains True afterwards. No extra copy is printed
                ' after a cancelled first print.
                If numberOfCopies > 1 AndAlso Not Cancelled Then
                    Try
                        ' The item is reopened first, because the earlier run may have closed it.
                        ' Only an item reopened here is closed again in Finally.
                        repoenAfterSecondPrint = ReOpenBItem()
                        For i As Integer = 1 To numberOfCopies - 1
                            IsCopy = True 'Duplex print
                            RunReport()
                            ab = CType(Me.m_Document, ActiveReport.Reports.ReportBase.ARDocument)
                            ' Copies go to the resolved printer, or to the engine's PrinterName
                            ' when nothing was resolved. Copies always print without a dialog.
                            ab.InnerDocument.Printer.PrinterName = If(Not String.IsNullOrEmpty(printer), printer, PrinterName)
                            ab.InnerDocument.Name = ReportName
                            PrintDocument(ab, offsetHandler)
                        Next
                    Finally
                        ' Close bi to prevent memory leaks in case of additional runs
                        ' runs / prints
                        Try
                            If Not m_BI.IsClosed Then
                                If repoenAfterSecondPrint Then m_BI.Close()
                            End If
                        Catch
                        End Try
                    End Try
                End If
            Else ' hand over configuration list for print
                ' The same reopen-and-close handling applies when printing through a job
                ' configuration.
                Try
                    repoenAfterSecondPrint = ReOpenBItem()
                    PrintActiveReportFromConfiguration(printJobConfigurations)
                Finally
                    ' Close bi to prevent memory leaks in case of additional runs
                    ' runs / prints
                    Try
                        If Not m_BI.IsClosed Then
                            If repoenAfterSecondPrint Then m_BI.Close()
                        End If
                    Catch
                    End Try
                End Try
            End If


        End Sub

        ''' <summary>
        ''' Shorthand that passes Nothing as the initialisation data.
        ''' </summary>
        Public Sub SaveReportAs(ByVal FileName As String, ByVal SaveType As ReportSaveType)
            SaveReportAs(FileName, SaveType, Nothing)
        End Sub

        ''' <summary>
        ''' Runs the report when needed, but only active reports can be saved. Every other type
        ''' throws "not implemented", after which the document is disposed and the exception
        ''' rethrown.
        ''' </summary>
        Public Sub SaveReportAs(ByVal FileName As String, ByVal SaveType As ReportSaveType, ByVal initializeData As String)
            Try
                If Cancelled Then Exit Sub
                If m_Document Is Nothing Then
                    RunReport()
                End If
                If Cancelled Then Exit Sub
                Select Case m_ReportType
                    Case ReportType.ActiveReport
                        ActiveReportReportBinder.SaveAs(FileName, SaveType, initializeData)
                    Case ReportType.Word
                        Throw New Exception("not implemented")
                    Case ReportType.Excel
                        Throw New Exception("not implemented")
                    Case ReportType.HTML
                        Throw New Exception("not implemented")
                    Case ReportType.SpreadSheet
                        Throw New Exception("not implemented")
                End Select
            Catch ex As Exception
                DisposeReport()
                Throw
            End Try
        End Sub
#End Region

#Region " Previewing "

        ''' <summary>
        ''' Reads the preview ids stored with the report definition. A failure is sent to the user
        ''' trace and leaves m_PreviewIDs unchanged. The definition item is always closed.
        ''' </summary>
        Private Sub LoadPreviewIDs()
            Dim BI As BusinessObjects.BusinessItem = Nothing
            Try
                BI = m_BI.OpenItem(m_ReportGuid)
                m_PreviewIDs = DirectCast(BI, DefinitionBase).LoadIDs()
            Catch Ex As Exception
                m_BI.Portal.Trace.UserTrace(Ex, m_BI)
            Finally
                If Not BI Is Nothing Then
                    BI.Close()
                    BI = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Lets the user pick one item (Dataset) or several items (Selection) of the report's
        ''' business object, and stores the choice with the definition. An id of 0 or an empty
        ''' selection stores nothing. m_PreviewIDs is not updated here.
        ''' </summary>
        Friend Sub SavePreviewIDs()
            Dim BI As BusinessObjects.BusinessItem = Nothing
            Try
                Dim id As Long
                Select Case Orientation
                    Case ReportOrientation.Dataset
                        Dim Guid As String = Portal.GetItemGUIDbyID(ReportBusinessObjectID)
                        id = BusinessItem.Browse(Guid)
                        If id <> 0 Then
                            BI = m_BI.OpenItem(m_ReportGuid)
                            DirectCast(BI, DefinitionBase).SaveIDs(New Long() {id})
                        End If
                    Case ReportOrientation.Selection
                        Dim Guid As String = Portal.GetItemGUIDbyID(ReportBusinessObjectID)
                        Dim selectedIDs() As Long = BusinessItem.BrowseMultiSelect(Guid)
                        If selectedIDs.GetUpperBound(0) >= 0 Then
                            BI = m_BI.OpenItem(m_ReportGuid)
                            DirectCast(BI, DefinitionBase).SaveIDs(selectedIDs)
                        End If
                End Select
            Catch Ex As Exception
                m_BI.Portal.Trace.UserTrace(Ex, m_BI)
            Finally
                If Not BI Is Nothing Then
                    BI.Close()
                    BI = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Stores the given ids with the report definition. An empty array stores nothing; errors
        ''' are traced, not thrown.
        ''' </summary>
        Friend Sub SavePreviewIDs(ByVal IDs() As Long)
            Dim BI As BusinessObjects.BusinessItem = Nothing
            Try
                If IDs.GetUpperBound(0) >= 0 Then
                    BI = m_BI.OpenItem(m_ReportGuid)
                    DirectCast(BI, DefinitionBase).SaveIDs(IDs)
                End If
            Catch Ex As Exception
                m_BI.Portal.Trace.UserTrace(Ex, m_BI)
            Finally
                If Not BI Is Nothing Then
                    BI.Close()
                    BI = Nothing
                End If
            End Try
        End Sub
        ''' <summary>
        ''' SQL-oriented reports are shown at once. For the other orientations, stored preview ids
        ''' are loaded, and only when none exist is the user asked to choose; the choice is saved
        ''' and used at once. If nothing is chosen, a message is shown and no report is displayed.
        ''' </summary>
        Friend Sub PreviewReport()
            Dim NoDataFound As Boolean = False
            If Orientation = ReportOrientation.SQL Then
                ShowReport()
                Exit Sub
            Else
                LoadPreviewIDs()
                Dim selectedBOGuid As String
                Dim selectedBOId As Long
                Select Case Orientation
                    Case ReportOrientation.Dataset
                        If m_PreviewIDs Is Nothing OrElse m_PreviewIDs.GetUpperBound(0) < 0 Then
                            selectedBOGuid = Portal.GetItemGUIDbyID(ReportBusinessObjectID)
                            selectedBOId = BusinessItem.Browse(selectedBOGuid)
                            If selectedBOId = 0 Then
                                NoDataFound = True
                            Else
                                Dim ids() As Long = New Long() {selectedBOId}
                                Me.SavePreviewIDs(ids)
                                m_PreviewIDs = ids
                            End If


                        End If
                    Case ReportOrientation.Selection
                        If m_PreviewIDs Is Nothing OrElse m_PreviewIDs.GetUpperBound(0) < 0 Then
                            selectedBOGuid = Portal.GetItemGUIDbyID(ReportBusinessObjectID)
                            Dim selectedIDs() As Long = BusinessItem.BrowseMultiSelect(selectedBOGuid)
                            If selectedIDs.GetUpperBound(0) < 0 Then
                                NoDataFound = True
                            Else
                                Me.SavePreviewIDs(selectedIDs)
                                m_PreviewIDs = selectedIDs
                            End If
                        End If
                End Select
            End If
            If NoDataFound Then
                Me.BusinessItem.MsgBox("ReportPreviewNoDataChosen", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Else
                ' Active reports refill their template infos, always without the PDF template, and
                ' reinitialise the binder, so that the newly chosen preview ids take effect before
                ' showing.
                If Me.Type = ReportType.ActiveReport Then
                    Me.FillTemplateInfos()
                    Me.ActiveReportDataBinder.Init(Me)
                End If
                ShowReport()
            End If
        End Sub

#End Region

#Region " Templates "
        ''' <summary>
        ''' Picks the extension from the report type, finds the stored document with that name and
        ''' extension, downloads it into the attachment base path, and returns the file path.
        ''' Example: "Letter" for a Word report gives "&lt;base&gt;Letter.doc". When no document
        ''' matches, the function returns Nothing.
        ''' </summary>
        Friend Function GetBaseTemplatePath(ByVal ReportType As ReportType, ByVal BaseTemplateName As String) As String
            Dim Extension As String = ""
            Select Case ReportType
                Case ReportType.ActiveReport
                    Extension = ".rpx"
                Case ReportType.Excel, ReportType.SpreadSheet
                    Extension = ".xls"
                Case ReportType.HTML
                    Extension = ".html"
                Case ReportType.Word
                    Extension = ".doc"
            End Select
            Dim DocumentGuid As String = CStr(BusinessItem.GetSQLValue("SELECT Item_GUID FROM tbw2Items WHERE Item_ID = (SELECT Document_ID FROM terpDocuments WHERE Document_Name = " + CDBStr(BaseTemplateName) + " AND Document_Type = " + CDBStr(Extension) + ")"))
            If DocumentGuid <> "" Then
                Dim DocumentPath As String = ""
                Try
                    DocumentPath = DirectCast(BusinessItem.Application.FileManager.AttachmentManager, Documents.DocumentAttachmentManager).GetDocumentBasePath
                Catch
                    ' If the attachment manager cannot supply a base path, a BW2_Documents folder
                    ' under the user's personal folder is used instead.
                    DocumentPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\BW2_Documents\"
                End Try
                Dim FileName As String = DocumentPath & BaseTemplateName & Extension
                Portal.FileServer.GetDBFile(DocumentGuid, FileName)
                Return FileName
            End If

        End Function

        ''' <summary>
        ''' Only active reports have their template layouts replaced. The other types have empty
        ''' branches.
        ''' </summary>
        Private Sub ReplaceTemplateLayouts()
            Select Case GetReportType(m_ReportBOGuid)
                Case ReportType.ActiveReport
                    ActiveReport.Definition.ReplaceTemplateInformation(Me)
                Case ReportType.Excel

                Case ReportType.HTML

                Case ReportType.Word

            End Select
        End Sub

        ''' <summary>
        ''' Only active reports use template infos. AsPDF is passed on so that the PDF template can
        ''' be chosen.
        ''' </summary>
        Private Sub FillTemplateInfos(Optional ByVal AsPDF As Boolean = False)
            Select Case GetReportType(m_ReportBOGuid)
                Case ReportType.ActiveReport
                    ActiveReport.Definition.FillTemplateInfos(Me, AsPDF)
                Case ReportType.Excel

                Case ReportType.HTML

                Case ReportType.Word

            End Select
        End Sub

        ''' <summary>
        ''' Looks up "PrinterMapping.&lt;code&gt;" in the user's platform settings and falls back to
        ''' the generic "PRT_" mapping. "{DefaultPrinter}", or no mapping when fallback is allowed,
        ''' yields the system default printer. "{PrinterDialog}" yields "", so callers show a
        ''' dialog. Example: code "INV" unmapped and "PRT_" mapped to "{DefaultPrinter}" gives the
        ''' default printer's name.
        ''' </summary>
        Private Function GetPrinterNameByCode(ByVal PrinterCode As String, ByVal fallbackToSystemDefault As Boolean) As String
            Dim s As String = If(Portal.User.GetPlattformSetting("PrinterMapping." & PrinterCode), "")
            If s = "" Then
                PrinterCode = "PRT_"
                s = If(Portal.User.GetPlattformSetting("PrinterMapping." & PrinterCode), "")
            End If
            If (s = "" AndAlso fallbackToSystemDefault) OrElse s = "{DefaultPrinter}" Then
                Dim doc As New PrintDocument
                s = doc.PrinterSettings.PrinterName
                doc.Dispose()
            ElseIf s = "{PrinterDialog}" Then
                s = ""
            End If
            Return s
        End Function

        ''' <summary>
        ''' Reads optional X and Y offsets for one printer from the platform settings and divides
        ''' them by 1000. Missing or non-numeric values give 0. Example: "2540" becomes 2.54, which
        ''' OffsetPage then turns into 10.
        ''' </summary>
        Public Function GetOffsetByPrinterName(printername As String) As PointF
            Dim tmp As String = Portal.User.GetPlattformSetting("PrinterMapping.OffsetX." & printername)
            Dim offsetX As Single
            If tmp <> "" AndAlso IsNumeric(tmp) Then
                offsetX = CSng(tmp) / 1000
            End If

            tmp = Portal.User.GetPlattformSetting("PrinterMapping.OffsetY." & printername)
            Dim offsetY As Single
            If tmp <> "" AndAlso IsNumeric(tmp) Then
                offsetY = CSng(tmp) / 1000
            End If

            Return New PointF(offsetX, offsetY)
        End Function

#End Region

#End Region

#Region " Shared Functions "

        Public Shared Function GetTemporaryFolder(ByVal Portal As Portal) As String
            ' Temporary copies live below the application's data path. DeleteTemporaryFiles only
            ' clears the subfolders of this folder.
            Return Portal.Application.DataPath & "Temp\Reports\"
        End Function

        Friend Shared Function GetBaseFolder(ByVal Portal As Portal) As String
            ' All downloaded and design layouts share one fixed-named folder below the portal
            ' path.
            Return Portal.PortalPath & "3042c810-6a0a-4aa6-ac7a-eeee4671df8c\"
        End Function

        Public Shared Function GetDownloadFolder(ByVal Portal As Portal) As String
            Return GetBaseFolder(Portal) & "Reports\"
        End Function

        Public Shared Function GetLocalFolder(ByVal Portal As Portal) As String
            Return GetBaseFolder(Portal) & "ReportsDesign\"
        End Function

        ''' <summary>
        ''' Path of a report's design copy, for which InitializeReport checks before using the
        ''' downloaded file.
        ''' </summary>
        Friend Shared Function GetLocalFileName(ByVal Portal As Portal, ByVal ReportID As Long) As String
            Return GetFileName(Portal, Portal.GetItemGUIDbyID(ReportID), ReportEngine.GetReportType(Portal.GetItemBOGUID(ReportID)), GetLocalFolder(Portal))
        End Function

        Friend Shared Function GetDownloadedFileName(ByVal Portal As Portal, ByVal ReportID As Long) As String
            Return GetFileName(Portal, Portal.GetItemGUIDbyID(ReportID), ReportEngine.GetReportType(Portal.GetItemBOGUID(ReportID)), GetDownloadFolder(Portal))
        End Function

        ''' <summary>
        ''' Builds "&lt;folder&gt;&lt;report GUID&gt;&lt;extension&gt;". Excel and spreadsheet
        ''' reports both use ".xls". An unknown report type (0) gets no extension at all.
        ''' </summary>
        Private Shared Function GetFileName(ByVal Portal As Portal, ByVal ReportGUID As String, ByVal ReportType As ReportType, ByVal Folder As String) As String
            Dim FileName As String = Folder & ReportGUID
            Select Case ReportType
                Case ReportType.ActiveReport
                    FileName = FileName & ".rpx"
                Case ReportType.Word
                    FileName = FileName & ".doc"
                Case ReportType.Excel
                    FileName = FileName & ".xls"
                Case ReportType.HTML
                    FileName = FileName & ".html"
                Case ReportType.SpreadSheet
                    FileName = FileName & ".xls"
            End Select
            Return FileName
        End Function

        ''' <summary>
        ''' Each call creates a fresh GUID-named folder, so two engines never share a copy.
        ''' File.Copy throws if the source is missing. m_ReportFile points at the copy afterwards.
        ''' </summary>
        Private Sub CopyToTemporaryFolder()
            Dim TempFolder As String = ReportEngine.GetTemporaryFolder(Me.Portal) & Guid.NewGuid.ToString()
            OblaTec.BW2Global.FileTools.AssertPathExists(TempFolder)
            Dim TempFileInfo As FileInfo = New FileInfo(Me.m_ReportFile)
            Dim SourceReportFile As String = Me.m_ReportFile
            m_ReportFile = TempFolder & "\" & TempFileInfo.Name
            File.Copy(SourceReportFile, m_ReportFile)
        End Sub

        ''' <summary>
        ''' Only subfolders of the temp folder are cleaned; files lying directly in it stay. Every
        ''' error is swallowed, so a locked file never stops the caller.
        ''' </summary>
        Friend Shared Sub DeleteTemporaryFiles(ByVal Portal As Portal)
            Try
                Dim TempFolder As DirectoryInfo = New DirectoryInfo(ReportEngine.GetTemporaryFolder(Portal))
                If TempFolder.Exists Then
                    For Each Directory As DirectoryInfo In TempFolder.GetDirectories()
                        'We will try to delete only subdirectories
                        DeleteTemporaryDirectory(Portal, Directory)
                    Next
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Deletes files first, clearing the read-only flag where needed, then recurses into
        ''' subfolders, and removes a folder only if it is empty by then. Any file that could not be
        ''' deleted keeps its folder and every folder above it.
        ''' </summary>
        Private Shared Sub DeleteTemporaryDirectory(ByVal Portal As Portal, ByVal Directory As DirectoryInfo)

            For Each File As FileInfo In Directory.GetFiles()
                Try

                    If (File.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then File.Attributes = File.Attributes And Not FileAttributes.ReadOnly
                    File.Delete()
                Catch
                    'Trying to delete all files. In case one file cannot be deleted, we need to proceed
                    'with other files.
                End Try

            Next

            Try

                'Analyze if the current directory have any subfolder  
                If Directory.GetFileSystemInfos.Length > 0 Then

                    ' call recursively DeleteTemporaryDirectory for each subfolder
                    For Each DirectoryToDelete As DirectoryInfo In Directory.GetDirectories()
                        DeleteTemporaryDirectory(Portal, DirectoryToDelete)
                    Next
                End If

                'In case the current directory does not have any subfolder, it will try to delete it.
                If Directory.GetFileSystemInfos.Length = 0 Then
                    Directory.Delete(False)
                End If
            Catch
                'Trying to delete all files. In case one file cannot be deleted, we need to proceed
                'with other files.
            End Try

        End Sub

#End Region

#Region " Serial Letters "

        ''' <summary>
        ''' Does nothing without an automation configuration. In design mode one info set is built
        ''' for the report's own item. Otherwise one set is built per target item, using PreviewIDs
        ''' whenever it is not Nothing, even if empty. The async service calls are waited on
        ''' synchronously, and the opened items are always closed.
        ''' </summary>
        Private Sub CreateSerialLetterInfo()
            If m_ReportAutomationConfigurationXML <> "" Then
                If InDesignMode Then
                    serialLetterDocumentService.Value.CreateDocumentInfosAsync(m_BI.ID, m_ReportFile, m_ReportAutomationConfigurationXML, 0).ConfigureAwait(False).GetAwaiter().GetResult()
                    Exit Sub
                End If
                Dim ids() As Long = DefaultIDs
                If PreviewIDs IsNot Nothing Then ids = PreviewIDs
                Dim boIDs() As Long = Portal.GetItemsBOIDs(ids)
                Dim items() As BusinessObjects.BusinessItem = Portal.OpenItems(ids, boIDs)
                Try
                    For Each item As BusinessObjects.BusinessItem In items
                        serialLetterDocumentService.Value.CreateDocumentInfosAsync(item.ID, m_ReportFile, m_ReportAutomationConfigurationXML, 0).ConfigureAwait(False).GetAwaiter().GetResult()
                    Next
                Finally
                    Portal.CloseItems(items)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Links serial letter data to the Word document only when an automation configuration
        ''' exists and the info file written next to the report file is present.
        ''' </summary>
        Private Sub ApplySerialLetterInfo(ByVal Word As Tools.OfficeIntegration.Word.Document)
            Dim reportFileInfo As New FileInfo(m_ReportFile)
            If m_ReportAutomationConfigurationXML <> "" AndAlso File.Exists(reportFileInfo.DirectoryName & m_WordSerialLetterName) Then
                serialLetterDocumentService.Value.LinkDocumentInfos(Word, m_ReportFile)
            End If
        End Sub

#End Region

#Region "Classes"
        ''' <summary>
        ''' Plain data holder for one template. It has no behaviour of its own; other report classes
        ''' fill and read its fields.
        ''' </summary>
        Public Class ReportTemplateInfo
            Public ID As Long = 0
            Public BusinessObjectID As Long = 0
            Public SecurityGroupGUID As String = ""
            Public ReportClassName As String = ""
            Public DataBinderClassName As String = ""
            Public Prefix As String = ""
            Public SQLDefault As String = ""
            Public SQL As String = ""
            Public Layout As String = ""
            Public CopyStyles As Boolean = False
            Public CopyPageSettings As Boolean = False
            Public CustomStylesAllowed As Boolean = False
            Public Table As Tools.Table = Nothing
            Public GroupFields As Hashtable = Nothing
            Public GroupFieldsOrder As SortedList = Nothing
            Public SortDirection As Hashtable = Nothing
            Public Fields As Hashtable = Nothing
        End Class

        ''' <summary>
        ''' Carries what a parent report passes to a sub report: its default ids, restrictions,
        ''' filters and runtime properties. The runtime properties override the business item's
        ''' properties in InitializeReport.
        ''' </summary>
        Public Class SubReportInfo
            Public ParentReportGUID As String = ""
            Public SubQueryDataField As String = ""
            Public SubQueryPropValue As String = ""
            Public SubQuerySQL As String = ""
            Public SubQueryRestriction As String = ""
            Public HideEmptyReport As Boolean = False
            Public DefaultIDs() As Long
            Public Restrictions As Hashtable = Nothing
            Public Filters As Hashtable = Nothing
            Public RuntimeProperties As Hashtable = Nothing
        End Class
        ''' <summary>
        ''' One printing step from a job configuration. The two settings strings hold XML-serialized
        ''' PageSettings that GetPrintDefaultPageSettings reads; an empty nextPageSettings means all
        ''' pages use firstPageSettings.
        ''' </summary>
        Public Class ActiveReportPrintJob
            Public countOfCopies As Integer
            Public firstPageSettings As String
            Public nextPageSettings As String
        End Class

        ''' <summary>
        ''' Shifts every printed page by a fixed amount through a PrintPage handler that
        ''' PrintDocument attaches for a single print.
        ''' </summary>
        Private Class OffsetPage
            Dim pOffset As New Point

            Public Sub New(ByVal p As PointF)
                If p.X <> 0 OrElse p.Y <> 0 Then
                    ' Multiplies by 10 and divides by 2.54, then rounds. Example: 2.54 gives 10,
                    ' and 1.0 gives 4 (3.937… rounded).
                    Dim offsetX As Integer = CInt((p.X * 10) / 2.54)
                    Dim offsetY As Integer = CInt((p.Y * 10) / 2.54)

                    ' positive values shift to left and top
                    pOffset.X = offsetX
                    pOffset.Y = offsetY
                End If
            End Sub

            ''' <summary>
            ''' Translates the page's graphics before the report draws, so all content moves by the
            ''' same amount. A zero offset leaves the transform untouched.
            ''' </summary>
            Public Sub ApplyOffset(sender As Object, e As PrintPageEventArgs)
                ' apply offset if not empty
                If pOffset.X <> 0 OrElse pOffset.Y <> 0 Then
                    e.Graphics.TranslateTransform(pOffset.X, pOffset.Y)
                End If
            End Sub
        End Class

#End Region

    End Class


End Namespace
