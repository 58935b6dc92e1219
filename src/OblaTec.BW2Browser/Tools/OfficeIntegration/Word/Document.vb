' Wraps one Word document reached through late-bound COM calls. The Portal constructors create
' their own Application, and the Friend constructors reuse an Application passed in by the caller.
' Every constructor path ends in AfterInit, which stores the settings returned by
' Settings.GainPerformance and builds the WTables collection. Those settings are handed back
' through Settings.Restore before any SaveAs and in Close. A document created for a path that does
' not exist yet is saved to that path when Close runs, and then Close and Release free the COM
' objects, disposing the Application only when this instance created it.
Namespace Tools.OfficeIntegration.Word

    Partial Public Class Document
        ''' <summary>
        ''' The late-bound Word document object, set to Nothing by Release.
        ''' </summary>
        Private m_Doc As Object
        Private m_App As Application
        Private m_Tables As WTables = Nothing
        ''' <summary>
        ''' Holds the target path of a document created by CreateOrOpen or CreateOrOverride; when it
        ''' is not empty, Close saves to it before closing.
        ''' </summary>
        Private m_CreatedFileName As String = ""
        ''' <summary>
        ''' True when the Application was supplied from outside, so Close and Release leave that
        ''' Application running.
        ''' </summary>
        Private m_ExternalApplication As Boolean = False
        ''' <summary>
        ''' Holds the value returned by GainPerformance in AfterInit, which SaveAs and Close later
        ''' pass back to Settings.Restore.
        ''' </summary>
        Private m_Settings As Settings
        Private m_AlreadySearched As Boolean = False

        Public Event OnResolvePlaceHolder As OnResolvePlaceHolderEventHandler
        Public Event OnAfterResolvePlaceHolder As OnAfterResolvePlaceHolderEventHandler

        ''' <summary>
        ''' Wraps a document object the given application already has open, and does not take
        ''' ownership of that application.
        ''' </summary>
        Friend Sub New(ByVal Application As Application, ByVal Document As Object)
            m_ExternalApplication = True
            m_App = Application
            m_Doc = Document
            AfterInit()
        End Sub
        Friend Sub New(ByVal Application As Application, ByVal Template As String)
            m_ExternalApplication = True
            m_App = Application
            NewInnerTemplate(Template)
        End Sub
        Friend Sub New(ByVal Application As Application, ByVal File As String, ByVal Access As AccessMethod)
            m_ExternalApplication = True
            m_App = Application
            NewInnerCreateOrOpen(File, Access)
        End Sub
        ''' <summary>
        ''' Init creates the owned Application, then a blank document is added to it.
        ''' </summary>
        Public Sub New(ByVal Portal As Portal)

            Init(Portal)
            m_Doc = m_App.InnerApplication.Documents.Add
            AfterInit()
        End Sub
        ''' <summary>
        ''' If the template cannot be opened, the Application just created by Init is disposed
        ''' before the exception is rethrown, so no Word instance is left running.
        ''' </summary>
        Public Sub New(ByVal Portal As Portal, ByVal Template As String)
            Init(Portal)
            Try
                NewInnerTemplate(Template)
            Catch
                m_App.Dispose()
                Throw
            End Try
        End Sub
        Public Sub New(ByVal Portal As Portal, ByVal File As String, ByVal Access As AccessMethod)
            Init(Portal)
            Try
                NewInnerCreateOrOpen(File, Access)
            Catch
                m_App.Dispose()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The new document is based on the template rather than opened as the template itself; the
        ''' duration is logged only when Portal.LogGetTables is set.
        ''' </summary>
        Private Sub NewInnerTemplate(ByVal Template As String)
            Dim StartTemplateTime As DateTime
            If Portal.LogGetTables Then StartTemplateTime = DateTime.Now

            ' Progress is shown at a fixed 50 percent, and only when the progress bar is already
            ' visible.
            If Application.Portal.Application.ProgressBarProvider.ProgressBarVisible Then
                Application.Portal.Application.ProgressBarProvider.ProgressBarText = Application.Portal.Application.StartItem.GetCaptionByKey("OpenTemplate")
                Application.Portal.Application.ProgressBarProvider.ProgressBarPercent = 50
            End If
            m_Doc = m_App.InnerApplication.Documents.Add(Template)
            If Portal.LogGetTables Then
                Dim OpenedTime As DateTime = DateTime.Now
                m_App.Portal.Trace.LogTiming(Format(OpenedTime, "HH:mm:ss.ffff") & " word template opened", CInt(OpenedTime.Subtract(StartTemplateTime).TotalMilliseconds))
            End If
            AfterInit()
        End Sub
        Private Sub NewInnerCreateOrOpen(ByVal File As String, ByVal Access As AccessMethod)
            Dim StartTemplateTime As DateTime
            If Portal.LogGetTables Then StartTemplateTime = DateTime.Now

            If Application.Portal.Application.ProgressBarProvider.ProgressBarVisible Then
                Application.Portal.Application.ProgressBarProvider.ProgressBarText = Application.Portal.Application.StartItem.GetCaptionByKey("OpenTemplate")
                Application.Portal.Application.ProgressBarProvider.ProgressBarPercent = 50
            End If

            ' Opening and closing a read stream makes a missing or unreadable file throw here as a
            ' .NET exception before Word is called; with Open this also happens when the file does
            ' not exist.
            If Access = AccessMethod.Open OrElse IO.File.Exists(File) Then
                Using f As IO.FileStream = IO.File.OpenRead(File)
                    f.Close()
                End Using
            End If
            Select Case Access
                Case AccessMethod.Open
                    m_Doc = m_App.InnerApplication.Documents.Open(File)
                ' An existing file is opened; otherwise a blank document is added and the path is
                ' remembered so that Close saves it there.
                Case AccessMethod.CreateOrOpen
                    If IO.File.Exists(File) Then
                        m_Doc = m_App.InnerApplication.documents.open(File)
                    Else
                        m_Doc = m_App.InnerApplication.documents.add
                        m_CreatedFileName = File
                    End If
                Case AccessMethod.CreateOrOverride
                    ' A failed delete is ignored, and the new blank document later overwrites the
                    ' path when Close saves it.
                    Try : FileFunctions.DeleteFile(File) : Catch : End Try
                    m_Doc = m_App.InnerApplication.Documents.Add
                    m_CreatedFileName = File
            End Select
            If Portal.LogGetTables Then
                Dim OpenedTime As DateTime = DateTime.Now
                m_App.Portal.Trace.LogTiming(Format(OpenedTime, "HH:mm:ss.ffff") & " word document opened/created", CInt(OpenedTime.Subtract(StartTemplateTime).TotalMilliseconds))
            End If
            AfterInit()
        End Sub
        ''' <summary>
        ''' Creates an Application only if none exists yet.
        ''' </summary>
        Private Sub Init(ByVal Portal As Portal)
            If m_App Is Nothing Then m_App = New Application(Portal)
        End Sub
        ''' <summary>
        ''' This must run after m_Doc is assigned, because both the settings capture and WTables,
        ''' which receives Me, work on the document.
        ''' </summary>
        Private Sub AfterInit()
            m_Settings = Document.Settings.GainPerformance(m_Doc)

            m_Tables = New WTables(Me)
        End Sub


#Region "'  Close  '"
        Public Sub Close(Optional ByVal SaveChanges As Boolean = False)
            Dim SaveError As Exception = Nothing
            ' Each cleanup step runs even if an earlier one fails, so the document and the owned
            ' application are still released after an error.
            On Error Resume Next
            Document.Settings.Restore(m_Doc, m_Settings) 're enable it to close the instance of word
            If Not m_Tables Is Nothing Then m_Tables.Dispose()
            Dim ClosedStartTime As DateTime
            If Portal.LogGetTables Then ClosedStartTime = DateTime.Now
            If Not m_Doc Is Nothing Then
                ' Saves a newly created document to its remembered path; any error is kept and
                ' rethrown only after every cleanup step has finished.
                If m_CreatedFileName <> "" Then
                    Err.Clear()
                    SaveAs(m_CreatedFileName)
                    If Err.Number <> 0 Then SaveError = Err.GetException()
                End If
                m_Doc.Close(SaveChanges)
            End If
            If Portal.LogGetTables Then
                Dim ClosedTime As DateTime = DateTime.Now
                m_App.Portal.Trace.LogTiming(Format(ClosedTime, "HH:mm:ss.ffff") & " word document closed", CInt(ClosedTime.Subtract(ClosedStartTime).TotalMilliseconds))
            End If
            ' Only an Application this instance created is disposed.
            If Not m_App Is Nothing AndAlso m_ExternalApplication = False Then m_App.Dispose()
            Release()
            If SaveError IsNot Nothing Then
                ' Turning error trapping off makes the Throw leave the method instead of being
                ' skipped by Resume Next.
                On Error GoTo 0
                Throw SaveError
            End If
        End Sub
        Public Sub Release()
            On Error Resume Next
            ' Explicitly releases the COM reference to the document, then forces a collection so
            ' any remaining runtime wrappers are finalized.
            If Not m_Doc Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_Doc) : m_Doc = Nothing
            If Not m_App Is Nothing AndAlso m_ExternalApplication = False Then m_App.Release()
            GC.Collect()
        End Sub
#End Region '  Close  '

#Region "'  Properties  '"
        Public ReadOnly Property Application As Application
            Get
                Return m_App
            End Get
        End Property
        Public ReadOnly Property InnerDocument As Object
            Get
                Return m_Doc
            End Get
        End Property
        Public ReadOnly Property Tables As WTables
            Get
                Return m_Tables
            End Get
        End Property
        Public ReadOnly Property PageCount As Integer
            Get
                ' Word recomputes this statistic on every read, so each call goes back to the
                ' document.
                Return m_Doc.ComputeStatistics(2)
            End Get
        End Property
#End Region '  Properties  '

#Region "'  Page SETUP '"
        ''' <summary>
        ''' Margins are given in centimetres and converted to points through Word's
        ''' CentimetersToPoints. Header and footer distances are forced to zero.
        ''' </summary>
        Private Sub SetPageSetup(ByVal ps As Object, ByVal Left As Single, ByVal Right As Single, ByVal Top As Single, ByVal Bottom As Single, ByVal IsLandscape As Boolean)
            If IsLandscape Then
                ps.Orientation = 1 'Word.WdOrientation.wdOrientLandscape
            Else
                ps.Orientation = 0 'Word.WdOrientation.wdOrientPortrait
            End If
            ps.TopMargin = m_Doc.Application.CentimetersToPoints(Top)
            ps.BottomMargin = m_Doc.Application.CentimetersToPoints(Bottom)
            ps.LeftMargin = m_Doc.Application.CentimetersToPoints(Left)
            ps.RightMargin = m_Doc.Application.CentimetersToPoints(Right)
            ps.HeaderDistance = 0
            ps.FooterDistance = 0
            ' The page size is always 21 x 30 cm, with height and width swapped for landscape.
            ps.PageHeight = m_Doc.Application.CentimetersToPoints(If(IsLandscape, 21, 30))
            ps.PageWidth = m_Doc.Application.CentimetersToPoints(If(IsLandscape, 30, 21))
        End Sub
        ''' <summary>
        ''' ForSection is a 1-based section index, and 0 or less applies the setup to every section.
        ''' For example, (2, 2, 2.5, 2.5, True) makes every section landscape, 30 by 21 cm. Errors
        ''' are traced, not thrown.
        ''' </summary>
        Public Sub SetPageSetup(ByVal Left As Single, ByVal Right As Single, ByVal Top As Single, ByVal Bottom As Single, Optional ByVal IsLandscape As Boolean = False, Optional ByVal ForSection As Integer = 0)
            Try
                Dim SectionPara As Object
                If ForSection > 0 Then
                    SectionPara = m_Doc.sections.item(ForSection)

                    ' The page setup is reached through the range of the section's first
                    ' paragraph.
                    SetPageSetup(SectionPara.range.paragraphs(1).range.pagesetup, Left, Right, Top, Bottom, IsLandscape)
                Else
                    For Each Sect As Object In m_Doc.Sections
                        SetPageSetup(Sect.Range.paragraphs(1).range.PageSetup, Left, Right, Top, Bottom, IsLandscape)
                    Next
                End If
            Catch ex As Exception
                m_App.Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub
