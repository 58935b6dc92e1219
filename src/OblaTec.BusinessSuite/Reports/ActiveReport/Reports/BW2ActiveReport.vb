' Wraps an ActiveReports section report whose layout is loaded from the XML file named by the
' report engine, then binds the report, page, detail and fifteen group header and footer sections
' so their Format, BeforePrint and AfterPrint events reach shared handlers. Each section event is
' forwarded with the section's name to OnFormat, OnBeforePrint or OnAfterPrint, which do this
' report's own work and then raise a matching public event carrying the section. Formatting adds a
' bookmark to group headers built from string field values and replaces unbound control texts with
' captions looked up through the engine, caching each lookup for the life of the report. At every
' page start the page header and footer controls are refreshed from the current field values. The
' constructor performs the layout load and section binding, so events are routed only once
' construction has succeeded.
Imports System.Xml
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Reports
Friend Class BW2ActiveReport
    Inherits SectionReport

    ''' <summary>
    ''' Engine that supplies the layout file path, caption lookups, the business item, tracing and
    ''' the subreport flag; it is set in the constructor before InitializeReport reads it.
    ''' </summary>
    Private m_RE As ReportEngine

    ''' <summary>
    ''' Cache from caption key to translated text, filled by Translate; it lives as long as this
    ''' report instance, so each distinct non-empty key reaches the engine at most once.
    ''' </summary>
    Private m_Translations As Hashtable = New Hashtable
    ''' <summary>
    ''' Not assigned anywhere in this class, so it stays Nothing unless other code in the assembly
    ''' sets it.
    ''' </summary>
    Friend m_AdditionalProperties As Hashtable

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to these sections; each field is filled by
    ''' section name in InitializeReport after the layout is loaded.
    ''' </summary>
    Private WithEvents ReportHeader As GrapeCity.ActiveReports.SectionReportModel.ReportHeader
    Private WithEvents PageHeader As GrapeCity.ActiveReports.SectionReportModel.PageHeader

    ''' <summary>
    ''' Fifteen group header levels; GetBookmark relies on their names following the form
    ''' GroupHeader plus a number to find the enclosing levels.
    ''' </summary>
    Private WithEvents GroupHeader1 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader2 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader3 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader4 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader5 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader6 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader7 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader8 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader9 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader10 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader11 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader12 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader13 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader14 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
    Private WithEvents GroupHeader15 As GrapeCity.ActiveReports.SectionReportModel.GroupHeader

    Private WithEvents Detail As GrapeCity.ActiveReports.SectionReportModel.Detail

    ''' <summary>
    ''' Group footers take part in event forwarding and caption translation, but no bookmark is ever
    ''' built for them.
    ''' </summary>
    Private WithEvents GroupFooter1 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter2 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter3 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter4 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter5 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter6 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter7 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter8 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter9 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter10 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter11 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter12 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter13 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter14 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter
    Private WithEvents GroupFooter15 As GrapeCity.ActiveReports.SectionReportModel.GroupFooter

    Private WithEvents PageFooter As GrapeCity.ActiveReports.SectionReportModel.PageFooter
    Private WithEvents ReportFooter As GrapeCity.ActiveReports.SectionReportModel.ReportFooter

    ''' <summary>
    ''' Construction loads the layout and binds the sections at once, so a missing or unreadable
    ''' layout file surfaces as a ReportException thrown from New.
    ''' </summary>
    Public Sub New(R As ReportEngine)

        m_RE = R
        InitializeReport()
    End Sub

    ''' <summary>
    ''' Loads the layout, then looks up each named section and assigns it to its WithEvents field.
    ''' Any failure while loading is logged and rethrown as a ReportException, so section binding
    ''' never runs when the layout did not load.
    ''' </summary>
    Protected Overridable Sub InitializeReport()
        Try
            ' The Using block disposes the reader before the Catch below runs, so the file is
            ' released even when LoadLayout throws.
            Using reader As XmlReader = XmlReader.Create(m_RE.ReportFile)
                LoadLayout(reader)
            End Using
        Catch Ex As System.Exception
            ' The caption template has its [{FileName}] placeholder replaced with the file path;
            ' for example a template 'Cannot load [{FileName}]' with the file 'Sales.rpx' becomes
            ' 'Cannot load Sales.rpx'. Replace compares case-sensitively by default, so the
            ' placeholder must match exactly.
            Dim Msg As String = Replace(m_RE.BusinessItem.GetCaptionByKey("BW2CouldNotLoadReport"), "[{FileName}]", m_RE.ReportFile)
            ' The full exception goes to the trace log, while the thrown ReportException carries
            ' only the message text, appended after a line break.
            m_RE.Portal.Trace.Log(Ex, m_RE.BusinessItem)
            Throw New ReportException(Msg & vbCrLf & Ex.Message)
        End Try

        ' Assigning each WithEvents field attaches the matching Handles-clause handlers, so
        ' section events are forwarded only from this point on. The names used here must match the
        ' section names in the loaded layout.
        ReportHeader = CType(Sections.Item("ReportHeader"), SectionReportModel.ReportHeader)
        PageHeader = CType(Sections.Item("PageHeader"), SectionReportModel.PageHeader)
        GroupHeader1 = CType(Sections.Item("GroupHeader1"), SectionReportModel.GroupHeader)
        GroupHeader2 = CType(Sections.Item("GroupHeader2"), SectionReportModel.GroupHeader)
        GroupHeader3 = CType(Sections.Item("GroupHeader3"), SectionReportModel.GroupHeader)
        GroupHeader4 = CType(Sections.Item("GroupHeader4"), SectionReportModel.GroupHeader)
        GroupHeader5 = CType(Sections.Item("GroupHeader5"), SectionReportModel.GroupHeader)
        GroupHeader6 = CType(Sections.Item("GroupHeader6"), SectionReportModel.GroupHeader)
        GroupHeader7 = CType(Sections.Item("GroupHeader7"), SectionReportModel.GroupHeader)
        GroupHeader8 = CType(Sections.Item("GroupHeader8"), SectionReportModel.GroupHeader)
        GroupHeader9 = CType(Sections.Item("GroupHeader9"), SectionReportModel.GroupHeader)
        GroupHeader10 = CType(Sections.Item("GroupHeader10"), SectionReportModel.GroupHeader)
        GroupHeader11 = CType(Sections.Item("GroupHeader11"), SectionReportModel.GroupHeader)
        GroupHeader12 = CType(Sections.Item("GroupHeader12"), SectionReportModel.GroupHeader)
        GroupHeader13 = CType(Sections.Item("GroupHeader13"), SectionReportModel.GroupHeader)
        GroupHeader14 = CType(Sections.Item("GroupHeader14"), SectionReportModel.GroupHeader)
        GroupHeader15 = CType(Sections.Item("GroupHeader15"), SectionReportModel.GroupHeader)
        Detail = CType(Sections.Item("Detail"), SectionReportModel.Detail)
        GroupFooter1 = CType(Sections.Item("GroupFooter1"), SectionReportModel.GroupFooter)
        GroupFooter2 = CType(Sections.Item("GroupFooter2"), SectionReportModel.GroupFooter)
        GroupFooter3 = CType(Sections.Item("GroupFooter3"), SectionReportModel.GroupFooter)
        GroupFooter4 = CType(Sections.Item("GroupFooter4"), SectionReportModel.GroupFooter)
        GroupFooter5 = CType(Sections.Item("GroupFooter5"), SectionReportModel.GroupFooter)
        GroupFooter6 = CType(Sections.Item("GroupFooter6"), SectionReportModel.GroupFooter)
        GroupFooter7 = CType(Sections.Item("GroupFooter7"), SectionReportModel.GroupFooter)
        GroupFooter8 = CType(Sections.Item("GroupFooter8"), SectionReportModel.GroupFooter)
        GroupFooter9 = CType(Sections.Item("GroupFooter9"), SectionReportModel.GroupFooter)
        GroupFooter10 = CType(Sections.Item("GroupFooter10"), SectionReportModel.GroupFooter)
        GroupFooter11 = CType(Sections.Item("GroupFooter11"), SectionReportModel.GroupFooter)
        GroupFooter12 = CType(Sections.Item("GroupFooter12"), SectionReportModel.GroupFooter)
        GroupFooter13 = CType(Sections.Item("GroupFooter13"), SectionReportModel.GroupFooter)
        GroupFooter14 = CType(Sections.Item("GroupFooter14"), SectionReportModel.GroupFooter)
        GroupFooter15 = CType(Sections.Item("GroupFooter15"), SectionReportModel.GroupFooter)
        PageFooter = CType(Sections.Item("PageFooter"), SectionReportModel.PageFooter)
        ReportFooter = CType(Sections.Item("ReportFooter"), SectionReportModel.ReportFooter)

    End Sub

    ''' <summary>
    ''' Runs at the start of each page and pushes the current field values into the bound controls
    ''' of the page header and footer, so those sections show the values current when the page
    ''' begins.
    ''' </summary>
    Private Sub BW2ActiveReport_PageStart(sender As Object, e As EventArgs) Handles Me.PageStart
        ResetSectionData("PageHeader")
        ResetSectionData("PageFooter")
    End Sub

    ''' <summary>
    ''' Returns the caption for a key, consulting the per-report cache first. Example: the first
    ''' call with 'Total' asks the engine and stores its answer; a second call with 'Total' returns
    ''' the stored answer without a lookup. Keys are compared by the Hashtable's default comparer,
    ''' so 'Total' and 'total' are cached separately.
    ''' </summary>
    Private Function Translate(Text As String) As String
        ' In Visual Basic Nothing also compares equal to an empty string, so both short-circuit to
        ' an empty result and are never looked up or cached.
        If Text = "" Then Return ""

        ' Checking ContainsKey first keeps Add from being called twice for one key, which would
        ' throw.
        If m_Translations.ContainsKey(Text) Then
            Return CType(m_Translations.Item(Text), String)
        Else
            Dim Translated As String = m_RE.GetCaptionByKey(Text)
            m_Translations.Add(Text, Translated)
            Return Translated
        End If
    End Function

    ''' <summary>
    ''' Treats the design-time text of every unbound control as a caption key. The key is moved into
    ''' DataField and the control shows the translation; because DataField is then non-empty, the
    ''' same control is skipped on every later Format of the section, so each control is translated
    ''' once per report instance. Controls of other types keep an empty DataField and are passed
    ''' over each time.
    ''' </summary>
    Private Sub TranslateCaptionKeys(Section As Section)

        For I As Integer = 0 To Section.Controls.Count - 1
            Dim Control As ARControl = Section.Controls(I)
            If Control.DataField Is Nothing OrElse Control.DataField = "" Then
                If TypeOf Control Is Label Then
                    ' DataField is set before Text is overwritten so the original key survives;
                    ' swapping the two lines would store the translated text as the key.
                    DirectCast(Control, Label).DataField = DirectCast(Control, Label).Text
                    DirectCast(Control, Label).Text = Translate(DirectCast(Control, Label).Text)
                ElseIf TypeOf Control Is TextBox Then
                    DirectCast(Control, TextBox).DataField = DirectCast(Control, TextBox).Text
                    DirectCast(Control, TextBox).Text = Translate(DirectCast(Control, TextBox).Text)
                ElseIf TypeOf Control Is CheckBox Then
                    DirectCast(Control, CheckBox).DataField = DirectCast(Control, CheckBox).Text
                    DirectCast(Control, CheckBox).Text = Translate(DirectCast(Control, CheckBox).Text)
                ElseIf TypeOf Control Is Barcode Then
                    DirectCast(Control, Barcode).DataField = DirectCast(Control, Barcode).Text
                    DirectCast(Control, Barcode).Text = Translate(DirectCast(Control, Barcode).Text)
                ElseIf TypeOf Control Is RichTextBox Then
                    ' For rich text the carriage returns are stripped before the lookup, so a text
                    ' 'A' CR LF 'B' is looked up as 'A' LF 'B', and the translation is assigned to
                    ' the RTF property rather than to Text.
                    DirectCast(Control, RichTextBox).DataField = DirectCast(Control, RichTextBox).Text
                    DirectCast(Control, RichTextBox).RTF = Translate(Replace(DirectCast(Control, RichTextBox).Text, vbCr, ""))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies current field values into the TextBox and Label controls of the named section. Only
    ''' controls bound to a field that exists in Fields are touched; the Is Nothing check guards
    ''' against the lookup yielding no section.
    ''' </summary>
    Private Sub ResetSectionData(SectionName As String)
        Dim Section As Section = Me.Sections.Item(SectionName)

        If Not Section Is Nothing Then
            For Each Control As ARControl In Section.Controls

                If Not (Control.DataField Is Nothing OrElse Control.DataField = "") Then
                    ' Bindings whose name contains 'Detail' in any letter case are left alone.
                    ' InStr returns 0 when the text is absent, so 'CustomerName' gives 0 and is
                    ' refreshed, while 'OrderDetailSum' gives 6 and is skipped.
                    If InStr(Control.DataField, "Detail", CompareMethod.Text) <= 0 Then
                        If Fields.Contains(Control.DataField) Then
                            If TypeOf Control Is TextBox Then
                                Dim Text As String = CType(Fields.Item(Control.DataField).Value, String)

                                With DirectCast(Control, TextBox)
                                    ' Assigning only on a difference leaves unchanged controls
                                    ' untouched.
                                    If Not .Text = Text Then .Text = Text
                                End With
                            ElseIf TypeOf Control Is Label Then
                                Dim Text As String = CType(Fields.Item(Control.DataField).Value, String)

                                With DirectCast(Control, Label)
                                    If Not .Text = Text Then .Text = Text
                                End With
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the bookmark text for a group header. In a subreport only the TitleInfo text box
    ''' counts; otherwise the text is the joined bookmarks of the lower-numbered group headers
    ''' followed by the string values of this section's bound fields. Returns an empty string when
    ''' the section is Nothing or nothing applies, and OnFormat then adds no bookmark.
    ''' </summary>
    Private Function GetBookmark(Section As Section) As String
        Dim Result As String = ""

        If Not Section Is Nothing Then
            ' A subreport bookmark is just the TitleInfo text, or empty when that control is
            ' absent or blank.
            If m_RE.IsSubReport Then
                If ReportBase.ControlExists(Section, "TitleInfo") Then
                    ' The cast to TextBox means a TitleInfo control of another type throws here.
                    Dim Text As String = CType(Section.Controls.Item("TitleInfo"), TextBox).Text
                    If Not Text = "" Then
                        If Not Result = "" Then Result &= " - "
                        Result &= Text
                    End If
                End If
            Else
                Dim Bookmark As String = ""

                ' The level number comes from the characters after the eleven-letter prefix
                ' GroupHeader, so 'GroupHeader3' yields 3 and the loop visits GroupHeader1 and
                ' GroupHeader2; for GroupHeader1 the loop runs 1 To 0 and does nothing. A name
                ' that is shorter or has no whole number after the prefix makes this line throw.
                For I As Integer = 1 To CType(Section.Name.Substring(11), Integer) - 1
                    ' Each enclosing header's text comes from a recursive call that reads the
                    ' current Fields values, and non-empty parts are joined with a backslash.
                    Dim PartBookmark As String = GetBookmark(Sections.Item("GroupHeader" & I.ToString))
                    If Not PartBookmark = "" Then
                        If Not Bookmark = "" Then Bookmark &= "\"
                        Bookmark &= PartBookmark
                    End If
                Next

                ' Controls are visited in collection order, which decides the order of the values
                ' joined below.
                For I As Integer = 0 To Section.Controls.Count - 1
                    Dim FieldName As String = Section.Controls(I).DataField
                    If Not (FieldName Is Nothing OrElse FieldName = "") AndAlso Fields.Contains(FieldName) Then
                        Dim Field As GrapeCity.ActiveReports.Data.Field = Fields.Item(FieldName)
                        ' Only String values contribute; numbers, dates and other typed values are
                        ' skipped, as are bound controls whose field is not in Fields.
                        If TypeOf Field.Value Is String Then
                            ' The first string value is prefixed with the enclosing path and a
                            ' backslash, later ones are appended with ' - '. Example for
                            ' GroupHeader2, with GroupHeader1 yielding 'DE' and this section bound
                            ' to Region = 'North' and Code = 'N1': Bookmark is 'DE', the result
                            ' becomes 'DE\North' and then 'DE\North - N1'.
                            If Result = "" Then
                                If Not Bookmark = "" Then Result &= Bookmark & "\"
                                Result &= CStr(Field.Value)
                            Else
                                Result &= " - " & CStr(Field.Value)
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Common Format handler for every section. Group headers first get a bookmark computed from
    ''' the current field values, then the section's unbound captions are translated, and only then
    ''' is the public Format event raised, so listeners see translated texts and can still change
    ''' the controls.
    ''' </summary>
    Protected Overridable Sub OnFormat(SectionName As String, sender As Object, e As EventArgs)
        Dim Section As SectionReportModel.Section = CType(sender, SectionReportModel.Section)

        ' Only group headers receive bookmarks; every other section type falls straight through to
        ' the translation step.
        Select Case Section.Type
            Case GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader
                Dim Bookmark As String = GetBookmark(Section)
                ' An empty result adds no bookmark.
                If Not Bookmark = "" Then
                    Section.AddBookmark(Bookmark)
                End If
        End Select

        ' Because GetBookmark runs first, captions not yet moved into DataField are not counted on
        ' a section's first Format; on later Formats their DataField holds the caption key, which
        ' counts only if Fields has a field of that name.
        TranslateCaptionKeys(Section)

        RaiseEvent Format(Section)
    End Sub

    ''' <summary>
    ''' Each event is raised once per section event after this class's own handling, passing the
    ''' section so a listener can read or change its controls without knowing its name.
    ''' </summary>
    Public Event Format(Section As GrapeCity.ActiveReports.SectionReportModel.Section)
    Public Event BeforePrint(Section As GrapeCity.ActiveReports.SectionReportModel.Section)
    Public Event AfterPrint(Section As GrapeCity.ActiveReports.SectionReportModel.Section)

    ''' <summary>
    ''' Each handler of this group forwards its section's Format event to OnFormat together with the
    ''' section's name; the sender is the section itself, which OnFormat casts back.
    ''' </summary>
    Private Sub Detail_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.Format
        Me.OnFormat("Detail", sender, e)
    End Sub

    ''' <summary>
    ''' Group footers get translation here but never a bookmark, since their section type is not
    ''' GroupHeader.
    ''' </summary>
    Private Sub GroupFooter1_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter1.Format
        Me.OnFormat("GroupFooter1", sender, e)
    End Sub

    Private Sub GroupFooter2_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter2.Format
        Me.OnFormat("GroupFooter2", sender, e)
    End Sub

    Private Sub GroupFooter3_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter3.Format
        Me.OnFormat("GroupFooter3", sender, e)
    End Sub

    Private Sub GroupFooter4_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter4.Format
        Me.OnFormat("GroupFooter4", sender, e)
    End Sub

    Private Sub GroupFooter5_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter5.Format
        Me.OnFormat("GroupFooter5", sender, e)
    End Sub

    Private Sub GroupFooter6_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter6.Format
        Me.OnFormat("GroupFooter6", sender, e)
    End Sub

    Private Sub GroupFooter7_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter7.Format
        Me.OnFormat("GroupFooter7", sender, e)
    End Sub

    Private Sub GroupFooter8_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter8.Format
        Me.OnFormat("GroupFooter8", sender, e)
    End Sub

    Private Sub GroupFooter9_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter9.Format
        Me.OnFormat("GroupFooter9", sender, e)
    End Sub

    Private Sub GroupFooter10_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter10.Format
        Me.OnFormat("GroupFooter10", sender, e)
    End Sub

    Private Sub GroupFooter11_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter11.Format
        Me.OnFormat("GroupFooter11", sender, e)
    End Sub

    Private Sub GroupFooter12_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter12.Format
        Me.OnFormat("GroupFooter12", sender, e)
    End Sub

    Private Sub GroupFooter13_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter13.Format
        Me.OnFormat("GroupFooter13", sender, e)
    End Sub

    Private Sub GroupFooter14_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter14.Format
        Me.OnFormat("GroupFooter14", sender, e)
    End Sub

    Private Sub GroupFooter15_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter15.Format
        Me.OnFormat("GroupFooter15", sender, e)
    End Sub


    ''' <summary>
    ''' Group header Format handlers are the ones that lead to bookmarks; each header's name must
    ''' keep the GroupHeader-plus-number form that GetBookmark parses.
    ''' </summary>
    Private Sub GroupHeader1_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader1.Format
        Me.OnFormat("GroupHeader1", sender, e)
    End Sub

    Private Sub GroupHeader2_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader2.Format
        Me.OnFormat("GroupHeader2", sender, e)
    End Sub

    Private Sub GroupHeader3_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader3.Format
        Me.OnFormat("GroupHeader3", sender, e)
    End Sub

    Private Sub GroupHeader4_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader4.Format
        Me.OnFormat("GroupHeader4", sender, e)
    End Sub

    Private Sub GroupHeader5_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader5.Format
        Me.OnFormat("GroupHeader5", sender, e)
    End Sub

    Private Sub GroupHeader6_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader6.Format
        Me.OnFormat("GroupHeader6", sender, e)
    End Sub

    Private Sub GroupHeader7_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader7.Format
        Me.OnFormat("GroupHeader7", sender, e)
    End Sub

    Private Sub GroupHeader8_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader8.Format
        Me.OnFormat("GroupHeader8", sender, e)
    End Sub

    Private Sub GroupHeader9_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader9.Format
        Me.OnFormat("GroupHeader9", sender, e)
    End Sub

    Private Sub GroupHeader10_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader10.Format
        Me.OnFormat("GroupHeader10", sender, e)
    End Sub

    Private Sub GroupHeader11_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader11.Format
        Me.OnFormat("GroupHeader11", sender, e)
    End Sub

    Private Sub GroupHeader12_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader12.Format
        Me.OnFormat("GroupHeader12", sender, e)
    End Sub

    Private Sub GroupHeader13_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader13.Format
        Me.OnFormat("GroupHeader13", sender, e)
    End Sub

    Private Sub GroupHeader14_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader14.Format
        Me.OnFormat("GroupHeader14", sender, e)
    End Sub

    Private Sub GroupHeader15_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader15.Format
        Me.OnFormat("GroupHeader15", sender, e)
    End Sub


    ''' <summary>
    ''' Besides being refreshed at each page start, the page footer and header pass through the same
    ''' translation as the other sections here.
    ''' </summary>
    Private Sub PageFooter_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageFooter.Format
        Me.OnFormat("PageFooter", sender, e)
    End Sub

    Private Sub PageHeader_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageHeader.Format
        Me.OnFormat("PageHeader", sender, e)
    End Sub

    Private Sub ReportFooter_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportFooter.Format
        Me.OnFormat("ReportFooter", sender, e)
    End Sub

    ''' <summary>
    ''' The report header follows the same path; as a non-group section it gets only translation and
    ''' the Format event.
    ''' </summary>
    Private Sub ReportHeader_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportHeader.Format
        Me.OnFormat("ReportHeader", sender, e)
    End Sub

    ''' <summary>
    ''' Common BeforePrint handler. Each control returned by Designer.EditPageInfo.FindPageControls
    ''' for the section is passed with the business item to Designer.EditPageInfo.SetText, and only
    ''' afterwards is the public BeforePrint event raised, so listeners see the texts it set.
    ''' </summary>
    Protected Overridable Sub OnBeforePrint(SectionName As String, sender As Object, e As EventArgs)
        Dim sect As GrapeCity.ActiveReports.SectionReportModel.Section = Nothing
        sect = CType(sender, GrapeCity.ActiveReports.SectionReportModel.Section)
        Dim LabelTexts As ArrayList = Designer.EditPageInfo.FindPageControls(sect)
        For i As Integer = 0 To LabelTexts.Count - 1
            ' DirectCast requires every returned item to be a Label; any other type throws
            ' InvalidCastException here.
            Dim ctrl As GrapeCity.ActiveReports.SectionReportModel.Label = DirectCast(LabelTexts(i), GrapeCity.ActiveReports.SectionReportModel.Label)
            Designer.EditPageInfo.SetText(m_RE.BusinessItem, sect, ctrl)
        Next i
        RaiseEvent BeforePrint(sect)
    End Sub

    ''' <summary>
    ''' BeforePrint handlers forward to OnBeforePrint the same way the Format handlers forward to
    ''' OnFormat, one handler per section.
    ''' </summary>
    Private Sub Detail_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.BeforePrint
        Me.OnBeforePrint("Detail", sender, e)
    End Sub

    Private Sub GroupFooter1_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter1.BeforePrint
        Me.OnBeforePrint("GroupFooter1", sender, e)
    End Sub

    Private Sub GroupFooter2_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter2.BeforePrint
        Me.OnBeforePrint("GroupFooter2", sender, e)
    End Sub

    Private Sub GroupFooter3_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter3.BeforePrint
        Me.OnBeforePrint("GroupFooter3", sender, e)
    End Sub

    Private Sub GroupFooter4_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter4.BeforePrint
        Me.OnBeforePrint("GroupFooter4", sender, e)
    End Sub

    Private Sub GroupFooter5_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter5.BeforePrint
        Me.OnBeforePrint("GroupFooter5", sender, e)
    End Sub

    Private Sub GroupFooter6_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter6.BeforePrint
        Me.OnBeforePrint("GroupFooter6", sender, e)
    End Sub

    Private Sub GroupFooter7_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter7.BeforePrint
        Me.OnBeforePrint("GroupFooter7", sender, e)
    End Sub

    Private Sub GroupFooter8_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter8.BeforePrint
        Me.OnBeforePrint("GroupFooter8", sender, e)
    End Sub

    Private Sub GroupFooter9_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter9.BeforePrint
        Me.OnBeforePrint("GroupFooter9", sender, e)
    End Sub

    Private Sub GroupFooter10_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter10.BeforePrint
        Me.OnBeforePrint("GroupFooter10", sender, e)
    End Sub

    Private Sub GroupFooter11_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter11.BeforePrint
        Me.OnBeforePrint("GroupFooter11", sender, e)
    End Sub

    Private Sub GroupFooter12_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter12.BeforePrint
        Me.OnBeforePrint("GroupFooter12", sender, e)
    End Sub

    Private Sub GroupFooter13_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter13.BeforePrint
        Me.OnBeforePrint("GroupFooter13", sender, e)
    End Sub

    Private Sub GroupFooter14_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter14.BeforePrint
        Me.OnBeforePrint("GroupFooter14", sender, e)
    End Sub

    Private Sub GroupFooter15_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter15.BeforePrint
        Me.OnBeforePrint("GroupFooter15", sender, e)
    End Sub


    ''' <summary>
    ''' Group headers get no special BeforePrint treatment; their bookmark was already added during
    ''' Format.
    ''' </summary>
    Private Sub GroupHeader1_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader1.BeforePrint
        Me.OnBeforePrint("GroupHeader1", sender, e)
    End Sub

    Private Sub GroupHeader2_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader2.BeforePrint
        Me.OnBeforePrint("GroupHeader2", sender, e)
    End Sub

    Private Sub GroupHeader3_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader3.BeforePrint
        Me.OnBeforePrint("GroupHeader3", sender, e)
    End Sub

    Private Sub GroupHeader4_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader4.BeforePrint
        Me.OnBeforePrint("GroupHeader4", sender, e)
    End Sub

    Private Sub GroupHeader5_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader5.BeforePrint
        Me.OnBeforePrint("GroupHeader5", sender, e)
    End Sub

    Private Sub GroupHeader6_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader6.BeforePrint
        Me.OnBeforePrint("GroupHeader6", sender, e)
    End Sub

    Private Sub GroupHeader7_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader7.BeforePrint
        Me.OnBeforePrint("GroupHeader7", sender, e)
    End Sub

    Private Sub GroupHeader8_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader8.BeforePrint
        Me.OnBeforePrint("GroupHeader8", sender, e)
    End Sub

    Private Sub GroupHeader9_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader9.BeforePrint
        Me.OnBeforePrint("GroupHeader9", sender, e)
    End Sub

    Private Sub GroupHeader10_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader10.BeforePrint
        Me.OnBeforePrint("GroupHeader10", sender, e)
    End Sub

    Private Sub GroupHeader11_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader11.BeforePrint
        Me.OnBeforePrint("GroupHeader11", sender, e)
    End Sub

    Private Sub GroupHeader12_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader12.BeforePrint
        Me.OnBeforePrint("GroupHeader12", sender, e)
    End Sub

    Private Sub GroupHeader13_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader13.BeforePrint
        Me.OnBeforePrint("GroupHeader13", sender, e)
    End Sub

    Private Sub GroupHeader14_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader14.BeforePrint
        Me.OnBeforePrint("GroupHeader14", sender, e)
    End Sub

    Private Sub GroupHeader15_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader15.BeforePrint
        Me.OnBeforePrint("GroupHeader15", sender, e)
    End Sub


    Private Sub PageFooter_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageFooter.BeforePrint
        Me.OnBeforePrint("PageFooter", sender, e)
    End Sub

    ''' <summary>
    ''' Page header and footer go through the same page-control pass as the body sections.
    ''' </summary>
    Private Sub PageHeader_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageHeader.BeforePrint
        Me.OnBeforePrint("PageHeader", sender, e)
    End Sub

    Private Sub ReportFooter_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportFooter.BeforePrint
        Me.OnBeforePrint("ReportFooter", sender, e)
    End Sub

    Private Sub ReportHeader_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportHeader.BeforePrint
        Me.OnBeforePrint("ReportHeader", sender, e)
    End Sub

    ''' <summary>
    ''' Common AfterPrint handler; it does nothing beyond casting the sender back to a section and
    ''' raising the public AfterPrint event.
    ''' </summary>
    Protected Overridable Sub OnAfterPrint(SectionName As String, sender As Object, e As EventArgs)
        Dim Section As SectionReportModel.Section = CType(sender, SectionReportModel.Section)

        RaiseEvent AfterPrint(Section)
    End Sub

    ''' <summary>
    ''' AfterPrint forwarders mirror the Format and BeforePrint groups, with one handler per bound
    ''' section.
    ''' </summary>
    Private Sub Detail_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.AfterPrint
        Me.OnAfterPrint("Detail", sender, e)
    End Sub

    Private Sub GroupFooter1_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter1.AfterPrint
        Me.OnAfterPrint("GroupFooter1", sender, e)
    End Sub

    Private Sub GroupFooter2_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter2.AfterPrint
        Me.OnAfterPrint("GroupFooter2", sender, e)
    End Sub

    Private Sub GroupFooter3_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter3.AfterPrint
        Me.OnAfterPrint("GroupFooter3", sender, e)
    End Sub

    Private Sub GroupFooter4_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter4.AfterPrint
        Me.OnAfterPrint("GroupFooter4", sender, e)
    End Sub

    Private Sub GroupFooter5_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter5.AfterPrint
        Me.OnAfterPrint("GroupFooter5", sender, e)
    End Sub

    Private Sub GroupFooter6_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter6.AfterPrint
        Me.OnAfterPrint("GroupFooter6", sender, e)
    End Sub

    Private Sub GroupFooter7_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter7.AfterPrint
        Me.OnAfterPrint("GroupFooter7", sender, e)
    End Sub

    Private Sub GroupFooter8_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter8.AfterPrint
        Me.OnAfterPrint("GroupFooter8", sender, e)
    End Sub

    Private Sub GroupFooter9_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter9.AfterPrint
        Me.OnAfterPrint("GroupFooter9", sender, e)
    End Sub

    Private Sub GroupFooter10_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter10.AfterPrint
        Me.OnAfterPrint("GroupFooter10", sender, e)
    End Sub

    Private Sub GroupFooter11_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter11.AfterPrint
        Me.OnAfterPrint("GroupFooter11", sender, e)
    End Sub

    Private Sub GroupFooter12_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter12.AfterPrint
        Me.OnAfterPrint("GroupFooter12", sender, e)
    End Sub

    Private Sub GroupFooter13_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter13.AfterPrint
        Me.OnAfterPrint("GroupFooter13", sender, e)
    End Sub

    Private Sub GroupFooter14_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter14.AfterPrint
        Me.OnAfterPrint("GroupFooter14", sender, e)
    End Sub

    Private Sub GroupFooter15_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupFooter15.AfterPrint
        Me.OnAfterPrint("GroupFooter15", sender, e)
    End Sub


    ''' <summary>
    ''' Group header AfterPrint handlers forward like all the others; no bookmark or caption work
    ''' happens at this stage.
    ''' </summary>
    Private Sub GroupHeader1_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader1.AfterPrint
        Me.OnAfterPrint("GroupHeader1", sender, e)
    End Sub

    Private Sub GroupHeader2_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader2.AfterPrint
        Me.OnAfterPrint("GroupHeader2", sender, e)
    End Sub

    Private Sub GroupHeader3_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader3.AfterPrint
        Me.OnAfterPrint("GroupHeader3", sender, e)
    End Sub

    Private Sub GroupHeader4_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader4.AfterPrint
        Me.OnAfterPrint("GroupHeader4", sender, e)
    End Sub

    Private Sub GroupHeader5_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader5.AfterPrint
        Me.OnAfterPrint("GroupHeader5", sender, e)
    End Sub

    Private Sub GroupHeader6_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader6.AfterPrint
        Me.OnAfterPrint("GroupHeader6", sender, e)
    End Sub

    Private Sub GroupHeader7_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader7.AfterPrint
        Me.OnAfterPrint("GroupHeader7", sender, e)
    End Sub

    Private Sub GroupHeader8_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader8.AfterPrint
        Me.OnAfterPrint("GroupHeader8", sender, e)
    End Sub

    Private Sub GroupHeader9_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader9.AfterPrint
        Me.OnAfterPrint("GroupHeader9", sender, e)
    End Sub

    Private Sub GroupHeader10_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader10.AfterPrint
        Me.OnAfterPrint("GroupHeader10", sender, e)
    End Sub

    Private Sub GroupHeader11_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader11.AfterPrint
        Me.OnAfterPrint("GroupHeader11", sender, e)
    End Sub

    Private Sub GroupHeader12_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader12.AfterPrint
        Me.OnAfterPrint("GroupHeader12", sender, e)
    End Sub

    Private Sub GroupHeader13_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader13.AfterPrint
        Me.OnAfterPrint("GroupHeader13", sender, e)
    End Sub

    Private Sub GroupHeader14_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader14.AfterPrint
        Me.OnAfterPrint("GroupHeader14", sender, e)
    End Sub

    Private Sub GroupHeader15_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader15.AfterPrint
        Me.OnAfterPrint("GroupHeader15", sender, e)
    End Sub


    Private Sub PageFooter_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageFooter.AfterPrint
        Me.OnAfterPrint("PageFooter", sender, e)
    End Sub

    Private Sub PageHeader_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles PageHeader.AfterPrint
        Me.OnAfterPrint("PageHeader", sender, e)
    End Sub

    Private Sub ReportFooter_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportFooter.AfterPrint
        Me.OnAfterPrint("ReportFooter", sender, e)
    End Sub

    ''' <summary>
    ''' The last forwarder, for the report header; together the three groups give all thirty-five
    ''' bound sections a handler for each of the three events.
    ''' </summary>
    Private Sub ReportHeader_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportHeader.AfterPrint
        Me.OnAfterPrint("ReportHeader", sender, e)
    End Sub

End Class
End Namespace
