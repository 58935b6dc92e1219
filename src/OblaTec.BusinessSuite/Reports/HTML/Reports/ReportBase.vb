' Builds a report from an HTML layout file. The constructor reads the layout from the engine's
' report file. ReplaceBW2PlaceHolders fills the layout with a business item's data, collects that
' item's embedded pictures and writes everything to the temporary folder through UpdateFile. Show
' and Print then open or print that written file. If neither was preceded by a replacement, they
' first write the layout unchanged.
Imports Microsoft.VisualBasic
Imports System.IO
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools.OfficeIntegration

Namespace Reports.HTML.Reports
    Public Class ReportBase
        Implements IDisposable

        Private m_RE As ReportEngine
        Private m_FileName As String = ""
        Private m_Layout As String = ""
        ''' <summary>
        ''' Picture bytes keyed by name, handed to DocumentToFiles with the layout; Nothing when the
        ''' item has no embedded-pictures document.
        ''' </summary>
        Private m_Pictures As Dictionary(Of String, Byte())

        Public Property Pictures As Dictionary(Of String, Byte())
            Get
                Return m_Pictures
            End Get
            Set(value As Dictionary(Of String, Byte()))
                ' Clearing the previous dictionary empties it for any other code still holding a
                ' reference to it.
                If m_Pictures IsNot Nothing Then
                    m_Pictures.Clear()
                End If
                m_Pictures = value
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Goes through the setter so the current picture dictionary is cleared, not just
            ' dropped.
            Pictures = Nothing
        End Sub

        Public Sub New(R As ReportEngine)
            m_RE = R
            ' open the layout
            Dim _FS As FileStream = Nothing
            Dim _R As StreamReader = Nothing
            ' Read-only with FileShare.Read, so other readers may hold the layout open. A missing
            ' or unreadable file still throws out of the constructor after the Finally closes
            ' whatever was opened.
            Try
                _FS = New FileStream(m_RE.ReportFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                _R = New StreamReader(_FS)
                m_Layout = _R.ReadToEnd()
            Finally
                If _R IsNot Nothing Then
                    _R.Close()
                    _R = Nothing
                End If
                If _FS IsNot Nothing Then
                    _FS.Close()
                    _FS = Nothing
                End If
            End Try
        End Sub

        Public ReadOnly Property ReportEngine As ReportEngine
            Get
                Return m_RE
            End Get
        End Property

        Protected Property Layout As String
            Get
                Return m_Layout
            End Get
            Set(value As String)
                m_Layout = value
            End Set
        End Property

        Public Sub Show()
            ' The file is written lazily, so Show works even without a prior
            ' ReplaceBW2PlaceHolders call.
            If m_FileName = "" Then
                UpdateFile()
            End If
            ' The path is quoted so that a path containing spaces reaches the shell as one
            ' argument.
            System.Diagnostics.Process.Start("""" & m_FileName & """")
        End Sub

        ''' <summary>
        ''' Print this report
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Print(Optional ByVal ShowPrintDialog As Boolean = True)
            If m_FileName = "" Then
                UpdateFile()
            End If
            ' With the dialog, the shell's "print" verb of the associated application is used and
            ' errors go to a message box. Otherwise the file is printed directly through Word
            ' automation, and errors are only traced.
            If ShowPrintDialog Then
                ' wiht the dialog
                ' http://support.microsoft.com/kb/837516/en-us
                Dim _PSI As ProcessStartInfo = New ProcessStartInfo(m_FileName)
                _PSI.UseShellExecute = True
                _PSI.Verb = "print"
                Dim _P As New System.Diagnostics.Process
                _P.StartInfo = _PSI
                Try
                    _P.Start()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Else
                ' direct print
                Dim _W As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application = ReportEngine.WordApplication
                Dim _D As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document = Nothing
                Try
                    ' A private Word instance is created only when the engine has no shared one.
                    ' The Finally block closes it only in that case, leaving a shared instance
                    ' running.
                    If _W Is Nothing Then
                        _W = New OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application(ReportEngine.Portal)
                    End If
                    _D = _W.AddDocument(m_FileName, AccessMethod.Open)
                    _D.Print(OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document.PrintRange.Document, "", "", "")
                Catch ex As Exception
                    ReportEngine.Portal.Trace.Log(ex.Message, ReportEngine.BusinessItem)
                Finally
                    ' The document is closed even when opening or printing failed part way.
                    If _D IsNot Nothing Then
                        _D.Close(False)
                        _D = Nothing
                    End If
                    If ReportEngine.WordApplication Is Nothing AndAlso _W IsNot Nothing Then
                        _W.Close()
                        _W = Nothing
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Replace the CYRIVO place holders
        ''' </summary>
        ''' <param name="BItem">Business item used to replace the SQL statements of the layout</param>
        ''' <param name="IDs">List of IDs of the business object. If 0 or 1 items, use BItem. Otherwise the first ID is opened and used</param>
        ''' <remarks></remarks>
        Public Overridable Sub ReplaceBW2PlaceHolders(ByVal BItem As BusinessItem, ByVal IDs() As Long)
            If m_Layout = "" Then
                Return
            End If

            ' The upper bound is -1 for Nothing or an empty array and 0 for a single ID. Example:
            ' IDs {42} with BItem.ID 42 uses BItem directly. IDs {42} with BItem.ID 7, or IDs {5,
            ' 6}, opens item 5 instead.
            Dim _nCount As Integer = -1
            If IDs IsNot Nothing Then
                _nCount = IDs.GetUpperBound(0)
            End If
            If _nCount >= 0 Then
                If _nCount = 0 AndAlso IDs(0) = BItem.ID Then
                    m_Layout = BItem.ReplaceSQL(m_Layout, False, Nothing, False)
                    Pictures = GetEmbeddedPictures(BItem)
                Else
                    ' OpenItem sits outside the Try, so a failure to open propagates. A failure in
                    ' the replacement is only traced, leaving the layout and pictures as they
                    ' were, and the opened item is always closed.
                    Dim _Item As BusinessItem = BItem.OpenItem(IDs(0), BusinessItem.OpenStyle.Normal, Nothing)
                    Try
                        m_Layout = _Item.ReplaceSQL(m_Layout, False, Nothing, False)
                        Pictures = GetEmbeddedPictures(_Item)
                    Catch ex As Exception
                        BItem.Portal.Trace.UserTrace(ex, BItem)
                    Finally
                        _Item.Close()
                    End Try
                End If
            Else
                m_Layout = BItem.ReplaceSQL(m_Layout, False, Nothing, False)
                Pictures = GetEmbeddedPictures(BItem)
            End If

            ' The file is rewritten after every replacement so that later Show and Print calls use
            ' the filled layout.
            UpdateFile()
        End Sub

        Private Function GetEmbeddedPictures(item As BusinessItem) As Dictionary(Of String, Byte())
            Dim ep As Dictionary(Of String, Byte()) = Nothing
            ' A missing property or a document ID of 0 both yield Nothing, meaning no pictures.
            If item.Properties.Exists("Activity_EmbeddedPictures_Document_ID") Then
                Dim accountDocumentID As Long = CLng(item.Properties("Activity_EmbeddedPictures_Document_ID").Value)
                If accountDocumentID <> 0 Then
                    ep = OblaTec.BusinessSuite.Activities.ActivityBase.LoadPictureAttachment(accountDocumentID)
                End If
            End If
            Return ep
        End Function

        Private Sub UpdateFile()
            ' The returned path is kept in m_FileName and is what Show and Print open.
            m_FileName = OblaTec.BW2Browser.Tools.HtmlHelper.DocumentToFiles(m_Layout, OblaTec.BusinessSuite.Reports.ReportEngine.GetTemporaryFolder(m_RE.Portal), False, Pictures)
        End Sub

    End Class
End Namespace