#End Region '  Page SETUP  '

#Region "'  SetTitle  '"
        Public Sub SetTitle(ByVal Title As String)
            ' Writes the built-in Title document property.
            m_Doc.BuiltInDocumentProperties("Title").value = Title
        End Sub
#End Region '  SetTitle  '

#Region "'  Saves  '"
        ''' <summary>
        ''' Only UTF8 changes SaveEncoding; any other value keeps the document's current encoding.
        ''' </summary>
        Public Sub SaveEncodedAs(ByVal Filename As String, Optional ByVal Format As SaveFormat = SaveFormat.Document, Optional ByVal Encoding As Encoding = Encoding.UTF8)
            Select Case Encoding
                Case Encoding.UTF8
                    m_Doc.SaveEncoding = 65001
            End Select
            SaveAs(Filename, Format)
        End Sub

        Public Sub SaveAs(ByVal Filename As String, Optional ByVal Format As SaveFormat = SaveFormat.Document)
            Dim SaveStartTime As DateTime
            If Portal.LogGetTables Then SaveStartTime = DateTime.Now
            ' Starts from the numeric value of SaveFormat and, for Document and Template, picks a
            ' number by file extension. For example, Document with "Report.DOCX" matches ".docx"
            ' case-insensitively and gives 12.
            Dim wdFormat As Integer = Format
            Select Case Format
                Case SaveFormat.Document
                    If InStr(Filename, ".docx", CompareMethod.Text) > 0 Then
                        wdFormat = 12
                    ElseIf InStr(Filename, ".docm", CompareMethod.Text) > 0 Then
                        wdFormat = 13 '.docm = Word.WdSaveFormat.wdFormatXMLDocumentMacroEnabled(13)()
                    End If
                Case SaveFormat.Template
                    If InStr(Filename, ".dotx", CompareMethod.Text) > 0 Then
                        wdFormat = 14
                    ElseIf InStr(Filename, ".dotm", CompareMethod.Text) > 0 Then
                        wdFormat = 15
                    End If
            End Select

            Try
                ' The settings captured by AfterInit are handed back before the document is
                ' written.
                m_App.Reset()
                Document.Settings.Restore(m_Doc, m_Settings)   're enable it to close the instance of word

                m_Doc.SaveAs(Filename, wdFormat)
            Catch ex As Exception
                ' If the first save fails, it is retried once with a fixed format number for
                ' FilteredHTML, Document and Template; a failure of that retry propagates. PDF and
                ' all other formats rethrow the original exception.
                Select Case Format
                    Case SaveFormat.FilteredHTML : m_Doc.SaveAs(Filename, 8) 'Word.WdSaveFormat.wdFormatHTML
                    Case SaveFormat.Document : m_Doc.SaveAs(Filename, 0) 'Word.WdSaveFormat.wdFormatDocument
                    Case SaveFormat.Template : m_Doc.SaveAs(Filename, 1) 'Word.WdSaveFormat.wdFormatTemplate
                    Case SaveFormat.PDF : Throw ex
                    Case Else : Throw ex
                End Select
            End Try

            If Portal.LogGetTables Then
                Dim SaveEndTime As DateTime = DateTime.Now
                m_App.Portal.Trace.LogTiming(Strings.Format(SaveEndTime, "HH:mm:ss.ffff") & " word document saved", CInt(SaveEndTime.Subtract(SaveStartTime).TotalMilliseconds))
            End If
        End Sub
#End Region 'Saves

#Region "'  Print  '"
        'http://msdn.microsoft.com/en-us/library/bb249486(v=office.12).aspx
        Public Sub Print(Optional ByVal Range As PrintRange = PrintRange.Document,
                         Optional ByVal Pages As String = "",
                         Optional ByVal PrinterName As String = "",
                         Optional ByVal OutputFileName As String = "")
            ' Remembers the current printer so the Finally block can switch back to it.
            Dim ActivePrinter As Object = m_App.InnerApplication.ActivePrinter
            Try
                If PrinterName <> "" Then
                    ' Any failure to select the printer is replaced by an exception that names the
                    ' printer.
                    Try : m_App.InnerApplication.ActivePrinter = PrinterName : Catch : Throw New Exception("Printer '" & PrinterName & "' doesn't exists.") : End Try
                End If
                ' The PrintRange value is passed as its integer, and Pages and OutputFileName are
                ' passed positionally; every other optional argument is left out.
                m_Doc.PrintOut(False, ,
                                  CInt(Range),
                                  OutputFileName,
                              , , 0, , Pages,,,,,,,,,)
            Finally
                ' The original printer is restored only if it was changed, including when PrintOut
                ' threw.
                If PrinterName <> "" Then
                    m_App.InnerApplication.ActivePrinter = ActivePrinter
                End If
            End Try
        End Sub
#End Region '  Print  '

    End Class

End Namespace
