' Wraps an ActiveReports section report (BW2ActiveReport) for one ReportEngine and drives its
' whole run. The constructor loads special settings, subreport definitions and generic-field
' layouts, and Run sets the thread culture and the printer before starting the report. The
' report's events then call back in a fixed sequence. ReportStart collects bound and group fields,
' fetches and sorts the master, detail and template tables, and adds generated controls.
' DataInitialize and FetchData copy detail rows into report fields one per call. Format runs
' subreports, text and picture replacement, Tag functions and the FormatFlags expression language
' for each section, and ReportEnd saves the user's subreport choices and disposes child engines.
Imports System.Runtime.InteropServices
Imports OblaTec.BusinessSuite.Reports.ReportEngine
Imports GrapeCity.ActiveReports.SectionReportModel
Imports System.Collections.Generic
Imports System.Globalization
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Designer


Namespace Reports.ActiveReport.Reports
    ''' <summary>
    ''' Owns one BW2ActiveReport and the child engines of its subreports. Dispose unhooks the
    ''' engine's show events and releases those engines, so each instance has to be disposed to free
    ''' them.
    ''' </summary>
    Public Class ReportBase
        Implements IDisposable
        ' Objects
        Private WithEvents m_AR As BW2ActiveReport
        ''' <summary>
        ''' Engine that created this report. It supplies the data binder, portal, templates and
        ''' settings, and Dispose sets it to Nothing, so no member that reads it may be used after
        ''' Dispose.
        ''' </summary>
        Private m_RE As ReportEngine
        ''' <summary>
        ''' Per-report additional properties: section and control options such as PrintFrom2Page,
        ''' KeepSpace, SQLStatement and the generic-field layouts. They are loaded once in
        ''' InitializeReport and read throughout formatting.
        ''' </summary>
        Private m_SP As SpecialSettings
        ''' <summary>
        ''' Shared by all instances. Run writes printer and paper diagnostics to it.
        ''' </summary>
        Private Shared ts As New System.Diagnostics.TraceSource("Portal.Printing")


        ' for subreports parent
        Private m_ParentReport As ReportBase = Nothing

        ' DataSources
        Protected m_tbMaster, m_tbDetail As Table
        ''' <summary>
        ''' Zero-based index of the next detail row that OnFetchData will copy. It only grows during
        ''' a run, and TableDetailRowIndex exposes it.
        ''' </summary>
        Protected m_RowIndex As Integer = 0
        ''' <summary>
        ''' Last EOF value handed to the report engine by the FetchData handler.
        ''' </summary>
        Protected m_tbDetailEOF As Boolean
        ''' <summary>
        ''' Set by HideEmptySubreport, or in the no-authorisation case. When set,
        ''' AddSubReportTitleInfoControl hides the header's own controls instead of moving them
        ''' down.
        ''' </summary>
        Private m_ShowReportTitleOnly As Boolean = False

        ' Translation Caches
        Protected m_DetailFields As New Hashtable


        ' Grouping Columns
        Private m_MasterGroupColsOrder As New SortedList
        ''' <summary>
        ''' Keyed by group field text. Each value is the SortDirectionDownward setting of the group
        ''' header that binds the field, later passed as the sort flag for its column.
        ''' </summary>
        Private m_MasterGroupColsSortDirection As New Hashtable
        ''' <summary>
        ''' Group field text mapped to its DataBinder field structure, for master-prefixed group
        ''' headers. OnReportStart replaces this table wholesale.
        ''' </summary>
        Private m_MasterGroupCols As New Hashtable
        ''' <summary>
        ''' Section index mapped to detail group field text. Because the keys are section indexes,
        ''' the sort keys follow the order of the group headers in the layout.
        ''' </summary>
        Private m_DetailGroupColsOrder As New SortedList
        Private m_DetailGroupColsSortDirection As New Hashtable
        Private m_DetailGroupCols As New Hashtable

        ' Generic Fields
        Private m_GenericFields As New Hashtable
        ' SubReports
        Protected m_SubReports As New Hashtable

        ' Expression sunrrounding
        Public FormatFlags As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
        ''' <summary>
        ''' Passed on to every subreport engine through SubReportInfo.Restrictions. A child report
        ''' whose own table is empty gets this same Hashtable object.
        ''' </summary>
        Public Restrictions As New Hashtable

        ''' <summary>
        ''' Running counter used to name the generated generic-field controls Label_n and TextBox_n.
        ''' It is shared by all sections so names stay unique in the report; for example, two fields
        ''' in a header and one in a footer give Label_1 to Label_3.
        ''' </summary>
        Private m_AddedControlIndex As Integer = 0

        ''' <summary>
        ''' The report is built before the engine's show events are hooked, so OnBeforeShow and
        ''' OnAfterShow never see a half-built report. InitializeReport is overridable and runs from
        ''' here, which is before a derived class's constructor body and field initializers.
        ''' </summary>
        Public Sub New(ByVal R As ReportEngine)
            m_RE = R

            InitializeReport()

            AddHandler m_RE.OnBeforeShow, AddressOf OnBeforeShow
            AddHandler m_RE.OnAfterShow, AddressOf OnAfterShow
        End Sub
        ''' <summary>
        ''' Order matters here. SpecialSettings needs the inner SectionReport from m_AR, and both
        ''' LoadSubReports and LoadGenericFieldsInfos read the additional properties that
        ''' LoadAdditionalProperties has just filled.
        ''' </summary>
        Protected Overridable Sub InitializeReport()
            m_AR = New BW2ActiveReport(m_RE)
            m_SP = New SpecialSettings(m_RE, CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport))
            m_SP.LoadAdditionalProperties()
            LoadSubReports()
            LoadGenericFieldsInfos()
        End Sub
        ''' <summary>
        ''' On Error Resume Next lets every release step run even if an earlier one throws; for
        ''' example, the handlers are still removed when m_AR.Dispose fails. m_RE is cleared last
        ''' because RemoveHandler still needs it.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            On Error Resume Next
            m_AR.Dispose()
            m_ParentReport = Nothing
            RemoveHandler m_RE.OnBeforeShow, AddressOf OnBeforeShow
            RemoveHandler m_RE.OnAfterShow, AddressOf OnAfterShow
            DisposeSubReports()

            m_RE = Nothing
        End Sub
        ''' <summary>
        ''' Hook called at the end of a run, after subreport settings have been saved and the child
        ''' engines disposed.
        ''' </summary>
        Protected Overridable Sub OnReportEnd()
        End Sub
        ''' <summary>
        ''' Settings are saved before DisposeSubReports so the Checked flags recorded during the run
        ''' are still present. Disposing only clears each info's engine and keeps the info, so the
        ''' table survives for the next run.
        ''' </summary>
        Private Sub m_AR_ReportEnd(ByVal sender As Object, ByVal e As EventArgs) Handles m_AR.ReportEnd
            SaveSubReportsUserSettings()
            DisposeSubReports()
            OnReportEnd()
        End Sub
        ''' <summary>
        ''' Disposes the child ReportEngine that RunSubReports attached to each info and clears the
        ''' reference. Entries without an engine, because they were never run or were hidden, are
        ''' skipped. Setting ri.RE changes the info object, not the Hashtable, so enumerating Keys
        ''' stays valid.
        ''' </summary>
        Private Sub DisposeSubReports()
            Dim i As IEnumerator = m_SubReports.Keys.GetEnumerator()
            While i.MoveNext
                Dim ri As ReportBase.SubReportInfos = DirectCast(m_SubReports(i.Current), ReportBase.SubReportInfos)
                If ri IsNot Nothing AndAlso ri.RE IsNot Nothing Then
                    ri.RE.Dispose()
                    ri.RE = Nothing
                End If
            End While
        End Sub
        Public ReadOnly Property ReportEngine() As ReportEngine
            Get
                Return m_RE
            End Get
        End Property
        ''' <summary>
        ''' Set by RunSubReports on each child report it creates. It is Nothing for a top-level
        ''' report and is cleared in Dispose.
        ''' </summary>
        Public Property ParentReport() As ReportBase
            Get
                Return m_ParentReport
            End Get
            Set(ByVal value As ReportBase)
                m_ParentReport = value
            End Set
        End Property
        ''' <summary>
        ''' Report IDs whose pages Run appends after this report's own pages. The base returns none,
        ''' so only overrides add pages.
        ''' </summary>
        Public Overridable ReadOnly Property AppendReportIds As IEnumerable(Of Long)
            Get
                Return Enumerable.Empty(Of Long)()
            End Get
        End Property
        ''' <summary>
        ''' Master group fields found on group headers during OnReportStart, keyed by data field
        ''' text, for use by derived reports after ReportStart.
        ''' </summary>
        Protected ReadOnly Property MasterGroupedColumns() As Hashtable
            Get
                Return m_MasterGroupCols
            End Get
        End Property
        Protected ReadOnly Property DetailGroupedColumns() As Hashtable
            Get
                Return m_DetailGroupCols
            End Get
        End Property
        ''' <summary>
        ''' Section index mapped to group field text, in layout order.
        ''' </summary>
        Protected ReadOnly Property MasterGroupedColumnsOrdered() As SortedList
            Get
                Return m_MasterGroupColsOrder
            End Get
        End Property
        Protected ReadOnly Property DetailGroupedColumnsOrdered() As SortedList
            Get
                Return m_DetailGroupColsOrder
            End Get
        End Property
        ''' <summary>
        ''' Both tables are Nothing until OnReportStart has fetched data through the engine's data
        ''' binder.
        ''' </summary>
        Public ReadOnly Property TableDetail() As Table
            Get
                Return m_tbDetail
            End Get
        End Property
        Public ReadOnly Property TableMaster() As Table
            Get
                Return m_tbMaster
            End Get
        End Property
        Public ReadOnly Property TableDetailRowIndex() As Integer
            Get
                Return m_RowIndex
            End Get
        End Property
        ''' <summary>
        ''' Each access builds a new wrapper over the live section collection, so wrappers are views
        ''' and not snapshots.
        ''' </summary>
        Public ReadOnly Property Sections() As ARSections
            Get
                Return New ARSections(Me)
            End Get
        End Property
        ''' <summary>
        ''' Each call returns a new view. Its InnerDocument holds the pages rendered by m_AR.
        ''' </summary>
        Public ReadOnly Property Document() As ARDocument
            Get
                Return New ARDocument(Me)
            End Get
        End Property
        ''' <summary>
        ''' Typed as Object. Callers cast it to GrapeCity.ActiveReports.SectionReport, as this class
        ''' does, to reach sections and controls.
        ''' </summary>
        Public ReadOnly Property InnerActiveReport() As Object
            Get
                Return m_AR
            End Get
        End Property
        Public Property PrinterName() As String
            Get
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        ''' <summary>
        ''' These paper properties are read and written directly on m_AR.PageSettings; no copy is
        ''' kept here.
        ''' </summary>
        Public Property PaperSourceName() As String
            Get
                Return m_AR.PageSettings.PaperSourceName
            End Get
            Set(ByVal strValue As String)
                m_AR.PageSettings.PaperSourceName = strValue
            End Set
        End Property
        Public Property PaperKind() As Drawing.Printing.PaperKind
            Get
                Return m_AR.PageSettings.PaperKind
            End Get
            Set(ByVal eValue As Drawing.Printing.PaperKind)
                m_AR.PageSettings.PaperKind = eValue
            End Set
        End Property
        Public Property PaperName() As String
            Get
                Return m_AR.PageSettings.PaperName
            End Get
            Set(ByVal value As String)
                m_AR.PageSettings.PaperName = value
            End Set
        End Property
        Public Property PaperWidth() As Single
            Get
                Return m_AR.PageSettings.PaperWidth
            End Get
            Set(ByVal value As Single)
                m_AR.PageSettings.PaperWidth = value
            End Set
        End Property
        Public Property PaperHeight() As Single
            Get
                Return m_AR.PageSettings.PaperHeight
            End Get
            Set(ByVal value As Single)
                m_AR.PageSettings.PaperHeight = value
            End Set
        End Property
        ''' <summary>
        ''' Margins are read-only here and come from the layout's page settings.
        ''' </summary>
        Public ReadOnly Property PaperLeftMargin() As Single
            Get
                Return m_AR.PageSettings.Margins.Left
            End Get
        End Property
        Public ReadOnly Property PaperTopMargin() As Single
            Get
                Return m_AR.PageSettings.Margins.Top
            End Get
        End Property
        ''' <summary>
        ''' Printable width of the layout. GenericFieldsPositions stretches the right-hand value box
        ''' to reach it.
        ''' </summary>
        Public ReadOnly Property PrintWidth() As Single
            Get
                Return m_AR.PrintWidth
            End Get
        End Property
        ''' <summary>
        ''' Section being formatted, set at the start of each Format event. WITHCONTROL expressions
        ''' look controls up in it, so it is only meaningful during formatting.
        ''' </summary>
        Private m_CurrentSection As ARSections.ARSection
        Public ReadOnly Property CurrentSection() As ARSections.ARSection
            Get
                Return m_CurrentSection
            End Get
        End Property
        ''' <summary>
        ''' Culture for the engine's LanguageNumber, as resolved by the portal user. Run switches
        ''' the thread to it when LanguageNumber is positive.
        ''' </summary>
        Public Function GetLanguageCulture() As CultureInfo
            Return m_RE.Portal.User.GetLanguageCulture(m_RE.LanguageNumber)
        End Function

        ''' <summary>
        ''' Detail field name mapped to its column index in the detail table; OnFetchData walks it.
        ''' AddGenericFieldsControls replaces it with the binder's full field map.
        ''' </summary>
        Friend ReadOnly Property DetailFields() As Hashtable
            Get
                Return m_DetailFields
            End Get
        End Property

        Friend ReadOnly Property SpecialSettings() As SpecialSettings
            Get
                Return m_SP
            End Get
        End Property
        ''' <summary>
        ''' Subreport control name mapped to SubReportInfos. It is filled from additional properties
        ''' at construction and updated on each Format by RunSubReports.
        ''' </summary>
        Friend ReadOnly Property SubReports() As Hashtable
            Get
                Return m_SubReports
            End Get
        End Property

        ''' <summary>
        ''' Does nothing for a dataset-oriented engine whose business item has ID 0. Otherwise it
        ''' switches culture, chooses the printer, runs the layout and then appends the pages of the
        ''' extra reports.
        ''' </summary>
        Public Sub Run()
            If m_RE.Orientation = ReportEngine.ReportOrientation.Dataset AndAlso m_RE.BusinessItem.ID = 0 Then
                Return
            End If

            ' The culture is captured first so the Finally block can restore it even if setup or
            ' the run throws.
            Dim formatter As System.Threading.Thread = System.Threading.Thread.CurrentThread
            Dim currentCulture As CultureInfo = formatter.CurrentCulture

            Try

                ' The language culture takes over the thread's current number format, so number
                ' formatting stays that of the original culture while other culture-dependent
                ' formatting follows the report language.
                If Me.ReportEngine.LanguageNumber > 0 Then
                    Dim languageCulture As CultureInfo = Me.GetLanguageCulture

                    languageCulture.NumberFormat = currentCulture.NumberFormat
                    formatter.CurrentCulture = languageCulture
                End If

                ' Diagnostics only. Missing PageSettings and PaperSizes are replaced with defaults
                ' so the trace call does not fail on them.
                ts.TraceEvent(TraceEventType.Verbose, 0, "Running report with paper [{0}] on printer [{1}]. Printer supports [{2}] paper sizes.", If(m_AR.PageSettings IsNot Nothing, m_AR.PageSettings.PaperName, String.Empty), m_AR.Document.Printer.PrinterName, If(m_AR.Document.Printer.PaperSizes IsNot Nothing, m_AR.Document.Printer.PaperSizes.Count, 0))
                If m_AR.Document.Printer.PaperSize IsNot Nothing Then
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Default printer paper is: [{0}], {1} x {2}", m_AR.Document.Printer.PaperSize.PaperName, m_AR.Document.Printer.PaperSize.Width, m_AR.Document.Printer.PaperSize.Height)
                End If

                ' A printer with no paper sizes is treated as not configured and its name is reset
                ' to empty. Otherwise an engine printer name wins, and an empty one also resets.
                ' ARDocument.Print stores the printer chosen in the print dialog on the engine, so
                ' a later Run picks it up here.
                If m_AR.Document.Printer.PaperSizes Is Nothing OrElse m_AR.Document.Printer.PaperSizes.Count = 0 Then
                    ts.TraceEvent(TraceEventType.Information, 0, "Document.Printer.PaperSizes is not defined. Most likely, the default printer is not set. Resetting printer name....")
                    m_AR.Document.Printer.PrinterName = String.Empty
                Else

                    If String.IsNullOrEmpty(Me.ReportEngine.PrinterName) Then
                        ts.TraceEvent(TraceEventType.Verbose, 0, "Report engine doest not force printer name. Resetting printer name....")
                        m_AR.Document.Printer.PrinterName = String.Empty
                    Else
                        m_AR.Document.Printer.PrinterName = Me.ReportEngine.PrinterName
                        ts.TraceEvent(TraceEventType.Verbose, 0, "Report engine has printer name [{0}]. Running report with this printer....", Me.ReportEngine.PrinterName)
                    End If
                End If



                ' Running the layout raises the ReportStart, DataInitialize, FetchData, Format,
                ' BeforePrint, AfterPrint and ReportEnd events handled in this class. It stays
                ' inside the Try so the switched culture holds for the whole render.
                m_AR.Run()
            Finally
                formatter.CurrentCulture = currentCulture
            End Try

            ' Appended reports run only outside design mode and after the culture is restored.
            ' Each uses its own engine for the same business item and PDF flag, and its pages are
            ' added to this document before Using disposes the engine. For example,
            ' AppendReportIds {12, 15} adds the pages of report 12 and then those of report 15.
            If Not Me.ReportEngine.InDesignMode AndAlso AppendReportIds.Any Then
                For Each reportId As Long In AppendReportIds
                    Using ereport As New ReportEngine(Me.ReportEngine.BusinessItem, reportId, False, Me.ReportEngine.ReportAsPdf)
                        ereport.RunReport()
                        Document.InnerDocument.Pages.AddRange(ereport.Document.InnerDocument.Pages)
                    End Using
                Next
            End If
        End Sub
        ''' <summary>
        ''' Renders the layout directly, without Run's dataset check, language culture, printer
        ''' selection or appended reports.
        ''' </summary>
        Public Sub RunEmpty()
            m_AR.Run()
        End Sub

        ''' <summary>
        ''' Linear scan in section order. Returns the first section whose Controls collection
        ''' contains this exact control instance, or Nothing.
        ''' </summary>
        Public Shared Function FindSection(ByVal Report As GrapeCity.ActiveReports.SectionReport, ByVal Ctrl As ARControl) As Section
            Dim i As Integer = 0

            For i = 0 To Report.Sections.Count - 1
                Dim s As Section = Report.Sections(i)
                If s.Controls.Contains(Ctrl) Then
                    Return s
                End If
            Next i
            Return Nothing
        End Function


        ''' <summary>
        ''' Searches every section in order and returns the first control whose name matches
        ''' ignoring case. A control with the same name in a later section is never returned.
        ''' </summary>
        Public Shared Function FindControl(ByVal Report As GrapeCity.ActiveReports.SectionReport, ByVal CtrlName As String) As ARControl
            Dim i As Integer = 0
            Dim j As Integer = 0

            For i = 0 To Report.Sections.Count - 1
                Dim s As Section = Report.Sections(i)
                For j = 0 To s.Controls.Count - 1
                    Dim c As ARControl = s.Controls(j)
                    If String.Compare(c.Name, CtrlName, True) = 0 Then
                        Return c
                    End If
                Next j
            Next i
            Return Nothing
        End Function

        ''' <summary>
        ''' Same case-insensitive name test as FindControl, limited to one section.
        ''' </summary>
        Friend Shared Function ControlExists(ByVal Section As Section, ByVal CtrlName As String) As Boolean
            Dim i As Integer = 0
            For i = 0 To Section.Controls.Count - 1
                If String.Compare(Section.Controls(i).Name, CtrlName, True) = 0 Then
                    Return True
                End If
            Next i
            Return False
        End Function

        ''' <summary>
        ''' A trimmed expression that names a FormatFlags entry (case-insensitive) yields that flag.
        ''' Otherwise the text is converted with CBool, and text that CBool rejects counts as False.
        ''' For example, "pageheader" is True once the PageHeader section has been formatted, "1" is
        ''' True, and "yes" is False.
        ''' </summary>
        Public Function EvaluateCondition(ByVal c As ARControls.ARControl, ByVal expr As String) As Boolean
            expr = Trim(expr)
            If FormatFlags.ContainsKey(expr) Then
                Return CBool(FormatFlags(expr))
            End If

            Try
                Return CBool(expr)
            Catch excp As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Handles two forms. A leading "NOT " negates EvaluateCondition on the rest, and a leading
        ''' bracket is stripped up to its closing bracket and the inside evaluated again. Anything
        ''' else comes back as the trimmed text. For example, "(NOT FIRSTPAGE)" becomes "NOT
        ''' FIRSTPAGE", which is True once the first page footer has reset FIRSTPAGE. Text after the
        ''' closing bracket is dropped.
        ''' </summary>
        Public Function EvaluateExpression(ByVal c As ARControls.ARControl, ByVal expr As String) As Object
            expr = Trim(expr)
            If expr.StartsWith("NOT ", StringComparison.InvariantCultureIgnoreCase) Then
                Return Not EvaluateCondition(c, expr.Substring(4))
            End If

            If expr.StartsWith("(", StringComparison.InvariantCultureIgnoreCase) Then
                ' For "(True)" the closing position is 5, so Substring(1, 4) yields "True". A
                ' negative result means no closing bracket was found, and the text is returned
                ' unchanged.
                Dim posEnd As Integer = TableUtilities.FindClosingBracketEx(expr, 0)
                If posEnd >= 0 Then
                    Return EvaluateExpression(c, expr.Substring(1, posEnd - 1))
                End If
            End If

            Return expr
        End Function
        ''' <summary>
        ''' Interprets control Tag strings. Segments separated by ';' run left to right, and the
        ''' first segment that returns ends evaluation. A segment equal to a flag name returns that
        ''' flag; otherwise its first word picks the command. Returns Nothing when no segment
        ''' returns. For example, "SET Shown VISIBLE True;Shown" makes the control visible, stores
        ''' True in flag Shown, then returns True from the second segment.
        ''' </summary>
        Public Function EvaluateExpr(ByVal c As ARControls.ARControl, ByVal expr As String) As Object
            Dim l() As String = Split(expr, ";")
            For Each e As String In l
                e = Trim(e)
                If e = "" Then
                    Continue For
                End If
                If FormatFlags.ContainsKey(e) Then
                    Return FormatFlags(e)
                End If
                ' The text is first split into the command word and everything after it. SET and
                ' WITHCONTROL split it into three parts and IF into four.
                Dim l2() As String = Split(e, " ", 2)
                ' Command words match ignoring case. An unknown first word, or a command without
                ' enough parts, makes the segment do nothing.
                Select Case l2(0).ToUpper(CultureInfo.InvariantCulture)
                    ' The operand goes through EvaluateExpression, so "VISIBLE NOT LASTPAGE" hides
                    ' the control once the report footer has set LASTPAGE. The new visibility is
                    ' returned.
                    Case "VISIBLE"
                        If l2.Length > 1 Then
                            c.Visible = CBool(EvaluateExpression(c, l2(1)))
                            Return c.Visible
                        End If
                    ' The stored value is the result of evaluating the rest as its own expression.
                    ' "SET A B" copies flag B into A, and a rest that is neither a flag nor a
                    ' returning command stores Nothing. SET does not return, so the next segment
                    ' runs.
                    Case "SET"
                        l2 = Split(e, " ", 3)
                        If l2.Length > 2 Then
                            FormatFlags(l2(1)) = EvaluateExpr(c, l2(2))
                        End If
                    ' The condition and the then-branch are single words, and everything after
                    ' them is the else-branch. For example, "IF LASTPAGE Done VISIBLE False"
                    ' returns flag Done on the last page and otherwise hides the control. When the
                    ' condition is false and there is no else-branch, evaluation continues with
                    ' the next segment.
                    Case "IF"
                        l2 = Split(e, " ", 4)
                        If l2.Length > 2 Then
                            If EvaluateCondition(c, l2(1)) Then
                                Return EvaluateExpr(c, l2(2))
                            ElseIf l2.Length > 3 Then
                                Return EvaluateExpr(c, l2(3))
                            End If
                        End If
                    ' Runs the rest of the segment against another control of the section being
                    ' formatted, found by name through ARControls. For example, "WITHCONTROL
                    ' txtTotal VISIBLE False" hides txtTotal. An unknown name makes the segment do
                    ' nothing.
                    Case "WITHCONTROL"
                        l2 = Split(e, " ", 3)
                        If l2.Length > 2 Then
                            Dim c2 As ARControls.ARControl = CurrentSection.Controls()(l2(1))
                            If c2 IsNot Nothing Then
                                Return EvaluateExpr(c2, l2(2))
                            End If
                        End If
                    ' Calls a public method of the business item through InvokeFunction, which
                    ' puts the result into the control's Value. The command itself returns Nothing
                    ' but still ends evaluation.
                    Case "FUNCTION"
                        If l2.Length > 1 Then
                            Return Me.InvokeFunction(c, l2(1))
                        End If
                End Select
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Shows or hides a caption control together with its value control, based on the value
        ''' control's current Value. Empty text, a numeric value equal to Integer.MinValue, or
        ''' Date.MinValue hide both; a value of 0 keeps both visible. The chosen visibility is
        ''' returned.
        ''' </summary>
        Public Function SetVisibilityPairOfControls(ByVal cLab As ARControls.ARControl, ByVal cVal As ARControls.ARControl) As Boolean
            Dim bVis As Boolean = True
            If TypeOf cVal.Value Is String AndAlso CStr(cVal.Value) = "" Then
                bVis = False
            ElseIf IsNumeric(cVal.Value) AndAlso CInt(cVal.Value) = Integer.MinValue Then
                bVis = False
            ElseIf TypeOf cVal.Value Is Date AndAlso CDate(cVal.Value) = Date.MinValue Then
                bVis = False
            End If
            cLab.Visible = bVis
            cVal.Visible = bVis
            Return bVis
        End Function
        ''' <summary>
        ''' Invokes the named member of the business item's runtime type by reflection, with no
        ''' arguments. The name is matched ignoring case against public instance or static members,
        ''' including inherited statics, and optional parameters take their defaults. The result
        ''' goes through CStr into the control's Value.
        ''' </summary>
        Protected Overridable Sub OnInvokeFunction(ByVal Control As ARControls.ARControl, ByVal FunctionName As String)
            Dim pValues() As Object = {}
            Control.Value = CStr(ReportEngine.BusinessItem.GetType.InvokeMember(FunctionName, System.Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.FlattenHierarchy Or Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.OptionalParamBinding, Nothing, ReportEngine.BusinessItem, pValues))
        End Sub
        ''' <summary>
        ''' Designer and ReportManager items are not evaluated; the control shows a fixed message
        ''' instead. Any exception from the call is caught and its message becomes the control's
        ''' Value, so a failing function appears as text instead of stopping the format. Always
        ''' returns Nothing.
        ''' </summary>
        Protected Function InvokeFunction(ByVal Control As ARControls.ARControl, ByVal FunctionName As String) As String
            Dim oBi As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem

            If TypeOf oBi Is OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer OrElse TypeOf oBi Is ReportManager Then
                Control.Value = "Can not be evaluated in designer mode"
            Else
                Try
                    Me.OnInvokeFunction(Control, FunctionName)
                Catch ex As Exception
                    If TypeOf oBi Is OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer OrElse TypeOf oBi Is ReportManager Then
                        Control.Value = "Can not be evaluated in designer mode"
                    Else
                        Control.Value = ex.Message
                    End If

                End Try

            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Makes room at the top of a section: the section grows by Height and every control moves
        ''' down by the same amount. Lines move through Y1 and Y2 instead of Top. For example, a
        ''' section 0.5 high with a control at 0.1, moved by 0.02, becomes 0.52 high with the
        ''' control at 0.12.
        ''' </summary>
        Private Sub MoveDownControls(ByVal Section As Section, ByVal Height As Single)
            Section.Height += Height

            For Each ctrl As ARControl In Section.Controls
                If TypeOf ctrl Is Line Then
                    Dim l As Line = DirectCast(ctrl, Line)
                    l.Y1 += Height
                    l.Y2 += Height
                Else
                    ctrl.Top += Height
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unlike MoveDownControls, Height here is in centimetres and is converted. The section
        ''' keeps only that fixed height, with all its existing controls hidden.
        ''' </summary>
        Private Sub SetControlsInvisible(ByVal Section As Section, ByVal Height As Single)
            For Each ctrl As ARControl In Section.Controls
                ctrl.Visible = False
            Next
            Section.Height = CmToInch(Height)
        End Sub
        ''' <summary>
        ''' Delegates to the inner report's CmToInch, late-bound through Object; for example, 2.54
        ''' cm gives 1 inch.
        ''' </summary>
        Public Function CmToInch(ByVal Value As Single) As Single
            Return InnerActiveReport.CmToInch(Value)
        End Function
        ''' <summary>
        ''' The enum value is used as a position in the Sections collection, not matched against
        ''' section kinds: GroupHeader (2) selects the third section of the layout. Names match
        ''' ignoring case, and the result is a new wrapper. When no control matches, the function
        ''' ends without a Return and yields Nothing.
        ''' </summary>
        Public Function FindControlInSection(ByVal sectionType As OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase.ARSections.ARSection.SectionType, ByVal CtrlName As String) As ARControls.ARControl
            Dim s As Section = m_AR.Sections.Item(CType(sectionType, Integer))
            If s IsNot Nothing Then
                For j As Integer = 0 To s.Controls.Count - 1
                    Dim c As ARControl = s.Controls(j)
                    If String.Compare(c.Name, CtrlName, True) = 0 Then
                        Return New ARControls.ARControl(c)
                    End If
                Next j
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Creates a new control of the requested designer type and adds it to the section at the
        ''' enum's position, as in FindControlInSection. Returns Nothing when that position yields
        ''' no section.
        ''' </summary>
        Public Function AddControlToSection(ByVal controlType As OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer.ReportType, ByVal sectionType As OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase.ARSections.ARSection.SectionType) As ARControls.ARControl
            Dim s As Section = m_AR.Sections.Item(CType(sectionType, Integer))
            If s IsNot Nothing Then
                Dim sectionRep As New ARSections.ARSection(s, Me)
                Dim control As New ARControls.ARControl(controlType)
                sectionRep.Controls().Add(control)
                Return control
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Returns True whenever the section exists. The result does not say whether the control
        ''' was actually in it.
        ''' </summary>
        Public Function RemoveControlFromSection(ByVal control As ARControls.ARControl, ByVal sectionType As OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase.ARSections.ARSection.SectionType) As Boolean
            Dim s As Section = m_AR.Sections.Item(CType(sectionType, Integer))
            If s IsNot Nothing Then
                s.Controls.Remove(CType(control.InnerControl, ARControl))
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Collects the DataField text of every control in every section into a map from that text
        ''' to its DataBinder field structure; the first occurrence of a text wins. The prefix is
        ''' AdditionalPrefix followed by the type's SQL prefix, both lower-cased. Only fields
        ''' starting with it (ignoring case and leading spaces) are kept, and generic fields are
        ''' appended with the same test.
        ''' </summary>
        Friend Function GetFields(ByVal Type As DataBinder.SQLType, Optional ByVal AdditionalPrefix As String = "") As Hashtable
            ' Collection of all controls from all sections
            Dim s As Section
            Dim c As ARControl
            Dim col As New Hashtable
            Dim prefix As String = ""


            If AdditionalPrefix <> "" Then
                prefix = AdditionalPrefix.ToLower(CultureInfo.InvariantCulture)
            End If

            ' For a specific type whose prefix turns out empty, nothing can match and an empty map
            ' is returned. SQLType.All with no additional prefix keeps every control, including
            ' unbound ones under the key "".
            If Type <> DataBinder.SQLType.All Then
                prefix += DataBinder.GetPrefix(Type).ToLower(CultureInfo.InvariantCulture)
                If prefix = "" Then
                    Return col
                End If
            End If
            Dim i, j As Integer
            For i = 0 To m_AR.Sections.Count - 1
                s = m_AR.Sections.Item(i)
                For j = 0 To s.Controls.Count - 1
                    c = s.Controls.Item(j)
                    Dim v As String = c.DataField
                    If v Is Nothing Then
                        v = ""
                    End If
                    If Not col.ContainsKey(v) Then
                        If (prefix = "" OrElse v.Trim.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase)) Then
                            col.Add(v, DataBinder.GetDataFieldStructure(v))
                        End If
                    End If
                Next

            Next i
            AppendGenericDataFields(col, prefix)
            Return col
        End Function

        ''' <summary>
        ''' Works like GetFields but reads only group headers. Each header's DataField that passes
        ''' the prefix test goes into the result, into Order under the header's section index, and
        ''' into SortDirection with the header's SortDirectionDownward setting. Order and
        ''' SortDirection are filled with Add, which throws on a key already present, so callers
        ''' pass collections without these keys. AdditionalPrefix is not lower-cased here, but the
        ''' StartsWith test ignores case.
        ''' </summary>
        Private Function GetGroupFields(ByVal Type As DataBinder.SQLType, ByVal Order As SortedList, ByVal SortDirection As Hashtable, Optional ByVal AdditionalPrefix As String = "") As Hashtable
            Dim col As New Hashtable

            Dim prefix As String = ""
            If AdditionalPrefix <> "" Then
                prefix = AdditionalPrefix
            End If
            If Type <> DataBinder.SQLType.All Then
                prefix += DataBinder.GetPrefix(Type).ToLower(CultureInfo.InvariantCulture)
                If prefix = "" Then
                    Return col
                End If
            End If
            Dim i As Integer

            For i = 0 To m_AR.Sections.Count - 1
                If m_AR.Sections.Item(i).Type = GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader Then
                    Dim h As GroupHeader = CType(m_AR.Sections.Item(i), GroupHeader)
                    Dim v As String = h.DataField
                    If v Is Nothing Then
                        v = ""
                    End If
                    If Not col.ContainsKey(v) Then
                        If (prefix = "" OrElse v.Trim.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase)) Then
                            Order.Add(i, v)
                            SortDirection.Add(v, CBool(m_SP.GetAdditionalPropertyValue(m_AR.Sections.Item(i).Name, "SortDirectionDownward")))
                            col.Add(v, DataBinder.GetDataFieldStructure(v))
                        End If
                    End If
                End If

            Next i
            Return col
        End Function


        ''' <summary>
        ''' Turns the collected group fields into sort keys on a table, in section order. Columns
        ''' the table lacks are skipped, and an ID column that has a translated column is sorted by
        ''' that column's index instead. Sorting runs only when at least one key was added, and not
        ''' at all for a missing or empty table.
        ''' </summary>
        Private Sub SortGroupedColumns(ByVal Table As Table, ByVal Columns As Hashtable, ByVal Order As SortedList,
                                       ByVal SortDirection As Hashtable)
            If Table Is Nothing OrElse Table.RowCount <= 0 OrElse False Then
                Return
            End If
            Dim i As Integer
            Dim ascending As Boolean
            For i = 0 To Order.Count - 1
                Dim colName As String = CType(Order.GetByIndex(i), String)

                ' The value GetGroupFields stored for this field is passed unchanged as the second
                ' argument of SortIndexes.Add.
                ascending = CType(SortDirection(colName), Boolean)

                ' Columns is keyed by the full data field text, while the table uses the plain
                ' FieldName of the parsed structure.
                Dim c As DataBinder.Field = CType(Columns(colName), DataBinder.Field)
                colName = c.FieldName
                If Table.Columns.Exists(colName) Then
                    If Table.Columns.Column(colName).IDColumn Then
                        Dim t As Integer = Table.Columns.Column(colName).GetTranslated
                        If t >= 0 Then
                            Table.SortIndexes.Add(t, ascending)
                        Else
                            Table.SortIndexes.Add(colName, ascending)
                        End If
                    Else
                        Table.SortIndexes.Add(colName, ascending)
                    End If
                End If
            Next
            If Table.SortIndexes.Count > 0 Then
                Table.SortIndexes.Sort()
            End If
        End Sub
        Protected Sub SortTableDetail()
            SortGroupedColumns(m_tbDetail, m_DetailGroupCols, m_DetailGroupColsOrder, m_DetailGroupColsSortDirection)
        End Sub
        Protected Sub SortTableMaster()
            SortGroupedColumns(m_tbMaster, m_MasterGroupCols, m_MasterGroupColsOrder, m_MasterGroupColsSortDirection)
        End Sub

        ''' <summary>
        ''' Reads the column index from m_DetailFields. When the name is absent, the function ends
        ''' without a Return and yields 0.
        ''' </summary>
        Protected Function GetTableDetailColumnIndex(ByVal FieldName As String) As Integer
            If m_DetailFields.ContainsKey(FieldName) Then
                Return CInt(m_DetailFields(FieldName))
            End If
        End Function
        ''' <summary>
        ''' ReportStart fires when the run begins, before any data is fetched.
        ''' </summary>
        Private Sub m_AR_ReportStart(ByVal sender As Object, ByVal e As EventArgs) Handles m_AR.ReportStart
            OnReportStart()
        End Sub

        ''' <summary>
        ''' Prepares all data before rendering, in a fixed order. Group fields of master, detail and
        ''' each template are collected first because their columns must also be fetched. Bound
        ''' fields are then merged with them and handed to the binder, and the fetched tables are
        ''' sorted. Only after that are empty subreports hidden and title lines and generic-field
        ''' controls added, since these depend on the fetched rows. Any exception is traced for the
        ''' user and swallowed, so the run continues with whatever was prepared.
        ''' </summary>
        Protected Overridable Sub OnReportStart()
            Try
                m_MasterGroupCols = GetGroupFields(DataBinder.SQLType.Master, m_MasterGroupColsOrder, m_MasterGroupColsSortDirection)
                m_DetailGroupCols = GetGroupFields(DataBinder.SQLType.Detail, m_DetailGroupColsOrder, m_DetailGroupColsSortDirection)

                Dim i As Integer

                ' Each template gets fresh group collections, filled from master group headers
                ' whose field text starts with the template's prefix, and is then written back to
                ' its slot.
                For i = 0 To m_RE.Templates.Count - 1
                    Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                    Template.GroupFieldsOrder = New SortedList
                    Template.SortDirection = New Hashtable
                    Template.GroupFields = GetGroupFields(DataBinder.SQLType.Master, Template.GroupFieldsOrder, Template.SortDirection, Template.Prefix)

                    m_RE.Templates(i) = Template
                Next

                Dim tmpMaster As Hashtable = GetFields(DataBinder.SQLType.Master)
                Dim tmpDetail As Hashtable = GetFields(DataBinder.SQLType.Detail)

                ' Group fields that no control binds are added to the field requests, so the
                ' binder also fetches columns used only for grouping and sorting.
                Dim e As IEnumerator = m_MasterGroupCols.Keys.GetEnumerator

                While e.MoveNext
                    If Not tmpMaster.ContainsKey(CStr(e.Current)) Then
                        tmpMaster.Add(CStr(e.Current), m_MasterGroupCols(e.Current))
                    End If
                End While
                e = m_DetailGroupCols.Keys.GetEnumerator
                While e.MoveNext
                    If Not tmpDetail.ContainsKey(CStr(e.Current)) Then
                        tmpDetail.Add(CStr(e.Current), m_DetailGroupCols(e.Current))
                    End If
                End While
                ' Template fields are collected the same way with the template prefix, once its
                ' group fields are known, and merged with them.
                For i = 0 To m_RE.Templates.Count - 1
                    Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)
                    Template.Fields = GetFields(DataBinder.SQLType.Master, Template.Prefix)
                    e = Template.GroupFields.Keys.GetEnumerator
                    While e.MoveNext
                        If Not Template.Fields.ContainsKey(CStr(e.Current)) Then
                            Template.Fields.Add(CStr(e.Current), Template.GroupFields(e.Current))
                        End If
                    End While
                    m_RE.Templates(i) = Template
                Next


                ' Both field maps go to the binder, which fetches the data; the tables are then
                ' taken from the binder.
                m_RE.ActiveReportDataBinder.GetData(tmpMaster, tmpDetail)

                m_tbMaster = m_RE.ActiveReportDataBinder.TableMaster
                m_tbDetail = m_RE.ActiveReportDataBinder.TableDetail

                ' Sorting must follow GetData. HideEmptySubreport must run before
                ' AddSubReportTitleInfoControl, which reads the m_ShowReportTitleOnly flag it may
                ' set.
                SortTables()
                HideEmptySubreport()
                AddSubReportTitleInfoControl()
                AddGenericFieldsControls()


            Catch ex As Exception
                m_RE.Portal.Trace.UserTrace(ex, m_RE.BusinessItem)
            End Try

        End Sub

        ''' <summary>
        ''' Overridable so derived reports can change the ordering. The base sorts the master table,
        ''' the detail table and each template table by their group fields.
        ''' </summary>
        Protected Overridable Sub SortTables()
            SortTableMaster()
            SortTableDetail()
            For i As Integer = 0 To m_RE.Templates.Count - 1
                Dim Template As ReportEngine.ReportTemplateInfo = CType(m_RE.Templates(i), ReportEngine.ReportTemplateInfo)

                SortGroupedColumns(Template.Table, Template.GroupFields, Template.GroupFieldsOrder, Template.SortDirection)
                m_RE.Templates(i) = Template

            Next

        End Sub
        Private Sub m_AR_DataInitialize(ByVal sender As Object, ByVal e As EventArgs) Handles m_AR.DataInitialize
            OnDataInitialize()
        End Sub
        ''' <summary>
        ''' Registers every field the binder reports as a report field with its current value,
        ''' passed through ValidateValue, and takes the detail-field column map that OnFetchData
        ''' walks. Fields have to exist before FetchData, which writes into them by name.
        ''' </summary>
        Protected Overridable Sub OnDataInitialize()
            Dim dh As Hashtable = m_RE.ActiveReportDataBinder.GetDataFields()
            m_DetailFields = m_RE.ActiveReportDataBinder.DataFields(DataBinder.SQLType.Detail)
            Dim i As IEnumerator = dh.Keys.GetEnumerator
            While i.MoveNext
                Dim key As String = CStr(i.Current)
                m_AR.Fields.Add(key)
                m_AR.Fields.Item(key).Value = ValidateValue(dh.Item(i.Current))
            End While
        End Sub

        ''' <summary>
        ''' Bridges the report's FetchData event to OnFetchData. The returned EOF ends the data loop
        ''' and is also remembered in m_tbDetailEOF.
        ''' </summary>
        Private Sub m_AR_FetchData(ByVal sender As Object, ByVal eArgs As GrapeCity.ActiveReports.SectionReport.FetchEventArgs) Handles m_AR.FetchData
            Dim Eof As Boolean = False
            OnFetchData(Eof)
            m_tbDetailEOF = Eof
            eArgs.EOF = Eof
        End Sub

        ''' <summary>
        ''' Copies one detail row per call into the report fields and advances m_RowIndex. EOF is
        ''' reported when there are no rows or all rows have been copied. With 3 rows, calls one to
        ''' three copy rows 0, 1 and 2 and set Report.RuntimeDataRowIndex to 1, 2 and 3; the fourth
        ''' call returns EOF. The detail table is read from the binder on each call.
        ''' </summary>
        Protected Overridable Sub OnFetchData(ByRef EOF As Boolean)
            Dim DtStart As Date

            If OblaTec.BW2Browser.Portal.LogGetTables Then
                DtStart = Date.Now
                m_RE.Portal.Trace.Log("START FetchData for " & m_RowIndex, Me)
            End If

            Dim detail As Table = m_RE.ActiveReportDataBinder.TableDetail
            Dim Rows As Integer = 0
            ' Rows stays 0 for a missing table, and OrElse then short-circuits, so detail.RowCount
            ' is only read when the table exists.
            If detail IsNot Nothing AndAlso detail.RowCount > 0 Then
                Rows = detail.RowCount
            End If
            If Rows = 0 OrElse m_RowIndex = detail.RowCount Then
                EOF = True
            Else

                Dim i As IDictionaryEnumerator
                i = m_DetailFields.GetEnumerator

                ' Each detail field's column index comes from m_DetailFields. The before and after
                ' hooks see each column around its copy.
                While i.MoveNext
                    Dim c As DictionaryEntry = CType(i.Current, DictionaryEntry)
                    Dim colIndex As Integer = CInt(m_DetailFields.Item(c.Key))
                    OnBeforeFetchColumnData(colIndex)
                    m_AR.Fields.Item(CStr(c.Key)).Value = ValidateValue(detail.GetValue(m_RowIndex, colIndex))
                    OnAfterFetchColumnData(colIndex)
                End While

                ' One-based row number for the layout, written before m_RowIndex advances.
                m_AR.Fields.Item("Report.RuntimeDataRowIndex").Value = m_RowIndex + 1
                m_RowIndex += 1
            End If
            ' The start time is set only when LogGetTables is on, and the end entry is logged
            ' under the same condition.
            If OblaTec.BW2Browser.Portal.LogGetTables Then
                Dim DtEnd As Date = Date.Now
                m_RE.Portal.Trace.LogTiming("END FetchData for " & m_RowIndex & ":" & Format(DtEnd, "HH:mm:ss.ffff"), CInt(DtEnd.Subtract(DtStart).TotalMilliseconds))
            End If

        End Sub

        ''' <summary>
        ''' Hook called with a detail column index just before its value is copied into the matching
        ''' report field.
        ''' </summary>
        Protected Overridable Sub OnBeforeFetchColumnData(ByVal ColumnIndex As Integer)
        End Sub

        Protected Overridable Sub OnAfterFetchColumnData(ByVal ColumnIndex As Integer)
        End Sub

        ''' <summary>
        ''' Registers a report field by name, for values that derived reports compute themselves and
        ''' set with SetFieldValue.
        ''' </summary>
        Public Sub AddField(ByVal Name As String)
            m_AR.Fields.Add(Name)
        End Sub

        Public Sub SetFieldValue(ByVal Name As String, ByVal Value As Object)
            m_AR.Fields.Item(Name).Value = Value
        End Sub

        Public Function GetFieldValue(ByVal Name As String) As Object
            Return m_AR.Fields.Item(Name).Value
        End Function

        ''' <summary>
        ''' Normalises values before they reach report fields: the String.Empty instance and a Date
        ''' with zero ticks (Date.MinValue) become Nothing, and everything else passes through. The
        ''' string test compares references with Is, not content.
        ''' </summary>
        Protected Overridable Function ValidateValue(ByVal Value As Object) As Object
            If Not Value Is Nothing Then
                If Value Is String.Empty Then
                    Return Nothing
                ElseIf TypeOf Value Is Date AndAlso CDate(Value).Ticks = 0 Then
                    Return Nothing
                End If
            End If
            Return Value
        End Function

        ''' <summary>
        ''' Replaces the token "(.#)" in an output format with as many decimal places as the longest
        ''' fractional part in the field's column. The data field text is parsed to find the table
        ''' holding it: master, detail or report. Non-decimal columns, unknown columns and other
        ''' prefixes leave the format unchanged. For example, values 1.5 and 2.125 give precision 3,
        ''' so "#,##0(.#)" becomes "#,##0.000"; all-integer values remove the token and give
        ''' "#,##0".
        ''' </summary>
        Protected Function GetOutputFormat(ByVal dataField As String, ByVal outputFormat As String) As String

            Dim fieldStructure As DataBinder.Field
            fieldStructure = DataBinder.GetDataFieldStructure(dataField)
            Dim tb As Tools.Table = Nothing

            Select Case fieldStructure.Prefix
                Case DataBinder.SQLType.Master
                    tb = m_RE.ActiveReportDataBinder.TableMaster
                Case DataBinder.SQLType.Detail
                    tb = m_RE.ActiveReportDataBinder.TableDetail
                Case DataBinder.SQLType.Report
                    tb = m_RE.ActiveReportDataBinder.TableReport
            End Select

            If (tb IsNot Nothing AndAlso tb.Columns.Exists(fieldStructure.FieldName)) Then
                Select Case tb.Columns.Column(fieldStructure.FieldName).DataType
                    Case BW2Global.DataTypeEnum.tDecimal, BW2Global.DataTypeEnum.tDecimal, BW2Global.DataTypeEnum.tDouble
                        ' Loop Table to find column max precision decimal
                        Dim iPrecision As Integer = 0
                        ' Scans every row and converts each value with CDec, so the column has to
                        ' hold numeric values.
                        For iRow As Integer = 0 To tb.RowCount - 1
                            iPrecision = Math.Max(iPrecision, GetDecimalPrecision(CDec(tb.GetValue(iRow, fieldStructure.FieldName))))
                        Next
                        ' Build Digi Token
                        Dim strDigiToken As String = ""
                        If iPrecision > 0 Then
                            strDigiToken = "."
                            For iDigi As Integer = 1 To iPrecision
                                strDigiToken += "0"
                            Next
                        End If
                        ' Alter Format
                        outputFormat = outputFormat.Replace("(.#)", strDigiToken)
                End Select
            End If

            Return outputFormat
        End Function

        ''' <summary>
        ''' Counts the significant decimal places in the text of the fractional part, ignoring
        ''' trailing zeros. Scanning right to left, the first non-zero digit marks the end and the
        ''' leftmost non-digit, the separator, marks the start. For example, 3.125 gives "0.125" and
        ''' precision 3, and 1.50 gives "0.50" and precision 1. The fraction is taken against
        ''' Math.Floor, so -1.25 yields 0.75 and precision 2; integers yield 0.
        ''' </summary>
        Protected Function GetDecimalPrecision(ByVal decValue As Decimal) As Integer
            Dim strValue As String
            Dim iPrecision As Integer = 0
            Dim decDecimal As Decimal = decValue - Math.Floor(decValue)
            ' CStr follows the current culture, so the separator may be ',' or '.'; any non-digit
            ' character serves as the start marker.
            strValue = CStr(decDecimal)
            If decDecimal > 0 Then
                Dim iDecimalEndPosition As Integer = -1
                Dim iStartDigit As Integer = -1
                For i As Integer = Len(strValue) - 1 To 0 Step -1
                    Dim strChar As String = strValue.Substring(i, 1)
                    If IsNumeric(strChar) Then
                        If iDecimalEndPosition = -1 AndAlso CInt(strChar) > 0 Then
                            iDecimalEndPosition = i
                        End If
                    Else
                        iStartDigit = i
                    End If
                Next
                If iDecimalEndPosition > -1 AndAlso iDecimalEndPosition > iStartDigit Then
                    If iStartDigit > -1 Then
                        iPrecision = (iDecimalEndPosition - iStartDigit)
                    Else
                        iPrecision = iDecimalEndPosition
                    End If
                End If
            End If
            Return iPrecision
        End Function

        ''' <summary>
        ''' Hook to change a subreport's SubReportInfo (link, restrictions, filters) just before its
        ''' engine is created.
        ''' </summary>
        Protected Overridable Sub OnInitializeSubReport(ByVal SectionName As String, ByVal ControlName As String, ByVal ReportGUID As String, ByVal Info As ReportEngine.SubReportInfo)
        End Sub

        ''' <summary>
        ''' Hook called for each subreport control that has a report name, before it is decided
        ''' whether that subreport runs.
        ''' </summary>
        Protected Overridable Sub OnBeforeRunSubReport(ByVal SectionName As String, ByVal ControlName As String, ByVal ReportGUID As String)
        End Sub

        ''' <summary>
        ''' Runs on every Format of a section. Each SubReport control with a report name takes its
        ''' info from m_SubReports, or a new one. The subreport is then either built from a new
        ''' child ReportEngine linked to the current data, or hidden with zero height, and the info
        ''' is stored back under the control name. Exceptions are logged and skip the remaining
        ''' controls of the section.
        ''' </summary>
        Private Sub RunSubReports(ByVal Section As Section)
            ' Look for all available SubReports
            Try

                Dim i As Integer

                For i = 0 To Section.Controls.Count - 1
                    Dim c As ARControl = Section.Controls.Item(i)
                    If TypeOf c Is SubReport Then
                        Dim sr As SubReport = CType(c, SubReport)
                        If sr.ReportName <> "" Then

                            Dim srInfo As SubReportInfos = CType(m_SubReports(sr.Name), SubReportInfos)

                            If srInfo Is Nothing Then
                                srInfo = New SubReportInfos
                                srInfo.Name = sr.Name
                            End If
                            ' A subreport without a caption key has no user switch, so it is
                            ' always treated as checked.
                            If srInfo.CaptionKey = "" Then
                                srInfo.Checked = True
                            End If

                            ' Initialzie Report if not already done
                            If srInfo.ReportGUID = "" AndAlso Tools.StringFunctions.IsGUID(sr.ReportName) Then
                                ' The control's ReportName is used as the report GUID only when
                                ' the additional properties supplied none and the name has GUID
                                ' form.
                                srInfo.ReportGUID = sr.ReportName
                            End If
                            srInfo.SectionName = Section.Name

                            OnBeforeRunSubReport(Section.Name, sr.Name, srInfo.ReportGUID)

                            ' ShowSubreport takes precedence over the user choice: True runs the
                            ' subreport, False hides it, and only when it is unset does Checked
                            ' decide. An unset value compared with "= True" yields Nothing, which
                            ' If treats as false, so the AndAlso part applies.
                            If srInfo.ShowSubreport = True OrElse
                               srInfo.ShowSubreport Is Nothing AndAlso srInfo.Checked Then
                                Dim SubInfo As New ReportEngine.SubReportInfo

                                ' Get Linking data
                                ' Link Data
                                If sr.DataField <> "" Then
                                    ' The subreport receives the name of the linking field and the
                                    ' parent's current value of that field as text, for example a
                                    ' key of the row being printed.
                                    SubInfo.SubQueryDataField = sr.DataField
                                    SubInfo.SubQueryPropValue = CStr(m_AR.Fields.Item(sr.DataField).Value)
                                End If

                                ' The child inherits the parent's default IDs, restrictions,
                                ' runtime properties and GUID. Its filters come from the
                                ' FiltersXML stored for this control.
                                SubInfo.SubQueryRestriction = srInfo.SubQueryRestriction
                                SubInfo.HideEmptyReport = srInfo.HideEmptyReport
                                SubInfo.DefaultIDs = m_RE.DefaultIDs
                                SubInfo.Restrictions = Me.Restrictions
                                SubInfo.ParentReportGUID = ReportEngine.ReportGUID

                                SubInfo.RuntimeProperties = ReportEngine.RuntimeProperties
                                SubInfo.Filters = ReportBase.SubReportInfos.GetFilters(ReportEngine, srInfo.FiltersXML)

                                ' Give client chance to change Info parameters
                                OnInitializeSubReport(Section.Name, sr.Name, srInfo.ReportGUID, SubInfo)

                                ' A new engine is created on every format of the section, so a
                                ' subreport in a repeating section runs once per occurrence. The
                                ' previous engine for this control is disposed before it is
                                ' replaced.
                                Dim SubRE As New ReportEngine(m_RE.BusinessItem, srInfo.ReportGUID, SubInfo, False,
                                                                m_RE.SelectedSubReportFilters, ReportEngine.ReportAsPdf)
                                If srInfo.RE IsNot Nothing Then
                                    srInfo.RE.Dispose()
                                End If
                                srInfo.RE = SubRE
                                srInfo.SecurityGroupGUID = SubRE.ReportSecurityGroupGuid
                                ' The child report is bound to its engine's data binder and linked
                                ' back to this report before the SubReport control receives its
                                ' inner SectionReport.
                                Dim SubReport As ReportBase = CType(SubRE.CreateReport, ReportBase)
                                SubRE.SetActiveReportReportBinder(SubReport)
                                SubReport.ParentReport = Me
                                ' When the child has no restrictions of its own, it shares the
                                ' parent's Restrictions Hashtable object.
                                If SubReport.Restrictions IsNot Nothing And SubReport.Restrictions.Count = 0 Then
                                    SubReport.Restrictions = Me.Restrictions
                                End If
                                sr.Report = CType(SubReport.InnerActiveReport, GrapeCity.ActiveReports.SectionReport)
                            Else
                                ' A hidden subreport still records its report's security group
                                ' GUID, looked up from the item ID behind the GUID.
                                Dim iID As Long = m_RE.BusinessItem.Portal.GetItemIDbyGUID(srInfo.ReportGUID)
                                srInfo.SecurityGroupGUID = m_RE.GetItemGuid(iID, "[{Report_SecurityGroup_Guid}]")
                                sr.Visible = False
                                sr.Height = 0
                            End If

                            m_SubReports.Item(sr.Name) = srInfo

                        End If
                    End If
                Next i
            Catch ex As Exception
                m_RE.Portal.Trace.Log(ex, m_RE.BusinessItem)
            End Try
        End Sub

        ''' <summary>
        ''' Applies a user's on or off choice to a subreport control found by name anywhere in the
        ''' report, ignoring case. The choice is stored as Checked, which SaveSubReportsUserSettings
        ''' later saves. Unknown names, or a report without subreports, change nothing.
        ''' </summary>
        Friend Sub ChangeSubReportVisibilityUser(ByVal SubReportName As String, ByVal VisibleUser As Boolean)

            If m_SubReports IsNot Nothing AndAlso m_SubReports.Count > 0 Then
                Dim srOld As SubReportInfos = CType(m_SubReports.Item(SubReportName), SubReportInfos)
                If srOld IsNot Nothing Then
                    Dim c As ARControl = FindControl(CType(Me.InnerActiveReport, GrapeCity.ActiveReports.SectionReport), srOld.Name)
                    If c IsNot Nothing Then
                        c.Visible = VisibleUser
                        srOld.Checked = VisibleUser
                        m_SubReports.Item(c.Name) = srOld
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Builds m_SubReports from additional properties of type SubReport. Each property belongs
        ''' to a control (AP.Name) and sets one field of that control's info, so several properties
        ''' merge into one entry. Empty values are skipped and unknown property names are logged.
        ''' New entries start unchecked, and LoadSubReportsUserSettings then decides Checked.
        ''' </summary>
        Private Sub LoadSubReports()
            m_SubReports.Clear()
            Dim hAdditionalProps As Hashtable = m_SP.AdditionalProperties
            Dim AP As SpecialSettings.AdditionalProperty
            Dim i As IEnumerator = hAdditionalProps.Keys.GetEnumerator
            While i.MoveNext
                AP = CType(hAdditionalProps(i.Current), SpecialSettings.AdditionalProperty)
                If AP IsNot Nothing AndAlso AP.Type = Designer.Designer.ReportType.SubReport Then
                    Dim value As String = CStr(AP.PropertyValue)
                    If value <> "" Then
                        Dim srInfo As SubReportInfos = CType(m_SubReports.Item(AP.Name), SubReportInfos)
                        If srInfo Is Nothing Then
                            srInfo = New SubReportInfos
                            srInfo.Name = AP.Name
                            srInfo.Checked = False
                        End If

                        Select Case AP.PropertyName
                            Case "CaptionKey"
                                srInfo.CaptionKey = value
                            Case "OptionKey"
                                srInfo.OptionKey = value
                            Case "HideEmptyReport"
                                srInfo.HideEmptyReport = CBool(value)
                            Case "FilterXML"
                                srInfo.FiltersXML = value
                            Case "SubQueryRestriction"
                                srInfo.SubQueryRestriction = value
                            Case "Report_GUID"
                                srInfo.ReportGUID = value
                            Case Else
                                Me.ReportEngine.Portal.Trace.Log("Error-Reports: Additional Property '" & AP.PropertyName & "' not supported.", Me.ReportEngine.BusinessItem)
                        End Select

                        m_SubReports.Item(AP.Name) = srInfo
                    End If
                End If
            End While

            LoadSubReportsUserSettings()
        End Sub
        ''' <summary>
        ''' Decides each subreport's Checked state from the user's settings for this report GUID and
        ''' restores the saved subreport filter selection into the engine. Errors are traced and
        ''' leave the state as it was.
        ''' </summary>
        Private Sub LoadSubReportsUserSettings()
            ' Verify if settings file contains subreport values
            If m_SubReports.Count > 0 Then
                Try
                    Dim ust As IUserSetting = m_RE.Portal.User.GetSetting(m_RE.ReportGUID)
                    ust.Read()

                    ' Updated entries are gathered in this separate table and written back after
                    ' the loop, because assigning into m_SubReports while enumerating its Keys
                    ' would invalidate the enumerator.
                    Dim hsr As New Hashtable

                    Dim e As IEnumerator = m_SubReports.Keys.GetEnumerator
                    While e.MoveNext
                        Dim srInfo As SubReportInfos = CType(m_SubReports.Item(e.Current), SubReportInfos)
                        If srInfo Is Nothing Then
                            srInfo = New SubReportInfos
                        End If

                        ' Precedence: no caption key means always on; otherwise a saved
                        ' "SubReport_<name>" value wins; otherwise no option key means on;
                        ' otherwise the entry stays unchecked from LoadSubReports. For example, a
                        ' caption key and an option key with nothing saved give False.
                        If srInfo.CaptionKey = "" Then
                            srInfo.Checked = True
                        ElseIf ust.KeyExists("SubReport_" & srInfo.Name) Then
                            srInfo.Checked = ust.GetBoolean("SubReport_" & srInfo.Name)
                        ElseIf srInfo.OptionKey = "" Then
                            srInfo.Checked = True
                        End If
                        hsr(srInfo.Name) = srInfo
                    End While

                    ' Invert
                    e = hsr.Keys.GetEnumerator

                    While e.MoveNext
                        m_SubReports.Item(e.Current) = hsr.Item(e.Current)
                    End While

                    ' Load Subreport user filter selection
                    Dim OldMultiSelectFilter As Table = ust.GetTable("SelectedSubReportFilters")
                    ' Each saved row becomes a SubReportFilter keyed by FilterKey. RestrictAlways
                    ' and CombineAsOR are read only when the saved table has those columns. The
                    ' engine's selection is replaced only when at least one row was read.
                    If OldMultiSelectFilter IsNot Nothing Then
                        Dim SelectedFilters As New Hashtable
                        For i As Integer = 0 To OldMultiSelectFilter.RowCount - 1
                            Dim key As String = CStr(OldMultiSelectFilter.GetValue(i, "FilterKey"))
                            Dim Filter As New ReportBase.SubReportFilter
                            Filter.Key = key
                            Filter.CaptionKey = CStr(OldMultiSelectFilter.GetValue(i, "FilterCaptionKey"))
                            Filter.OptionKey = CStr(OldMultiSelectFilter.GetValue(i, "FilterOptionKey"))
                            Filter.Selected = CBool(OldMultiSelectFilter.GetValue(i, "FilterChecked"))
                            Filter.MultiSelect = CBool(OldMultiSelectFilter.GetValue(i, "FilterMultiSelect"))
                            If OldMultiSelectFilter.Columns.Exists("FilterRestrictAlways") Then
                                Filter.RestrictAlways = CBool(OldMultiSelectFilter.GetValue(i, "FilterRestrictAlways"))
                            End If
                            If OldMultiSelectFilter.Columns.Exists("FilterCombineAsOR") Then
                                Filter.CombineAsOR = CBool(OldMultiSelectFilter.GetValue(i, "FilterCombineAsOR"))
                            End If

                            Filter.SQLRestriction = CStr(OldMultiSelectFilter.GetValue(i, "FilterSQL"))


                            SelectedFilters(key) = Filter
                        Next
                        If SelectedFilters.Count > 0 Then
                            m_RE.SelectedSubReportFilters = SelectedFilters
                        End If
                    End If

                Catch ex As Exception
                    m_RE.Portal.Trace.UserTrace(ex, m_RE.BusinessItem)

                End Try
            End If
        End Sub
        ''' <summary>
        ''' Saves, under this report GUID, the Checked state of every subreport that has a caption
        ''' key, which are the ones a user can switch, plus the engine's selected subreport filters
        ''' as a table. Without selected filters an empty table is written, which clears an earlier
        ''' selection. Errors are traced, not thrown.
        ''' </summary>
        Friend Sub SaveSubReportsUserSettings()
            ' Verify if settings file contains subreport values
            If m_SubReports.Count > 0 Then

                Try
                    Dim ust As IUserSetting = m_RE.Portal.User.GetSetting(m_RE.ReportGUID)

                    ust.Read()

                    Dim e As IEnumerator = m_SubReports.Keys.GetEnumerator

                    While e.MoveNext
                        Dim srInfo As SubReportInfos = CType(m_SubReports.Item(e.Current), SubReportInfos)
                        If srInfo IsNot Nothing AndAlso srInfo.CaptionKey <> "" Then
                            ust.SetValue("SubReport_" & srInfo.Name, srInfo.Checked)
                        End If
                    End While

                    ' Save subreport fitler selections
                    Dim SelectedFilters As Hashtable = m_RE.SelectedSubReportFilters
                    Dim MultiSelectFilter As New Tools.Table
                    If SelectedFilters IsNot Nothing AndAlso SelectedFilters.Count > 0 Then
                        MultiSelectFilter.Columns.Add("FilterKey", BW2Global.DataTypeEnum.tString)
                        MultiSelectFilter.Columns.Add("FilterCaptionKey", BW2Global.DataTypeEnum.tString)
                        MultiSelectFilter.Columns.Add("FilterOptionKey", BW2Global.DataTypeEnum.tString)
                        MultiSelectFilter.Columns.Add("FilterChecked", BW2Global.DataTypeEnum.tBoolean)
                        MultiSelectFilter.Columns.Add("FilterMultiSelect", BW2Global.DataTypeEnum.tBoolean)
                        MultiSelectFilter.Columns.Add("FilterRestrictAlways", BW2Global.DataTypeEnum.tBoolean)
                        MultiSelectFilter.Columns.Add("FilterCombineAsOR", BW2Global.DataTypeEnum.tBoolean)
                        MultiSelectFilter.Columns.Add("FilterSQL", BW2Global.DataTypeEnum.tString)
                        ' Rows are allocated up front for all filters and filled by position as
                        ' the keys are enumerated.
                        MultiSelectFilter.Rows.Add(SelectedFilters.Count)
                        Dim iRow As Integer = 0
                        Dim e2 As IEnumerator = SelectedFilters.Keys.GetEnumerator
                        While e2.MoveNext
                            Dim Filter As SubReportFilter = CType(SelectedFilters(e2.Current), SubReportFilter)
                            MultiSelectFilter.SetValue(iRow, "FilterKey", CStr(e2.Current))
                            MultiSelectFilter.SetValue(iRow, "FilterCaptionKey", Filter.CaptionKey)
                            MultiSelectFilter.SetValue(iRow, "FilterOptionKey", Filter.OptionKey)
                            ' Every entry of SelectedSubReportFilters counts as selected, so
                            ' FilterChecked is always stored as True.
                            MultiSelectFilter.SetValue(iRow, "FilterChecked", True)
                            MultiSelectFilter.SetValue(iRow, "FilterMultiSelect", Filter.MultiSelect)
                            MultiSelectFilter.SetValue(iRow, "FilterRestrictAlways", Filter.RestrictAlways)
                            MultiSelectFilter.SetValue(iRow, "FilterCombineAsOR", Filter.CombineAsOR)
                            MultiSelectFilter.SetValue(iRow, "FilterSQL", Filter.SQLRestriction)
                            iRow += 1
                        End While
                    End If
                    ust.SetValue("SelectedSubReportFilters", MultiSelectFilter)
                    ust.Write()
                Catch ex As Exception
                    m_RE.Portal.Trace.UserTrace(ex, m_RE.BusinessItem)
                End Try

            End If
        End Sub
        ''' <summary>
        ''' Applies only to a subreport whose detail table is missing or empty. With HideEmptyReport
        ''' every section is hidden. Otherwise every section except GroupHeader1 is hidden and
        ''' m_ShowReportTitleOnly is set, so the title lines added next are all that shows.
        ''' </summary>
        Private Sub HideEmptySubreport()
            Try
                If m_RE.IsSubReport AndAlso (m_tbDetail Is Nothing OrElse m_tbDetail.RowCount <= 0) Then
                    If m_RE.SubReportProperties.HideEmptyReport Then
                        For i As Integer = 0 To m_AR.Sections.Count - 1
                            m_AR.Sections.Item(i).Visible = False
                        Next
                    Else
                        For i As Integer = 0 To m_AR.Sections.Count - 1
                            m_ShowReportTitleOnly = True
                            If m_AR.Sections.Item(i).Name <> "GroupHeader1" Then
                                m_AR.Sections.Item(i).Visible = False
                            End If
                        Next

                    End If
                End If
            Catch ex As Exception
                m_RE.Portal.Trace.Log(ex, m_RE.BusinessItem)
            End Try

        End Sub

        ''' <summary>
        ''' Adds a bold title line to the GroupHeader1 section of a subreport, plus a second line
        ''' when there is information to show. The title is the report name up to the first "##". It
        ''' runs once per report, since it stops when a control named TitleInfo already exists. The
        ''' second line holds the no-authorisation caption, or the date range and the selected
        ''' filter captions: "&lt;From&gt; d1 &lt;To&gt; d2, A, B" with localised captions and short
        ''' dates.
        ''' </summary>
        Private Sub AddSubReportTitleInfoControl()
            If m_RE.IsSubReport Then
                Dim s As Section = CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport).Sections.Item("GroupHeader1")
                If s IsNot Nothing AndAlso FindControl(CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport), "TitleInfo") Is Nothing Then
                    Dim Restrictions As Hashtable = m_RE.SubReportProperties.Restrictions
                    Dim SubReportFilters As Hashtable = Me.GetSubReportSelectedFilters
                    ' A date range is shown only when the restrictions include DateFrom or
                    ' DateUntil and the binder reports that its query uses a date restriction.
                    Dim HasDateRestriction As Boolean = Restrictions IsNot Nothing AndAlso Restrictions.Count > 0 AndAlso
                                                        (Restrictions.ContainsKey("DateFrom") OrElse Restrictions.ContainsKey("DateUntil")) AndAlso
                                                        m_RE.ActiveReportDataBinder.HasDateRestriction
                    Dim HasSubReportFilters As Boolean = SubReportFilters.Count > 0

                    Dim Title, Info As String
                    Title = m_RE.ReportName
                    Info = ""
                    ' For example, "Sales##x" becomes "Sales", and a name without "##" is kept
                    ' whole.
                    Dim PosSemiColumn As Integer = Title.IndexOf("##", 0)
                    If PosSemiColumn > -1 Then
                        Title = Title.Substring(0, PosSemiColumn)
                    End If

                    ' An unauthorised dataset subreport shows only its title and the
                    ' no-authorisation caption, and the header's own controls are hidden.
                    If m_RE.Orientation = ReportEngine.ReportOrientation.Dataset AndAlso m_RE.ReportAuthorized = False Then
                        Info = m_RE.GetCaptionByKey("R_NoAuthorisation")
                        m_ShowReportTitleOnly = True
                    ElseIf HasDateRestriction OrElse HasSubReportFilters Then
                        If HasDateRestriction Then
                            Dim di As String = ""
                            Dim value As Object

                            value = Restrictions.Item("DateFrom")
                            If value IsNot Nothing Then
                                di &= m_RE.GetCaptionByKey("R_From") & " " & Format(value, "Short Date")
                            End If

                            value = Restrictions.Item("DateUntil")
                            If value IsNot Nothing Then
                                If di <> "" Then
                                    di &= " "
                                End If
                                di &= m_RE.GetCaptionByKey("R_To") & " " & Format(value, "Short Date")
                            End If
                            ' A separator is appended when filter captions follow the dates.
                            If HasSubReportFilters Then
                                di &= ", "
                            End If
                            Info &= di
                        End If
                        If HasSubReportFilters Then
                            Dim SelFilters As String = ""
                            Dim e As IEnumerator = SubReportFilters.Keys.GetEnumerator
                            While e.MoveNext
                                Dim Filter As SubReportFilter = CType(SubReportFilters(e.Current), SubReportFilter)
                                If SelFilters <> "" Then
                                    SelFilters &= ", "
                                End If
                                SelFilters &= m_RE.GetCaptionByKey(Filter.CaptionKey)
                            End While
                            Info &= SelFilters
                        End If

                    End If

                    Dim leftX As Single = 0
                    Dim topY As Single = 0
                    Dim width As Single = PaperWidth
                    ' Line height of 0.01 inch. The text boxes can grow, so each line takes the
                    ' height its text needs.
                    Dim heigth As Single = 10 / 1000
                    Dim Lines As Integer = CInt(IIf(Info <> "", 2, 1))

                    ' The title starts at the Top of the top-most control. leftX starts at 0 and,
                    ' because of Math.Min, only changes when a control's Left is below 0. It is
                    ' checked only for controls at or above the smallest Top seen so far in the
                    ' scan.
                    If s.Controls.Count > 0 Then
                        topY = s.Controls.Item(0).Top
                        For j As Integer = 0 To s.Controls.Count - 1
                            If s.Controls.Item(j).Top <= topY Then
                                topY = s.Controls.Item(j).Top
                                leftX = Math.Min(leftX, s.Controls.Item(j).Left)
                            End If
                        Next
                    End If

                    ' Move controls
                    If m_ShowReportTitleOnly = False Then
                        ' Normally the existing controls move down by one or two line heights. In
                        ' title-only mode they are hidden, and the section is set to 2/5 cm per
                        ' line plus one: 0.8 cm for one line, 1.2 cm for two.
                        MoveDownControls(s, Lines * heigth)
                    Else
                        SetControlsInvisible(s, 2 / 5 * (Lines + 1))
                    End If

                    ' The title box spans the paper width, starting from the computed left.
                    Dim t As New TextBox()
                    t.Name = "TitleInfo"
                    t.Left = leftX
                    t.Top = topY
                    t.Width = width
                    t.Height = heigth
                    t.Alignment = GrapeCity.ActiveReports.Drawing.TextAlignment.Left
                    t.Font = New Drawing.Font("Arial", 8, Drawing.FontStyle.Bold)
                    t.ForeColor = Color.Black
                    t.CanGrow = True
                    t.CanShrink = True
                    t.Visible = True
                    t.Text = Title
                    s.Controls.Add(t)
                    If Info <> "" Then
                        Dim t2 As New TextBox()
                        t2.Name = "TitleInfo2"
                        t2.Left = leftX
                        ' The info line sits directly under the title box.
                        t2.Top = t.Top + t.Height
                        t2.Width = width
                        t2.Height = heigth
                        t2.Alignment = GrapeCity.ActiveReports.Drawing.TextAlignment.Left
                        t2.Font = New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular)
                        t2.ForeColor = Color.Black
                        t2.CanGrow = True
                        t2.CanShrink = True
                        t2.Visible = True
                        t2.Text = Info
                        s.Controls.Add(t2)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Collects, from every filter set defined for this subreport, the filters whose key is in
        ''' the engine's SelectedSubReportFilters, as a map from filter key to SubReportFilter. The
        ''' map is empty when the subreport defines no filters.
        ''' </summary>
        Private Function GetSubReportSelectedFilters() As Hashtable
            Dim h As New Hashtable
            Dim PossibleFilters As Hashtable = m_RE.SubReportProperties.Filters
            If PossibleFilters IsNot Nothing AndAlso PossibleFilters.Count > 0 Then
                Dim SelectedFilters As Hashtable = Me.ReportEngine.SelectedSubReportFilters

                Dim e As IEnumerator = PossibleFilters.Keys.GetEnumerator
                While e.MoveNext
                    Dim hr As Hashtable = CType(PossibleFilters(e.Current), Hashtable)
                    Dim e2 As IEnumerator = hr.Keys.GetEnumerator
                    While e2.MoveNext
                        If SelectedFilters.ContainsKey(e2.Current) Then
                            h(e2.Current) = hr(e2.Current)
                        End If
                    End While
                End While
            End If
            Return h
        End Function

        ''' <summary>
        ''' Records generic-field layouts, keyed by section name, only for group headers and footers
        ''' that define at least one field in either half. SetFormatFlags, AppendGenericDataFields
        ''' and AddGenericFieldsControls all read this table.
        ''' </summary>
        Private Sub LoadGenericFieldsInfos()
            m_GenericFields.Clear()

            For i As Integer = 0 To Me.Sections.Count() - 1
                Dim [sec] As ARSections.ARSection = Me.Sections(i)
                Select Case [sec].Type
                    Case ARSections.ARSection.SectionType.GroupHeader, ARSections.ARSection.SectionType.GroupFooter
                        Dim GFInfo As ARSections.ARSection.GenericFieldsInfo = [sec].GetGenericFieldsInfo
                        If (GFInfo.LeftHalf_Fields IsNot Nothing AndAlso GFInfo.LeftHalf_Fields.Count > 0) OrElse
                            (GFInfo.RightHalf_Fields IsNot Nothing AndAlso GFInfo.RightHalf_Fields.Count > 0) Then
                            m_GenericFields(sec.Name) = GFInfo
                        End If
                End Select
            Next
        End Sub
        ''' <summary>
        ''' Adds the data fields of all generic fields that pass the prefix test to a field request,
        ''' so the binder fetches them even though no control binds them yet.
        ''' GetGenericFieldProperties sets DataField equal to FieldName, so the ContainsKey test and
        ''' the Add use the same key.
        ''' </summary>
        Private Sub AppendGenericDataFields(ByVal Columns As Hashtable, ByVal Prefix As String)
            Dim e As IEnumerator = m_GenericFields.Keys.GetEnumerator

            While e.MoveNext
                Dim GFInfo As ARSections.ARSection.GenericFieldsInfo = CType(m_GenericFields(e.Current), ARSections.ARSection.GenericFieldsInfo)
                If GFInfo.LeftHalf_Fields IsNot Nothing Then
                    For i As Integer = 0 To GFInfo.LeftHalf_Fields.Count - 1
                        Dim Field As ARSections.ARSection.GenericFieldInfo = CType(GFInfo.LeftHalf_Fields.Item(i), ARSections.ARSection.GenericFieldInfo)
                        If Not Columns.ContainsKey(Field.DataField) Then
                            If (Prefix = "" OrElse Field.DataField.Trim.StartsWith(Prefix, StringComparison.InvariantCultureIgnoreCase)) Then
                                Columns.Add(Field.FieldName, DataBinder.GetDataFieldStructure(Field.DataField))
                            End If
                        End If
                    Next
                End If
                If GFInfo.RightHalf_Fields IsNot Nothing Then
                    For i As Integer = 0 To GFInfo.RightHalf_Fields.Count - 1
                        Dim Field As ARSections.ARSection.GenericFieldInfo = CType(GFInfo.RightHalf_Fields.Item(i), ARSections.ARSection.GenericFieldInfo)
                        If Not Columns.ContainsKey(Field.DataField) Then
                            If (Prefix = "" OrElse Field.DataField.Trim.StartsWith(Prefix, StringComparison.InvariantCultureIgnoreCase)) Then
                                Columns.Add(Field.FieldName, DataBinder.GetDataFieldStructure(Field.DataField))
                            End If
                        End If
                    Next
                End If
            End While

        End Sub
        ''' <summary>
        ''' Hook that sets the geometry of the generated generic-field controls. The base uses
        ''' default positions adjusted by the section's left offsets.
        ''' </summary>
        Protected Overridable Sub OnAddGenericFieldsControls(ByVal GenericFieldsInfo As ReportBase.ARSections.ARSection. _
                    GenericFieldsInfo, ByRef fp As ReportBase.GenericFieldsPositions)
            fp.Init(Me, GenericFieldsInfo)
        End Sub
        ''' <summary>
        ''' Adds one caption box and one value box per line for the fields of one half, and returns
        ''' how many lines were used. Fields without a caption key or data field, and fields whose
        ''' value is empty, are skipped. The boxes for line n sit at the half's top plus n line
        ''' heights.
        ''' </summary>
        Private Function AddGenericFieldsControls(ByVal GenericFieldsInfo As ReportBase.ARSections.ARSection.GenericFieldsInfo,
                                                  ByVal fp As ReportBase.GenericFieldsPositions, ByVal IsLeftHalf As Boolean) As Integer
            Dim UsedLines As Integer = 0
            Dim al As ArrayList = Nothing
            If IsLeftHalf Then
                al = GenericFieldsInfo.LeftHalf_Fields
            Else
                al = GenericFieldsInfo.RightHalf_Fields
            End If

            If al IsNot Nothing Then
                For i As Integer = 0 To al.Count - 1
                    Dim Field As ReportBase.ARSections.ARSection.GenericFieldInfo = CType(al.Item(i), ReportBase.ARSections.ARSection.GenericFieldInfo)
                    If Field.CaptionKey <> "" AndAlso Field.DataField <> "" Then
                        Dim bAddControls As Boolean = False
                        Dim FixValueTextBox As String = ""

                        ' Whether a field has a value depends on its prefix. Fields without a data
                        ' prefix appear only as "[FixValue]" constants; for example, FieldName
                        ' "[FixValue]Net" shows the fixed text "Net". Master and report fields use
                        ' their data-field value, and detail fields use the value in the first
                        ' detail row.
                        Select Case DataBinder.GetDataFieldStructure(Field.DataField).Prefix
                            Case DataBinder.SQLType.All
                                If Field.FieldName.StartsWith("[FixValue]") Then
                                    FixValueTextBox = Field.FieldName.Substring(Len("[FixValue]"))
                                    bAddControls = True
                                End If
                            Case DataBinder.SQLType.Master
                                Dim SetHeader As Hashtable = m_RE.ActiveReportDataBinder.DataFields(DataBinder.SQLType.Master)
                                If SetHeader.ContainsKey(Field.DataField) Then
                                    Dim v As String = CStr(SetHeader(Field.DataField))
                                    ' The Date test reads the entry by FieldName while ContainsKey
                                    ' used DataField; for generic fields both names are the same.
                                    If TypeOf SetHeader(Field.FieldName) Is Date Then
                                        bAddControls = CDate(v).Ticks <> 0
                                    Else
                                        bAddControls = ((ValidateValue(v) IsNot Nothing AndAlso Trim(v) <> ""))
                                    End If
                                End If
                            Case DataBinder.SQLType.Detail
                                Dim Details As Table = m_RE.ActiveReportDataBinder.TableDetail
                                If Details IsNot Nothing AndAlso Details.RowCount > 0 Then
                                    Dim SetDetail As Hashtable = m_RE.ActiveReportDataBinder.DataFields(DataBinder.SQLType.Detail)
                                    If SetDetail.ContainsKey(Field.DataField) Then
                                        Dim ColIndex As Integer = CInt(SetDetail(Field.DataField))
                                        bAddControls = ((ValidateValue(Details.GetValue(0, ColIndex)) IsNot Nothing AndAlso Trim(CStr(Details.GetValue(0, ColIndex))) <> ""))
                                    End If
                                End If
                            Case DataBinder.SQLType.Report
                                Dim SetReport As Hashtable = m_RE.ActiveReportDataBinder.DataFields(DataBinder.SQLType.Report)
                                If SetReport.ContainsKey(Field.DataField) Then
                                    Dim v As String = CStr(SetReport(Field.DataField))
                                    bAddControls = ((ValidateValue(v) IsNot Nothing AndAlso Trim(v) <> ""))
                                End If
                        End Select


                        If bAddControls Then
                            ' IIf evaluates both alternatives, which is harmless here because all
                            ' of them are plain fields of fp.
                            Dim h As Single = CSng(IIf(IsLeftHalf, fp.L_Label_Height, fp.R_Label_Height))
                            Dim lb As New GrapeCity.ActiveReports.SectionReportModel.TextBox
                            lb.Name = "Label_" & (m_AddedControlIndex + 1)
                            lb.Left = CSng(IIf(IsLeftHalf, fp.L_Label_Left, fp.R_Label_Left))
                            lb.Top = CSng(IIf(IsLeftHalf, fp.L_Label_Top, fp.R_Label_Top) + UsedLines * h)
                            lb.Width = CSng(IIf(IsLeftHalf, fp.L_Label_Width, fp.R_Label_Width))
                            lb.Height = h
                            lb.Visible = True
                            ' The caption key text is put into the caption box as it is.
                            ' "[no_captionkey]" leaves the box blank while still using the line.
                            lb.Text = CStr(IIf(Field.CaptionKey <> "[no_captionkey]", Field.CaptionKey, ""))
                            lb.CanGrow = True
                            lb.CanShrink = True
                            lb.MultiLine = False
                            lb.WordWrap = False
                            GenericFieldsInfo.Section.Controls.Add(lb)

                            h = CSng(IIf(IsLeftHalf, fp.L_Field_Height, fp.R_Field_Height))
                            Dim ar As New GrapeCity.ActiveReports.SectionReportModel.TextBox
                            ar.Name = "TextBox_" & (m_AddedControlIndex + 1)
                            ' A fixed value becomes static text. Otherwise the box binds to the
                            ' field by name and uses the field's output format.
                            If FixValueTextBox = "" Then
                                ar.DataField = Field.FieldName
                            Else
                                ar.Text = FixValueTextBox
                            End If
                            ar.Left = CSng(IIf(IsLeftHalf, fp.L_Field_Left, fp.R_Field_Left))
                            ar.Top = CSng(IIf(IsLeftHalf, fp.L_Field_Top, fp.R_Field_Top) + UsedLines * h)
                            ar.Width = CSng(IIf(IsLeftHalf, fp.L_Field_Width, fp.R_Field_Width))
                            ar.Height = h
                            ar.OutputFormat = Field.FieldOutputFormat
                            ar.CanGrow = True
                            ar.CanShrink = True
                            ar.Visible = True
                            ar.MultiLine = False
                            ar.WordWrap = False
                            GenericFieldsInfo.Section.Controls.Add(ar)
                            UsedLines += 1
                            m_AddedControlIndex += 1
                        End If
                    End If
                Next
            End If
            Return UsedLines
        End Function
        ''' <summary>
        ''' For each recorded section, gets positions through the overridable hook and fills the
        ''' left and right halves. The section height becomes the larger number of lines used, but
        ''' at least two, times the caption height: 3 left lines and 1 right line at the default
        ''' 0.38 cm give 3 × 0.1496 ≈ 0.449 inch. The section is made visible even when no line was
        ''' used.
        ''' </summary>
        Private Sub AddGenericFieldsControls()
            If m_GenericFields.Count > 0 Then
                ' m_DetailFields is replaced here by the binder's full field map.
                m_DetailFields = m_RE.ActiveReportDataBinder.GetDataFields()
                Dim e As IEnumerator = m_GenericFields.Keys.GetEnumerator

                While e.MoveNext
                    Dim GFInfo As ARSections.ARSection.GenericFieldsInfo = CType(m_GenericFields(e.Current), ARSections.ARSection.GenericFieldsInfo)
                    If GFInfo.Section IsNot Nothing Then
                        If (GFInfo.LeftHalf_Fields IsNot Nothing AndAlso GFInfo.LeftHalf_Fields.Count > 0) OrElse
                           (GFInfo.RightHalf_Fields IsNot Nothing AndAlso GFInfo.RightHalf_Fields.Count > 0) Then
                            Dim fp As New GenericFieldsPositions
                            Me.OnAddGenericFieldsControls(GFInfo, fp)
                            Dim UsedLeft As Integer = AddGenericFieldsControls(GFInfo, fp, True)
                            Dim UsedRight As Integer = AddGenericFieldsControls(GFInfo, fp, False)
                            Dim UsedLines As Integer = Math.Max(UsedLeft, UsedRight)
                            UsedLines = Math.Max(UsedLines, 2)

                            GFInfo.Section.Height = UsedLines * fp.L_Label_Height
                            GFInfo.Section.Visible = True
                        End If
                    End If

                End While
            End If
        End Sub

        ''' <summary>
        ''' Hooks attached to the engine's OnBeforeShow and OnAfterShow events in the constructor.
        ''' </summary>
        Protected Overridable Sub OnBeforeShow(ByVal Report As Object)
        End Sub
        Protected Overridable Sub OnAfterShow(ByVal Report As Object)
        End Sub
        ''' <summary>
        ''' In the page header of a top-level report, narrows the REPORT_Title box to the measured
        ''' width of its text and places the REPORT_Flag and then the REPORT_Priority pictures
        ''' directly after it. Nothing changes when the title box is missing.
        ''' </summary>
        Protected Overridable Sub OnFormat(ByVal Section As ARSections.ARSection)
            Select Case Section.Name
                Case "PageHeader"
                    If m_RE.IsSubReport = False Then
                        If Section IsNot Nothing Then
                            Dim t As TextBox = CType(FindControl(CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport), "REPORT_Title"), TextBox)
                            Dim f As Picture = CType(FindControl(CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport), "REPORT_Flag"), Picture)
                            Dim p As Picture = CType(FindControl(CType(InnerActiveReport, GrapeCity.ActiveReports.SectionReport), "REPORT_Priority"), Picture)

                            If t Is Nothing Then Exit Select

                            ' A temporary form supplies a Graphics object for measuring, and the
                            ' pixel width is divided by the horizontal DPI to get inches. For
                            ' example, 192 pixels at 96 DPI give 2 inches, so with the title at
                            ' Left 1 the flag starts at 3.
                            Using wf As New OblaTec.BW2Browser.Forms.WindowsForm()
                                Using g As Graphics = wf.CreateGraphics()
                                    Dim dpiX As Single = g.DpiX

                                    Dim tSize As SizeF = g.MeasureString(CStr(t.Value), t.Font)
                                    Dim newWidth As Single = tSize.Width / dpiX
                                    t.Width = newWidth

                                    ' Adjust
                                    Dim posx As Single = t.Left + t.Width
                                    If f IsNot Nothing Then
                                        f.Left = posx
                                        posx += f.Width
                                    End If
                                    If p IsNot Nothing Then
                                        p.Left = posx
                                        posx += p.Width
                                    End If
                                End Using

                            End Using
                        End If
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Order for each section: record the current section, run subreports, convert texts and
        ''' pictures, set flags, call OnFormat, apply Tag functions, evaluate Tag expressions, and
        ''' finally reset page flags. Tag expressions come late so they can override visibility set
        ''' by the earlier steps, and they see the flags set for this section.
        ''' </summary>
        Private Sub m_AR_Format(ByVal Section As Section) Handles m_AR.Format
            Dim sec As New ARSections.ARSection(Section, Me)
            m_CurrentSection = sec
            RunSubReports(Section)
            ReplacePlaceHolders(sec)
            SetFormatFlags(Section)
            OnFormat(sec)
            DoTagFunctionItems(sec)
            EvaluateExpressions(sec)
            ResetFormatFlags(Section)

        End Sub
        ''' <summary>
        ''' Handles Tag entries of the form "VisibleIfNotEmpty(OtherControl)", separated by ';'. The
        ''' control is shown only when the named control in the same section has non-blank Text. A
        ''' missing argument or unknown control skips the entry. Other entries are left to
        ''' EvaluateExpressions, which reads the same Tag.
        ''' </summary>
        Private Sub DoTagFunctionItems(ByVal Section As ARSections.ARSection)
            For i As Integer = 0 To Section.Controls().Count() - 1
                Dim c As ARControls.ARControl = Section.Controls().Item(i)
                If c.Tag IsNot Nothing Then
                    Dim pTag As String = c.Tag.ToString()
                    If (Not String.IsNullOrEmpty(pTag)) Then
                        Dim pTags As String() = pTag.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                        For j As Integer = 0 To pTags.Length - 1
                            Dim pItems As String() = pTags(j).Split(New Char() {"("c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
                            Select Case pItems(0)
                                Case "VisibleIfNotEmpty"
                                    Dim cTarget As ARControls.ARControl
                                    Try
                                        cTarget = Section.Controls().Item(pItems(1))
                                    Catch
                                        Continue For
                                    End Try
                                    If (cTarget Is Nothing) Then
                                        Continue For
                                    End If

                                    c.Visible = Not String.IsNullOrWhiteSpace(cTarget.Text)
                            End Select
                        Next
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Sets a flag named after the section to True; such names stay True for the rest of the
        ''' run. It also maintains FIRSTPAGE and LASTPAGE for PrintFrom2Page, IgnoreLastPage and Tag
        ''' expressions. For sections with generic fields, it applies their style class to every
        ''' Label and TextBox.
        ''' </summary>
        Private Sub SetFormatFlags(ByVal Section As GrapeCity.ActiveReports.SectionReportModel.Section)
            FormatFlags(Section.Name) = True
            Select Case Section.Name
                Case "ReportHeader"
                    FormatFlags("FIRSTPAGE") = True
                Case "PageHeader"
                    ' FIRSTPAGE is created here only when no report header created it, and an
                    ' existing value is kept. With PrintFrom2Page the header is hidden while
                    ' FIRSTPAGE is True, and ResetFormatFlags clears it after the first page
                    ' footer.
                    Dim FirstPage As Boolean = False
                    If (Not FormatFlags.TryGetValue("FIRSTPAGE", FirstPage)) Then
                        FormatFlags("FIRSTPAGE") = True
                    End If
                    If m_SP IsNot Nothing AndAlso CBool(m_SP.GetAdditionalPropertyValue(Section.Name, "PrintFrom2Page")) Then
                        FormatFlags.TryGetValue("FIRSTPAGE", FirstPage)
                        Section.Visible = Not FirstPage
                    End If
                Case "PageFooter"
                    ' With IgnoreLastPage the footer is hidden once the report footer has set
                    ' LASTPAGE.
                    If m_SP IsNot Nothing AndAlso CBool(m_SP.GetAdditionalPropertyValue(Section.Name, "IgnoreLastPage")) Then
                        Dim LastPage As Boolean = False
                        FormatFlags.TryGetValue("LASTPAGE", LastPage)
                        Section.Visible = Not LastPage
                    End If
                Case "ReportFooter"
                    FormatFlags("LASTPAGE") = True
            End Select

            ' Generic Fields
            If m_GenericFields.ContainsKey(Section.Name) Then
                Dim GFInfo As ARSections.ARSection.GenericFieldsInfo = CType(m_GenericFields.Item(Section.Name), ARSections.ARSection.GenericFieldsInfo)
                Dim f As String = GFInfo.FormatStyle
                Dim e As IEnumerator = Section.Controls.GetEnumerator
                While e.MoveNext
                    Dim c As ARControl = CType(e.Current, ARControl)
                    If TypeOf c Is Label Then
                        CType(c, Label).ClassName = f
                    ElseIf TypeOf c Is TextBox Then
                        CType(c, TextBox).ClassName = f
                    End If
                End While
            End If
        End Sub
        ''' <summary>
        ''' Clears FIRSTPAGE once the first page footer has been formatted, so later page headers
        ''' see False.
        ''' </summary>
        Private Sub ResetFormatFlags(ByVal Section As Section)
            Select Case Section.Name
                Case "PageFooter"
                    Dim FirstPage As Boolean = False
                    FormatFlags.TryGetValue("FIRSTPAGE", FirstPage)
                    If FirstPage Then
                        FormatFlags("FIRSTPAGE") = False
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Runs EvaluateExpr over the whole Tag of each control whose Tag is a string. The result
        ''' is discarded, so only effects such as visibility changes and SET flags matter.
        ''' </summary>
        Private Sub EvaluateExpressions(ByVal Section As ARSections.ARSection)
            For i As Integer = 0 To Section.Controls().Count() - 1
                Dim c As ARControls.ARControl = Section.Controls()(i)
                If (TypeOf c.Tag Is String) Then
                    EvaluateExpr(c, CStr(c.Tag))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Converts picture placeholders and turns formatted text in text boxes into plain text
        ''' before formatting continues.
        ''' </summary>
        Private Sub ReplacePlaceHolders(ByVal Section As ARSections.ARSection)
            For i As Integer = 0 To Section.Controls().Count() - 1
                Dim c As ARControls.ARControl = Section.Controls()(i)
                ReplacePicture(Section, c)

                Select Case True
                    Case TypeOf c.InnerControl Is RichTextBox
                        ' With the AsText property set, the rich text box's Text is assigned back
                        ' to it.
                        If CBool(m_SP.GetAdditionalPropertyValue(c.Name, "AsText")) Then
                            Dim rt As RichTextBox = CType(c.InnerControl, RichTextBox)
                            CType(c.InnerControl, RichTextBox).Text = rt.Text
                        End If
                        If c.InnerControl.Text = "" Then
                            c.InnerControl.Text = ""
                        End If
                    Case TypeOf c.InnerControl Is TextBox
                        Dim rt As TextBox = CType(c.InnerControl, TextBox)
                        Dim text As String = rt.Text
                        If text IsNot Nothing Then
                            ' Text is tested as RTF first, then as HTML, then as the portal's own
                            ' HTML form, and only the first match is converted.
                            If TextConverter.IsRtf(text) Then
                                ' text may be rtf
                                text = TextConverter.RTFToText(text)
                            ElseIf TextConverter.IsHtml(text) Then
                                text = Nortavex.Controls.FormattedTextConverter.ConvertHtmlToPlainText(text)
                            ElseIf Tools.FormattedTextConverter.IsBw2Html(text) Then
                                text = Tools.FormattedTextConverter.Html2Text(text)
                            End If
                            rt.Text = text
                        End If
                End Select


            Next
        End Sub
        ''' <summary>
        ''' Loads the image of a Picture control from one of two sources. One is a bound field whose
        ''' value names a portal image; the other is an SQLStatement property whose first cell is
        ''' the ID of a document holding the image bytes. When a source applies but yields no image,
        ''' the picture is cleared and, unless KeepSpace is set, shrunk to zero size. Errors are
        ''' logged and any loaded bitmap is disposed.
        ''' </summary>
        Private Sub ReplacePicture(ByVal Section As ARSections.ARSection, ByVal ctrl As ARControls.ARControl)
            Dim img As Drawing.Bitmap = Nothing
            Try
                If (TypeOf ctrl.InnerControl Is Picture) Then
                    Dim DoDefaultImageAssignemnt As Boolean = False

                    Dim Pict As Picture = CType(ctrl.InnerControl, Picture)
                    If Pict.DataField <> "" AndAlso
                    m_AR.Fields.Contains(Pict.DataField) Then
                        DoDefaultImageAssignemnt = True

                        Dim ImageName As String = CStr(m_AR.Fields.Item(Pict.DataField).Value)
                        If ImageName <> "" Then
                            Try
                                ' The portal image is cloned so the control gets its own bitmap.
                                ' Lookup failures are ignored and treated as no image.
                                img = CType(m_RE.Portal.Images.GetImage(ImageName).Clone(), Bitmap)
                            Catch
                            End Try
                        End If
                    Else
                        Dim SQL As String = CStr(m_SP.GetAdditionalPropertyValue(Pict.Name, "SQLStatement"))
                        If SQL <> "" Then
                            DoDefaultImageAssignemnt = True
                            SQL = m_RE.ActiveReportDataBinder.ReplaceSQL(SQL, Nothing, False)
                            Dim sqlb As String = SQL

                            ' Each "[{Name}]" placeholder is replaced by the current value of that
                            ' report field with single quotes doubled, or by Name itself when no
                            ' such field exists. sqlb is a scanning copy that is cut past each
                            ' placeholder. For example, "code='[{Code}]'" with Code = O'Brien
                            ' becomes "code='O''Brien'".
                            Dim PosStart As Integer = sqlb.IndexOf("[{")
                            While PosStart >= 0
                                sqlb = sqlb.Substring(PosStart + 2)
                                Dim PosEnd As Integer = sqlb.IndexOf("}]")
                                Dim FieldName As String = sqlb
                                If PosEnd >= 0 Then
                                    FieldName = FieldName.Substring(0, PosEnd)
                                End If
                                Dim FieldValue As String = FieldName
                                If m_AR.Fields.Contains(FieldValue) Then
                                    FieldValue = Replace(CStr(m_AR.Fields.Item(FieldValue).Value), "'", "''")
                                End If
                                sqlb = Replace(sqlb, FieldName & "}]", "")
                                SQL = Replace(SQL, "[{" & FieldName & "}]", FieldValue)
                                PosStart = sqlb.IndexOf("[{")
                            End While


                            Dim t As Table = m_RE.Portal.GetTable(SQL)
                            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                                ' The first column of the first row must hold a numeric item ID; 0
                                ' means no image.
                                Dim idImg As Long = CType(t.GetValue(0, 0), Long)
                                If idImg <> 0 Then
                                    Dim i As OblaTec.BusinessSuite.Documents.DocumentBase = Nothing
                                    Try
                                        i = CType(m_RE.Portal.OpenItem(idImg, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing), OblaTec.BusinessSuite.Documents.DocumentBase)
                                        Dim mstr() As Byte = i.GetBytes()
                                        Using SourceStream As IO.MemoryStream = New IO.MemoryStream(mstr)
                                            Using stupImage As Bitmap = CType(Drawing.Image.FromStream(SourceStream), Bitmap)
                                                ' The decoded image is copied into a new Bitmap so
                                                ' it no longer depends on the memory stream, which
                                                ' Using closes.
                                                img = New Bitmap(stupImage)
                                            End Using
                                            SourceStream.Seek(0, IO.SeekOrigin.Begin)
                                        End Using

                                    Finally
                                        ' The document item is closed even when reading or
                                        ' decoding fails.
                                        If i IsNot Nothing Then
                                            i.Close()
                                            i = Nothing
                                        End If
                                    End Try
                                End If
                            End If
                        End If
                    End If

                    ' A loaded bitmap is kept only when it is assigned to the picture; otherwise
                    ' it is disposed.
                    If DoDefaultImageAssignemnt Then
                        If img Is Nothing Then
                            If Not CBool(m_SP.GetAdditionalPropertyValue(Pict.Name, "KeepSpace")) Then
                                Pict.Size = New Size(0, 0)
                            End If
                            Pict.ResetImage()
                        Else
                            Pict.Image = img
                        End If
                    ElseIf img IsNot Nothing Then
                        img.Dispose()
                    End If
                End If
            Catch ex As Exception
                If img IsNot Nothing Then
                    img.Dispose()
                End If
                m_RE.Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        Protected Overridable Sub OnBeforePrint(ByVal Section As ARSections.ARSection)
        End Sub
        Private Sub m_AR_BeforePrint(ByVal Section As GrapeCity.ActiveReports.SectionReportModel.Section) Handles m_AR.BeforePrint
            Dim sec As New ARSections.ARSection(Section, Me)
            For i As Integer = 0 To Section.Controls.Count - 1
                Dim c As ARControl = Section.Controls.Item(i)
                If TypeOf c Is Line Then
                    Dim l As Line = CType(c, Line)
                    If l.AnchorBottom AndAlso l.Height < l.Width Then
                        l.Y1 = CSng(Math.Max(l.Y2, l.Y1) - 1 / 1000)
                        l.Y2 = l.Y1
                    End If
                End If
            Next
            OnBeforePrint(sec)
        End Sub

        Protected Overridable Sub OnAfterPrint(ByVal Section As ARSections.ARSection)
        End Sub
        Private Sub m_AR_AfterPrint(ByVal Section As GrapeCity.ActiveReports.SectionReportModel.Section) Handles m_AR.AfterPrint
            OnAfterPrint(New ARSections.ARSection(Section, Me))
        End Sub
        ''' <summary>
        ''' Writes the current layout, including controls added at run time, to the engine's
        ''' ReportFile.
        ''' </summary>
        Public Sub SaveReportLayout()
            Using XmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(m_RE.ReportFile)
                m_AR.SaveLayout(XmlWriter)
            End Using
        End Sub
        ''' <summary>
        ''' Exports the rendered document to a file of the given type. Types not listed write
        ''' nothing.
        ''' </summary>
        Public Sub SaveAs(ByVal FileName As String, ByVal Type As ReportSaveType)
            SaveAs(FileName, Type, Nothing)
        End Sub
        ''' <summary>
        ''' initializeData is applied only to the TIFF export, as comma-separated name=value pairs.
        ''' SignedPDF exports a normal PDF and then signs the file in place, and PDFA3 sets the
        ''' exporter's Version from a numeric value before exporting.
        ''' </summary>
        Public Sub SaveAs(FileName As String, Type As ReportSaveType, initializeData As String)
            Select Case Type
                Case ReportSaveType.HTML
                    Dim exp As New GrapeCity.ActiveReports.Export.Html.Section.HtmlExport()
                    exp.Export(Me.Document.InnerDocument, FileName)
                Case ReportSaveType.PDF
                    Dim exp As New GrapeCity.ActiveReports.Export.Pdf.Section.PdfExport()
                    exp.Export(Me.Document.InnerDocument, FileName)
                Case ReportSaveType.RTF
                    Dim exp As New GrapeCity.ActiveReports.Export.Word.Section.RtfExport()
                    exp.Export(Me.Document.InnerDocument, FileName)
                Case ReportSaveType.TIF
                    Dim exp As New GrapeCity.ActiveReports.Export.Image.Tiff.Section.TiffExport()
                    ApplyInitializeDateToReportExportItem(exp, initializeData)
                    exp.Export(Me.Document.InnerDocument, FileName)
                Case ReportSaveType.TXT
                    Dim exp As New GrapeCity.ActiveReports.Export.Xml.Section.TextExport()
                    exp.Export(Me.Document.InnerDocument, FileName)
                Case ReportSaveType.XLSX
                    Dim exp As New GrapeCity.ActiveReports.Export.Excel.Section.XlsExport()
                    exp.FileFormat = GrapeCity.ActiveReports.Export.Excel.Section.FileFormat.Xlsx
                    exp.Export(Me.Document.InnerDocument, FileName)
                Case ReportSaveType.SignedPDF
                    Dim exp As New GrapeCity.ActiveReports.Export.Pdf.Section.PdfExport()
                    exp.Export(Me.Document.InnerDocument, FileName)

                    SignPDFOnFileSystem(FileName)
                Case ReportSaveType.PDFA3
                    Dim exp As New GrapeCity.ActiveReports.Export.Pdf.Section.PdfExport()
                    exp.Version = CType(16, GrapeCity.ActiveReports.Export.Pdf.Section.PdfVersion)
                    exp.Export(Me.Document.InnerDocument, FileName)
            End Select
        End Sub


        ''' <summary>
        ''' Signs through the digital signing service for the current portal user. The signed copy
        ''' is written to a temporary file with the target's name, then copied over the original.
        ''' Signing errors reach the caller. The temporary file is deleted in every case, and a
        ''' failed delete is only logged.
        ''' </summary>
        Private Sub SignPDFOnFileSystem(FileName As String)
            Dim tempPath As String = IO.Path.Combine(IO.Path.GetTempPath() + IO.Path.GetFileName(FileName))

            Try
                Dim service = Nortavex.ContainerFactory.GetItem(Of Nortavex.DigitalSignature.IDigitalSigningServiceFactory)(Nothing).GetDigitalSigningService(m_RE.Portal.User.UniqueId)
                service.SignPDF(FileName, tempPath)
                IO.File.Copy(tempPath, FileName, True)

            Catch ex As Exception
                Throw ex
            Finally
                If Not String.IsNullOrEmpty(tempPath) Then
                    Try
                        IO.File.Delete(tempPath)
                    Catch delEx As Exception
                        OblaTec.BW2Browser.Portal.CurrentInstance.Trace.Log(delEx, "Failed to delete temporary pdf file", Nothing)
                    End Try
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Sets public properties of the export object by reflection from a string like
        ''' "A=1,B=Text"; each comma-separated token is split at its first '='. Int32, String and
        ''' enum properties are supported, with enums parsed ignoring case, and unknown property
        ''' names (matched with case) are ignored. A token without a name before '=' throws
        ''' ArgumentException, and a known property of another type throws NotImplementedException.
        ''' Values cannot contain commas.
        ''' </summary>
        Private Sub ApplyInitializeDateToReportExportItem(exportItem As Object, initializeDate As String)
            If Not String.IsNullOrEmpty(initializeDate) Then
                Dim values As String() = initializeDate.Split(","c)
                For Each value As String In values
                    ' name=value
                    Dim index = value.IndexOf("="c)
                    If index <= 0 Then
                        Throw New ArgumentException("Invalid initialize data token: " & value)
                    End If

                    Dim propertyName As String = value.Substring(0, index)
                    Dim propertyValue As String = value.Substring(index + 1)

                    Dim propertyInfo = exportItem.[GetType]().GetProperty(propertyName)
                    If propertyInfo IsNot Nothing Then
                        If propertyInfo.PropertyType Is GetType(Int32) Then
                            propertyInfo.SetValue(exportItem, Int32.Parse(propertyValue), Nothing)
                        ElseIf propertyInfo.PropertyType Is GetType(String) Then
                            propertyInfo.SetValue(exportItem, propertyValue, Nothing)
                        ElseIf (propertyInfo.PropertyType.IsEnum) Then
                            propertyInfo.SetValue(exportItem, [Enum].Parse(propertyInfo.PropertyType, propertyValue, True), Nothing)
                        Else
                            Throw New NotImplementedException("Unsupported initialization data format")
                        End If
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Overridable defaults; the base offers no file name and no e-mail subject.
        ''' </summary>
        Public Overridable Function GetDefaultSaveAsFileName() As String
            Return Nothing
        End Function
        Public Overridable Function GetDefaultSendAsEmailSubject() As String
            Return Nothing
        End Function


#Region " SubClasses "

        ''' <summary>
        ''' Thin view over the inner report's document, created new by ReportBase.Document.
        ''' </summary>
        Public Class ARDocument
            Private m_RB As ReportBase
            Public Sub New(ByVal R As ReportBase)
                m_RB = R
            End Sub
            Public Sub Print(ByVal ShowPrintDialog As Boolean, ByVal ShowPrintProgessDialog As Boolean)
                GrapeCity.ActiveReports.PrintExtension.Print(m_RB.m_AR.Document, ShowPrintDialog, ShowPrintProgessDialog)
            End Sub
            ''' <summary>
            ''' Prints through the ActiveReports print extension. When the print dialog was shown
            ''' and printing went ahead, the chosen printer name is stored on the engine, so later
            ''' runs use it.
            ''' </summary>
            Public Function Print(ByVal ShowPrintDialog As Boolean, ByVal ShowPrintProgessDialog As Boolean, ByVal usePrintingThread As Boolean) As Boolean
                Dim retVal As Boolean = GrapeCity.ActiveReports.PrintExtension.Print(m_RB.m_AR.Document, ShowPrintDialog, ShowPrintProgessDialog, usePrintingThread)
                If retVal Then
                    If ShowPrintDialog Then
                        If m_RB.m_AR.Document.Printer IsNot Nothing AndAlso m_RB.m_AR.Document.Printer.PrinterSettings IsNot Nothing Then
                            m_RB.ReportEngine.PrinterName = m_RB.m_AR.Document.Printer.PrinterSettings.PrinterName
                        End If
                    End If
                End If
                Return retVal
            End Function
            Public ReadOnly Property InnerDocument() As GrapeCity.ActiveReports.Document.SectionDocument
                Get
                    Return m_RB.m_AR.Document
                End Get
            End Property
            Public ReadOnly Property ReportBase() As ReportBase
                Get
                    Return m_RB
                End Get
            End Property
        End Class

        ''' <summary>
        ''' View over one section's controls. Each indexer access wraps the underlying control in a
        ''' new ARControl.
        ''' </summary>
        Public Class ARControls
            Private m_s As Section

            Public Sub New(ByVal Section As Section)
                m_s = Section
            End Sub
            Public Function Count() As Integer
                Return m_s.Controls.Count
            End Function
            Default Public ReadOnly Property Item(ByVal Index As Integer) As ARControl
                Get
                    Return New ARControl(m_s.Controls.Item(Index))
                End Get
            End Property
            ''' <summary>
            ''' Returns the first control whose name equals Name. Returns Nothing when none matches,
            ''' and also when the enumeration throws.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal Name As String) As ARControl
                Get
                    Try
                        Dim i As IEnumerator = m_s.Controls.GetEnumerator
                        Do While i.MoveNext
                            Dim c As GrapeCity.ActiveReports.SectionReportModel.ARControl = CType(i.Current, GrapeCity.ActiveReports.SectionReportModel.ARControl)
                            If c.Name = Name Then
                                Return New ARControl(c)
                            End If
                        Loop
                    Catch ex As Exception
                    End Try
                    Return Nothing
                End Get
            End Property
            ''' <summary>
            ''' Returns wrappers for the controls the selector accepts, in collection order. If the
            ''' selector or the enumeration throws, an empty list is returned instead of a partial
            ''' one.
            ''' </summary>
            Public Function SelectControls(ByVal selector As Func(Of GrapeCity.ActiveReports.SectionReportModel.ARControl, Boolean)) As IEnumerable(Of ARControl)
                Dim result As New List(Of ARControl)()
                Try
                    For Each control As GrapeCity.ActiveReports.SectionReportModel.ARControl In m_s.Controls
                        If selector.Invoke(control) Then
                            result.Add(New ARControl(control))
                        End If
                    Next
                Catch
                    result.Clear()
                End Try

                Return result
            End Function
            ''' <summary>
            ''' Adds the wrapped ActiveReports control itself, so the wrapper and the section share
            ''' the same control.
            ''' </summary>
            Public Sub Add(ByVal Control As ARControl)
                m_s.Controls.Add(CType(Control.InnerControl, GrapeCity.ActiveReports.SectionReportModel.ARControl))
            End Sub
            Public Sub Clear()
                m_s.Controls.Clear()
            End Sub

            ''' <summary>
            ''' Wraps one ActiveReports control. Value, Text, Font, colours, alignment and ClassName
            ''' work on Label and TextBox; OutputFormat, CanGrow and CanShrink work only on TextBox.
            ''' Getters return Nothing for other types, which for value-typed properties means the
            ''' default (False, Color.Empty, Left), and setters on other types do nothing.
            ''' </summary>
            Public Class ARControl
                Private m_arc As GrapeCity.ActiveReports.SectionReportModel.ARControl
                ''' <summary>
                ''' Values are cast directly to and from GrapeCity TextAlignment, so their numbers
                ''' must follow that enum's order.
                ''' </summary>
                Public Enum ARAlignment
                    Left = 0
                    Center = 1
                    Right = 2
                    Justify = 3
                End Enum
                ''' <summary>
                ''' Creates a new control of the designer type that is not yet in any section. Types
                ''' not listed leave the wrapped control Nothing.
                ''' </summary>
                Public Sub New(ByVal Type As Designer.Designer.ReportType)
                    Select Case Type
                        Case Designer.Designer.ReportType.Barcode
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.Barcode()
                        Case Designer.Designer.ReportType.CheckBox
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.CheckBox()
                        Case Designer.Designer.ReportType.Label
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.Label()
                        Case Designer.Designer.ReportType.Line
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.Line()
                        Case Designer.Designer.ReportType.PageBreak
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.PageBreak()
                        Case Designer.Designer.ReportType.Picture
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.Picture()
                        Case Designer.Designer.ReportType.RTFBox
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.RichTextBox()
                        Case Designer.Designer.ReportType.Shape
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.Shape()
                        Case Designer.Designer.ReportType.SubReport
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.SubReport()
                        Case Designer.Designer.ReportType.TextBox
                            m_arc = New GrapeCity.ActiveReports.SectionReportModel.TextBox()
                    End Select
                End Sub
                ''' <summary>
                ''' Wraps an existing control without copying it, so changes go straight to the
                ''' layout.
                ''' </summary>
                Public Sub New(ByVal Control As GrapeCity.ActiveReports.SectionReportModel.ARControl)
                    m_arc = Control
                End Sub
                Public Property DataField() As String
                    Get
                        Return m_arc.DataField
                    End Get
                    Set(ByVal value As String)
                        m_arc.DataField = value
                    End Set
                End Property
                Public Property Left() As Single
                    Get
                        Return m_arc.Left
                    End Get
                    Set(ByVal value As Single)
                        m_arc.Left = value
                    End Set
                End Property
                Public Property Top() As Single
                    Get
                        Return m_arc.Top
                    End Get
                    Set(ByVal value As Single)
                        m_arc.Top = value
                    End Set
                End Property
                Public Property Height() As Single
                    Get
                        Return m_arc.Height
                    End Get
                    Set(ByVal value As Single)
                        m_arc.Height = value
                    End Set
                End Property
                Public Property Name() As String
                    Get
                        Return m_arc.Name
                    End Get
                    Set(ByVal value As String)
                        m_arc.Name = value
                    End Set
                End Property
                Public Property Visible() As Boolean
                    Get
                        Return m_arc.Visible
                    End Get
                    Set(ByVal value As Boolean)
                        m_arc.Visible = value
                    End Set
                End Property
                Public Property Width() As Single
                    Get
                        Return m_arc.Width
                    End Get
                    Set(ByVal value As Single)
                        m_arc.Width = value
                    End Set
                End Property
                Public Property Tag() As Object
                    Get
                        Return m_arc.Tag
                    End Get
                    Set(ByVal value As Object)
                        m_arc.Tag = value
                    End Set
                End Property
                Public Property Value() As Object
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(m_arc, Label).Value
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).Value
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As Object)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).Value = value
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).Value = value
                        End If
                    End Set
                End Property
                Public Property Text() As String
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(m_arc, Label).Text
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).Text
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As String)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).Text = value
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).Text = value
                        End If
                    End Set
                End Property
                Public Property OutputFormat() As String
                    Get
                        If TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).OutputFormat
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As String)
                        If TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).OutputFormat = value
                        End If
                    End Set
                End Property
                Public Property Alignment() As ARAlignment
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(CType(m_arc, Label).Alignment, ARAlignment)
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(CType(m_arc, TextBox).Alignment, ARAlignment)
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As ARAlignment)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).Alignment = CType(value, GrapeCity.ActiveReports.Drawing.TextAlignment)
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).Alignment = CType(value, GrapeCity.ActiveReports.Drawing.TextAlignment)
                        End If
                    End Set
                End Property
                Public Property Font() As Drawing.Font
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(m_arc, Label).Font
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).Font
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As Drawing.Font)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).Font = value
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).Font = value
                        End If
                    End Set
                End Property
                Public Property ForeColor() As Drawing.Color
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(m_arc, Label).ForeColor
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).ForeColor
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As Drawing.Color)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).ForeColor = value
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).ForeColor = value
                        End If
                    End Set
                End Property
                Public Property BackColor() As Drawing.Color
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(m_arc, Label).BackColor
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).BackColor
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As Drawing.Color)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).BackColor = value
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).BackColor = value
                        End If
                    End Set
                End Property
                Public Property CanGrow() As Boolean
                    Get
                        If TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).CanGrow
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As Boolean)
                        If TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).CanGrow = value
                        End If
                    End Set
                End Property
                Public Property CanShrink() As Boolean
                    Get
                        If TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).CanShrink
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As Boolean)
                        If TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).CanShrink = value
                        End If
                    End Set
                End Property
                Public Property ClassName() As String
                    Get
                        If TypeOf m_arc Is Label Then
                            Return CType(m_arc, Label).ClassName
                        ElseIf TypeOf m_arc Is TextBox Then
                            Return CType(m_arc, TextBox).ClassName
                        Else
                            Return Nothing
                        End If
                    End Get
                    Set(ByVal value As String)
                        If TypeOf m_arc Is Label Then
                            CType(m_arc, Label).ClassName = value
                        ElseIf TypeOf m_arc Is TextBox Then
                            CType(m_arc, TextBox).ClassName = value
                        End If
                    End Set
                End Property
                Public ReadOnly Property InnerControl() As Object
                    Get
                        Return m_arc
                    End Get
                End Property

            End Class
        End Class

        ''' <summary>
        ''' View over the inner report's sections. Each indexer access returns a new ARSection bound
        ''' to this report.
        ''' </summary>
        Public Class ARSections
            Private m_RB As ReportBase

            Public Sub New(ByVal R As ReportBase)
                m_RB = R
            End Sub
            Public Function Count() As Integer
                Return m_RB.m_AR.Sections.Count
            End Function
            Default Public ReadOnly Property Item(ByVal Index As Integer) As ARSection
                Get
                    Return New ARSection(m_RB.m_AR.Sections.Item(Index), m_RB)
                End Get
            End Property
            Default Public ReadOnly Property Item(ByVal Name As String) As ARSection
                Get
                    Return New ARSection(m_RB.m_AR.Sections.Item(Name), m_RB)
                End Get
            End Property

            ''' <summary>
            ''' Wraps one section and reaches the report's special settings for per-section options
            ''' such as PrintFrom2Page, IgnoreLastPage and the generic-field layouts.
            ''' </summary>
            Public Class ARSection
                Protected m_s As GrapeCity.ActiveReports.SectionReportModel.Section
                Protected m_RB As ReportBase

                Friend Sub New(ByVal Section As GrapeCity.ActiveReports.SectionReportModel.Section, ByVal RB As ReportBase)
                    m_s = Section
                    m_RB = RB
                End Sub
                ''' <summary>
                ''' Numbers match ActiveReports' section types, since Type casts between them.
                ''' FindControlInSection and AddControlToSection also use them as section positions.
                ''' </summary>
                Public Enum SectionType
                    ReportHeader = 0
                    PageHeader = 1
                    GroupHeader = 2
                    Detail = 3
                    GroupFooter = 4
                    PageFooter = 5
                    ReportFooter = 6
                End Enum
                Public Property BackColor() As Drawing.Color
                    Get
                        Return m_s.BackColor
                    End Get
                    Set(ByVal value As Drawing.Color)
                        m_s.BackColor = value
                    End Set
                End Property
                Public Property CanGrow() As Boolean
                    Get
                        Return m_s.CanGrow
                    End Get
                    Set(ByVal value As Boolean)
                        m_s.CanGrow = value
                    End Set
                End Property
                Public Property CanShrink() As Boolean
                    Get
                        Return m_s.CanShrink
                    End Get
                    Set(ByVal value As Boolean)
                        m_s.CanShrink = value
                    End Set
                End Property
                Public Property Height() As Single
                    Get
                        Return m_s.Height
                    End Get
                    Set(ByVal value As Single)
                        m_s.Height = value
                    End Set
                End Property
                Public Property Name() As String
                    Get
                        Return m_s.Name
                    End Get
                    Set(ByVal value As String)
                        m_s.Name = value
                    End Set
                End Property
                Public Property Visible() As Boolean
                    Get
                        Return m_s.Visible
                    End Get
                    Set(ByVal value As Boolean)
                        m_s.Visible = value
                    End Set
                End Property
                Public ReadOnly Property Type() As SectionType
                    Get
                        Return CType(m_s.Type, SectionType)
                    End Get
                End Property
                Public ReadOnly Property InnerSection() As Object
                    Get
                        Return m_s
                    End Get
                End Property
                ''' <summary>
                ''' Stored as an additional property. The setter writes only for page headers and
                ''' page footers and ignores other section kinds; SetFormatFlags reads the value for
                ''' page headers.
                ''' </summary>
                Public Property PrintFrom2Page As Boolean
                    Get
                        Return CBool(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "PrintFrom2Page"))
                    End Get
                    Set(value As Boolean)
                        Select Case m_s.Type
                            Case GrapeCity.ActiveReports.Document.Section.SectionType.PageHeader
                                m_RB.m_SP.SetAdditionalPropertyValue(Designer.Designer.ReportType.PageHeader, m_s.Name, "PrintFrom2Page", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, value)
                            Case GrapeCity.ActiveReports.Document.Section.SectionType.PageFooter
                                m_RB.m_SP.SetAdditionalPropertyValue(Designer.Designer.ReportType.PageFooter, m_s.Name, "PrintFrom2Page", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, value)
                        End Select
                    End Set
                End Property

                ''' <summary>
                ''' Only page footers store this setting. SetFormatFlags hides such a footer once
                ''' LASTPAGE is set.
                ''' </summary>
                Public Property IgnoreLastPage As Boolean
                    Get
                        Return CBool(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "IgnoreLastPage"))
                    End Get
                    Set(value As Boolean)
                        Select Case m_s.Type
                            Case GrapeCity.ActiveReports.Document.Section.SectionType.PageFooter
                                m_RB.m_SP.SetAdditionalPropertyValue(Designer.Designer.ReportType.PageFooter, m_s.Name, "IgnoreLastPage", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, value)
                        End Select
                    End Set
                End Property
                ''' <summary>
                ''' Only group headers have a data field. The getter returns Nothing for other
                ''' kinds, while the setter casts to GroupHeader and so requires a group header.
                ''' </summary>
                Public Property DataField() As String
                    Get
                        Select Case m_s.Type
                            Case GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader
                                Return CType(m_s, GrapeCity.ActiveReports.SectionReportModel.GroupHeader).DataField
                            Case Else
                                Return Nothing
                        End Select
                    End Get
                    Set(ByVal value As String)
                        CType(m_s, GrapeCity.ActiveReports.SectionReportModel.GroupHeader).DataField = value
                    End Set
                End Property
                ''' <summary>
                ''' Returns a new wrapper over this section's live controls on each call.
                ''' </summary>
                Public Function Controls() As ARControls
                    Return New ARControls(m_s)
                End Function

                ''' <summary>
                ''' Generic-field layout of one group section: the style class, optional left
                ''' offsets in centimetres, the field XML of each half, and the parsed fields
                ''' (Nothing for a half without XML).
                ''' </summary>
                Public Structure GenericFieldsInfo
                    Friend Section As GrapeCity.ActiveReports.SectionReportModel.Section
                    Friend FormatStyle As String
                    Friend LeftHalf_Left As Single
                    Friend LeftHalf_XML As String
                    Friend LeftHalf_Fields As ArrayList
                    Friend Righthalf_Left As Single
                    Friend RightHalf_XML As String
                    Friend RightHalf_Fields As ArrayList
                End Structure
                ''' <summary>
                ''' One generic field. DataField is the name requested from the binder and equals
                ''' FieldName as parsed here.
                ''' </summary>
                Friend Structure GenericFieldInfo
                    Friend CaptionKey As String
                    Friend DataField As String
                    Friend FieldName As String
                    Friend FieldTranslation As String
                    Friend FieldTranslationFormat As String
                    Friend FieldOutputFormat As String
                End Structure


                ''' <summary>
                ''' Style class used when a section sets no GenFieldsFormatStyle.
                ''' </summary>
                Public Shared DefaultGenericFieldFormatStyle As Object = "Standard"
                ''' <summary>
                ''' Reads the layout of a group header or footer from the GenFieldsFormatStyle,
                ''' GenFieldsLHalf and GenFieldsRHalf additional properties. For any other section
                ''' kind the function ends without a Return and yields an empty structure whose
                ''' Section and lists are Nothing.
                ''' </summary>
                Public Function GetGenericFieldsInfo() As GenericFieldsInfo
                    Dim gfi As New GenericFieldsInfo
                    Select Case m_s.Type
                        Case GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader, GrapeCity.ActiveReports.Document.Section.SectionType.GroupFooter
                            gfi.Section = m_s
                            gfi.FormatStyle = CStr(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "GenFieldsFormatStyle"))
                            If gfi.FormatStyle = "" Then
                                gfi.FormatStyle = CStr(DefaultGenericFieldFormatStyle)
                            End If
                            Dim xml As String = CStr(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "GenFieldsLHalfXML"))
                            If xml <> "" Then
                                gfi.LeftHalf_Left = CSng(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "GenFieldsLHalfLeft"))
                                gfi.LeftHalf_XML = xml
                                gfi.LeftHalf_Fields = Me.GetGenericFieldProperties(gfi.LeftHalf_XML, "LeftFieldsCollection")

                            End If
                            Dim xmlRight As String = CStr(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "GenFieldsRHalfXML"))
                            If xmlRight <> "" Then
                                gfi.Righthalf_Left = CSng(m_RB.m_SP.GetAdditionalPropertyValue(m_s.Name, "GenFieldsRHalfLeft"))
                                gfi.RightHalf_XML = xmlRight
                                gfi.RightHalf_Fields = Me.GetGenericFieldProperties(gfi.RightHalf_XML, "RightFieldsCollection")
                            End If
                            Return gfi
                    End Select

                End Function

                ''' <summary>
                ''' Parses the children of the given start element; each child element yields one
                ''' field from its CaptionKey, FieldName and OutputFormat elements, in document
                ''' order. Non-element nodes are skipped. An empty XML string or a missing start
                ''' element gives an empty list.
                ''' </summary>
                Private Function GetGenericFieldProperties(ByVal XML As String, ByVal XMLStartTag As String) As ArrayList
                    Dim al As New ArrayList

                    If XML <> "" Then
                        Dim xmlf As New XMLFile(XML)
                        Dim xe As Xml.XmlElement = xmlf.GetElement(XMLStartTag)
                        If xe IsNot Nothing Then
                            For i As Integer = 0 To xe.ChildNodes.Count - 1
                                Dim f As Xml.XmlNode = xe.ChildNodes(i)
                                If TypeOf f Is Xml.XmlElement Then
                                    Dim fe As Xml.XmlElement = CType(f, Xml.XmlElement)

                                    Dim gfi As New GenericFieldInfo
                                    gfi.CaptionKey = xmlf.GetString(xmlf.GetElement("CaptionKey", fe))
                                    gfi.FieldName = xmlf.GetString(xmlf.GetElement("FieldName", fe))
                                    gfi.FieldTranslation = ""
                                    gfi.FieldTranslationFormat = ""
                                    gfi.FieldOutputFormat = xmlf.GetString(xmlf.GetElement("OutputFormat", fe))
                                    ' FieldTranslation is always "" at this point, so DataField is
                                    ' set to FieldName.
                                    If gfi.FieldTranslation = "" Then
                                        gfi.DataField = gfi.FieldName
                                    Else
                                        gfi.DataField = gfi.FieldTranslation & ";" & gfi.FieldTranslationFormat
                                    End If
                                    al.Add(gfi)
                                End If
                            Next
                        End If
                    End If
                    Return al
                End Function
            End Class

        End Class
        ''' <summary>
        ''' State kept for one subreport control. It holds the definition from additional properties
        ''' (GUID, caption and option keys, filters, link restriction), the user's Checked choice,
        ''' an optional forced ShowSubreport, and the child engine of the latest run, which
        ''' DisposeSubReports releases.
        ''' </summary>
        Friend Class SubReportInfos
            Public Name As String = ""
            Public CaptionKey As String = ""
            Public OptionKey As String = ""
            Friend RE As ReportEngine = Nothing
            Friend ReportGUID As String = ""
            Friend SectionName As String = ""
            Friend FiltersXML As String = ""
            Friend SecurityGroupGUID As String = ""
            Friend HideEmptyReport As Boolean = False
            Friend SubQueryRestriction As String = ""
            Public Checked As Boolean = True
            Public ShowSubreport As Boolean?

            ''' <summary>
            ''' Parses FiltersXML into ExistingFilters, a map from filter-set name to a map of
            ''' "FI_"-keyed SubReportFilter entries; entries already present under a key are kept.
            ''' The set name is "CustomFilter:" plus the first attribute of FilterCollection, or
            ''' "CustomFilter:SubReportFilter". Empty XML returns ExistingFilters unchanged,
            ''' possibly Nothing. After an exception, which is logged, the function yields Nothing.
            ''' </summary>
            Friend Shared Function GetFilters(ByVal RE As ReportEngine, ByVal FiltersXML As String, Optional ByVal ExistingFilters As Hashtable = Nothing) As Hashtable
                Try
                    If FiltersXML = "" Then
                        Return ExistingFilters
                    End If

                    If ExistingFilters Is Nothing Then
                        ExistingFilters = New Hashtable
                    End If

                    Dim XML As New XMLFile(FiltersXML)
                    Dim xe As Xml.XmlElement = XML.GetElement("FilterCollection")

                    If xe IsNot Nothing Then
                        Dim sFilterName As String = ""
                        If xe.Attributes.Count > 0 Then
                            sFilterName = xe.Attributes.Item(0).InnerText
                            If sFilterName <> "" Then
                                sFilterName = "CustomFilter:" & sFilterName
                            End If
                        End If
                        If sFilterName = "" Then
                            sFilterName = "CustomFilter:SubReportFilter"
                        End If

                        Dim htf As Hashtable = CType(ExistingFilters.Item(sFilterName), Hashtable)
                        If htf Is Nothing Then
                            htf = New Hashtable
                        End If
                        For i As Integer = 0 To xe.ChildNodes.Count - 1
                            Dim f As Xml.XmlNode = xe.ChildNodes(i)
                            If TypeOf f Is Xml.XmlElement Then
                                Dim fe As Xml.XmlElement = CType(f, Xml.XmlElement)
                                Dim selectSql As String = ""
                                Dim expandSqlElement As Xml.XmlElement = XML.GetElement("ExpandSQL", fe)
                                If expandSqlElement IsNot Nothing Then
                                    selectSql = XML.GetString(expandSqlElement)
                                End If
                                ' Without ExpandSQL an element is one filter keyed by "FI_" plus
                                ' its caption key. With ExpandSQL each row of the query result
                                ' becomes a filter keyed by "FI_" plus the value in its key
                                ' column.
                                If selectSql = "" Then
                                    ' Single Item
                                    Dim CaptionKey As String = XML.GetString(XML.GetElement("CaptionKey", fe))
                                    If Not htf.ContainsKey("FI_" & CaptionKey) Then
                                        Dim rf As New ReportBase.SubReportFilter
                                        rf.Key = "FI_" & CaptionKey
                                        rf.CaptionKey = CaptionKey
                                        rf.OptionKey = XML.GetString(XML.GetElement("OptionKey", fe))
                                        rf.MultiSelect = CBool(XML.GetString(XML.GetElement("MultiSelect", fe)))
                                        Dim RestrictAEl As Xml.XmlElement = XML.GetElement("RestrictAlways", fe)
                                        If RestrictAEl IsNot Nothing Then
                                            rf.RestrictAlways = XML.GetBoolean(RestrictAEl)
                                        End If
                                        Dim CombineAsORe As Xml.XmlElement = XML.GetElement("CombineAsOR", fe)
                                        If CombineAsORe IsNot Nothing Then
                                            rf.CombineAsOR = XML.GetBoolean(CombineAsORe)
                                        End If
                                        rf.SQLRestriction = XML.GetString(XML.GetElement("SQL", fe))
                                        htf.Add("FI_" & CaptionKey, rf)
                                    End If
                                Else
                                    ' Multi Item
                                    Dim SubTable As Tools.Table = RE.Portal.GetTable(RE.BusinessItem.ReplaceSQL(selectSql))
                                    If SubTable IsNot Nothing Then
                                        Dim KeyColumn As String = XML.GetString(XML.GetElement("KeyColumn", fe))
                                        Dim CaptionColumn As String = XML.GetString(XML.GetElement("CaptionColumn", fe))
                                        Dim SqlRestriction As String = XML.GetString(XML.GetElement("SQLRestriction", fe))
                                        Dim RestrictAlways As Boolean = XML.GetBoolean(XML.GetElement("RestrictAlways", fe))
                                        Dim MultiSelect As Boolean = XML.GetBoolean(XML.GetElement("MultiSelect", fe))
                                        Dim CombineAsOR As Boolean = XML.GetBoolean(XML.GetElement("CombineAsOR", fe))
                                        ' For example, CaptionColumn "Name_[{CurrentLanguage}]"
                                        ' becomes "Name_" followed by the user's current language,
                                        ' with the placeholder matched ignoring case.
                                        CaptionColumn = Replace(CaptionColumn, "[{CurrentLanguage}]", RE.Portal.User.CurrentLanguage, , , CompareMethod.Text)
                                        For i2 As Integer = 0 To SubTable.RowCount - 1
                                            Dim Key As String = CStr(SubTable.GetValue(i2, KeyColumn))
                                            Dim FilterKey As String = "FI_" & Key
                                            If Not htf.ContainsKey(FilterKey) Then
                                                Dim rf As New ReportBase.SubReportFilter
                                                rf.Key = FilterKey
                                                rf.CaptionKey = CStr(SubTable.GetValue(i2, CaptionColumn))
                                                ' For example, SQLRestriction "Code='[{KeyValue}]'"
                                                ' with key O'Neil becomes "Code='O''Neil'".
                                                rf.SQLRestriction = Replace(SqlRestriction, "[{KeyValue}]", Replace(Key, "'", "''"), , , CompareMethod.Text)
                                                rf.RestrictAlways = RestrictAlways
                                                rf.MultiSelect = MultiSelect
                                                rf.CombineAsOR = CombineAsOR
                                                htf.Add(FilterKey, rf)
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                        Next

                        ' A filter set without any filters is not stored.
                        If htf.Count > 0 Then
                            ExistingFilters.Item(sFilterName) = htf
                        End If
                    End If
                    Return ExistingFilters
                Catch ex As Exception
                    RE.Portal.Trace.Log(ex, RE.BusinessItem)
                End Try
            End Function
        End Class
        ''' <summary>
        ''' One selectable subreport filter: its key, captions, selection and combination options,
        ''' and the SQL restriction it contributes.
        ''' </summary>
        Friend Class SubReportFilter
            Friend Key As String = ""
            Friend SelectedMenuItem As Tools.MenuItem = Nothing
            Friend CaptionKey As String = ""
            Friend OptionKey As String = ""
            Friend MultiSelect As Boolean = False
            Friend RestrictAlways As Boolean = False
            Friend Selected As Boolean = False
            Friend CombineAsOR As Boolean = False
            Friend SQLRestriction As String = ""
            Public Sub Dispose()
                On Error Resume Next
                SelectedMenuItem = Nothing
            End Sub
        End Class

        ''' <summary>
        ''' Positions and sizes, in inches, of the caption and value boxes in the left and right
        ''' halves of a generic-field block.
        ''' </summary>
        Protected Class GenericFieldsPositions
            Friend L_Label_Left As Single
            Friend L_Label_Top As Single
            Friend L_Label_Width As Single
            Friend L_Label_Height As Single
            Friend L_Field_Left As Single
            Friend L_Field_Top As Single
            Friend L_Field_Width As Single
            Friend L_Field_Height As Single

            Friend R_Label_Left As Single
            Friend R_Label_Top As Single
            Friend R_Label_Width As Single
            Friend R_Label_Height As Single
            Friend R_Field_Left As Single
            Friend R_Field_Top As Single
            Friend R_Field_Width As Single
            Friend R_Field_Height As Single

            ' Size is total size including half width gap
            Public Sub Init(ByVal Report As ReportBase, Optional ByVal Left As Double = 0, Optional ByVal Top As Double = 0.05,
                            Optional ByVal LabelFieldWidth As Double = 2.4, Optional ByVal HalfWidth As Double = 7.6, Optional ByVal Height As Double = 0.38,
                            Optional ByVal DistanceBetweenLabelFieldAndDataField As Double = 0.2,
                            Optional ByVal DistanceBetweenLeftHalfAndRightHalf As Double = 1.4)

                ' Defaults in centimetres, converted to inches. The left caption spans 0 to 2.4,
                ' and the left value starts at 2.6 (caption plus 0.2 gap) with width 7.6 − 2.4 =
                ' 5.2. The right caption starts at 2.6 + 5.2 + 1.4 = 9.2 and the right value at
                ' 9.2 + 2.4 + 0.2 = 11.8. All boxes share the 0.05 top and the 0.38 height.
                L_Label_Left = Report.CmToInch(CSng(Left))
                L_Label_Top = Report.CmToInch(CSng(Top))
                L_Label_Width = Report.CmToInch(CSng(LabelFieldWidth))
                L_Label_Height = Report.CmToInch(CSng(Height))

                L_Field_Left = L_Label_Left + L_Label_Width + Report.CmToInch(CSng(DistanceBetweenLabelFieldAndDataField))
                L_Field_Top = L_Label_Top
                L_Field_Width = Report.CmToInch(CSng(HalfWidth)) - L_Label_Width
                L_Field_Height = L_Label_Height


                R_Label_Left = L_Field_Left + L_Field_Width + Report.CmToInch(CSng(DistanceBetweenLeftHalfAndRightHalf))
                R_Label_Top = L_Label_Top
                R_Label_Width = L_Label_Width
                R_Label_Height = L_Label_Height
                R_Field_Left = R_Label_Left + R_Label_Width + Report.CmToInch(CSng(DistanceBetweenLabelFieldAndDataField))
                R_Field_Top = L_Label_Top
                Dim RHalfWidth As Single = Report.CmToInch(CSng(HalfWidth)) - R_Label_Width
                ' RHalfWidth cancels out, so the right value box ends at PrintWidth. For example,
                ' a PrintWidth of 7.5 inch and a right value left of 11.8 cm (about 4.646 inch)
                ' give a width of about 2.854 inch.
                R_Field_Width = RHalfWidth + (Report.PrintWidth - (R_Field_Left + RHalfWidth))
                R_Field_Height = L_Label_Height
            End Sub

            ''' <summary>
            ''' Applies the section's own left offsets on top of the defaults, for group headers and
            ''' footers only; offsets are in centimetres and 0 keeps the default. Moving a half's
            ''' caption keeps that half's value box ending where it did, and moving the right half
            ''' also widens the left value box by the same amount. For example, a right offset of 10
            ''' cm instead of 9.2 cm shifts the right half 0.8 cm (about 0.315 inch) and widens the
            ''' left value box by that much.
            ''' </summary>
            Friend Sub Init(ByVal RE As ReportBase, ByVal GenericFieldsInfo As ARSections.ARSection. _
                    GenericFieldsInfo)
                Init(RE)

                Select Case GenericFieldsInfo.Section.Type
                    Case GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader, GrapeCity.ActiveReports.Document.Section.SectionType.GroupFooter
                        Dim L_Left As Single = RE.CmToInch(GenericFieldsInfo.LeftHalf_Left)
                        If L_Left <> 0 Then
                            Dim delta As Single = L_Left - L_Label_Left
                            L_Label_Left = L_Left
                            L_Field_Left += delta
                            L_Field_Width -= delta
                        End If
                        Dim R_Left As Single = RE.CmToInch(GenericFieldsInfo.Righthalf_Left)
                        If R_Left <> 0 Then
                            Dim delta As Single = R_Left - R_Label_Left
                            R_Label_Left = R_Left
                            R_Field_Left += delta
                            R_Field_Width -= delta
                            L_Field_Width += delta
                        End If
                End Select
            End Sub
        End Class

#End Region

    End Class
End Namespace
