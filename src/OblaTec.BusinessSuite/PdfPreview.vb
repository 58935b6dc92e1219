' Shows a PDF preview of a document chosen by document ID, by owning item or by file path. ID and
' owner requests run on a background task that resolves a local copy path, and a continuation on
' the caller's synchronization context then loads that path into the viewer control. A generation
' counter is incremented for each request, including setting DocumentPath, so that older loads
' skip their work and the newest request wins. The lock keeps the background load bodies from
' running at the same time.
Imports System.ComponentModel

Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports System.Threading
Imports System.Threading.Tasks

Public Class PdfPreview
    Inherits BusinessItem

    Private m_DocumentFilePathForPreview As String
    ''' <summary>
    ''' Incremented for each request; a load only acts if the generation it captured is still the
    ''' current one.
    ''' </summary>
    Private m_LoadGeneration As Integer
    ''' <summary>
    ''' Serializes the background load bodies run through RunLoad.
    ''' </summary>
    Private ReadOnly m_LoadLock As New Object()
    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub LoadAttachment(ByVal itemId As Long, ByVal sqlRestriction As String)
        If itemId <> 0 Then
            ' Clearing the state up front makes DocumentId and DocumentPath read as empty until
            ' the new load finishes.
            Properties("Runtime_Document_ID").Value = Nothing
            Properties("Runtime_File_Path").Value = Nothing
            m_DocumentFilePathForPreview = Nothing
            Dim generation As Integer = Interlocked.Increment(m_LoadGeneration)
            ' The continuation runs on the synchronization context current at the time of the
            ' call, so the viewer control is touched there, and it runs whether or not the task
            ' failed.
            Task.Factory.StartNew(Sub() RunLoad(generation, Sub()
                                                                Properties("Runtime_Document_ID").Value = Nothing
                                                                m_DocumentFilePathForPreview = Nothing
                                                                ' Example: two quick calls capture generations 1 and
                                                                ' 2; if the first task starts after the second
                                                                ' increment, RunLoad skips it and its continuation
                                                                ' does not load either.
                                                                LoadDocumentByOwnerId(itemId, sqlRestriction)
                                                            End Sub)).ContinueWith(Sub() LoadDocumentFromPathIfCurrent(generation), TaskScheduler.FromCurrentSynchronizationContext())
        End If
    End Sub


    Public Sub LoadDocument(ByVal newDocumentId As Long)
        If newDocumentId <> 0 Then
            ' Set at once so DocumentId reflects the request, and set again inside the task,
            ' because an earlier load that already holds the lock can change it.
            Properties("Runtime_Document_ID").Value = newDocumentId
            Properties("Runtime_File_Path").Value = Nothing
            m_DocumentFilePathForPreview = Nothing
            Dim generation As Integer = Interlocked.Increment(m_LoadGeneration)
            Task.Factory.StartNew(Sub() RunLoad(generation, Sub()
                                                                Properties("Runtime_Document_ID").Value = newDocumentId
                                                                LoadDocumentById()
                                                            End Sub)).ContinueWith(Sub() LoadDocumentFromPathIfCurrent(generation), TaskScheduler.FromCurrentSynchronizationContext())
        End If
    End Sub

    Public ReadOnly Property DocumentId As Long
        Get
            Return Properties("Runtime_Document_ID").Value
        End Get
    End Property

    Public Property DocumentPath As String
        Get
            Dim filePath As String = Properties("Runtime_File_Path").Value
            ' When no explicit file path is set, the copy path from an ID or owner load is
            ' exposed.
            If String.IsNullOrEmpty(filePath) AndAlso Not String.IsNullOrEmpty(m_DocumentFilePathForPreview) Then
                filePath = m_DocumentFilePathForPreview
            End If
            Return filePath
        End Get
        Set(ByVal value As String)
            Properties("Runtime_File_Path").Value = value
            If Not String.IsNullOrEmpty(value) Then
                ' Bumping the generation stops pending ID or owner continuations from loading the
                ' viewer, and this path is then loaded synchronously on the caller's thread.
                Interlocked.Increment(m_LoadGeneration)
                m_DocumentFilePathForPreview = value
                Properties("Runtime_Document_ID").Value = Nothing
                LoadDocumentFromPath()
            End If
        End Set
    End Property

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Properties.Add("Runtime_Document_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
        Properties.Add("Runtime_File_Path", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
    End Sub


    Private Sub RunLoad(ByVal generation As Integer, ByVal load As Action)
        SyncLock m_LoadLock
            ' A CompareExchange with equal values acts as an atomic read of the current
            ' generation.
            If generation = Interlocked.CompareExchange(m_LoadGeneration, 0, 0) Then
                load()
            End If
        End SyncLock
    End Sub

    Private Sub LoadDocumentFromPathIfCurrent(ByVal generation As Integer)
        ' Runs on the synchronization context after the task, so a newer request made in the
        ' meantime suppresses this load.
        If generation = m_LoadGeneration Then
            LoadDocumentFromPath()
        End If
    End Sub

    Private Sub LoadDocumentById()
        Try
            If Me.DocumentId <> 0 Then
                Dim fileDocument As Documents.FileDocument = Nothing
                Try
                    fileDocument = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(Me.DocumentId, BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                    ' The document is opened read-only and a copy of its file supplies the preview
                    ' path; Finally closes the document even when copying fails.
                    m_DocumentFilePathForPreview = fileDocument.GetDocumentCopy()
                Finally
                    If fileDocument IsNot Nothing AndAlso Not fileDocument.IsClosed Then
                        fileDocument.Close()
                    End If
                End Try
            Else
                m_DocumentFilePathForPreview = Nothing
            End If
        Catch ex As Exception
            ' Any failure leaves no preview path, so LoadDocumentFromPath then does nothing.
            m_DocumentFilePathForPreview = Nothing
        End Try
    End Sub

    Private Sub LoadDocumentByOwnerId(ByVal ownerId As Long, ByVal sqlRestriction As String)
        Try
            ' Picks the one linked document whose link item has the newest mutation date;
            ' sqlRestriction is appended as written, as an extra AND condition.
            Dim objectTable As Table = Portal.GetTableNoCacheUpdate("SELECT TOP 1 Document_ID FROM terpDocumentsLinks JOIN terpDocuments ON Document_ID = DocumentLink_Document_ID JOIN tbw2Items ON Item_ID = DocumentLink_ID WHERE DocumentLink_Item_ID = " & ownerId & If(Not String.IsNullOrEmpty(sqlRestriction), " AND " & sqlRestriction, "") & " ORDER BY Item_MutationDate DESC")
            ' With no linked document, the state the caller cleared stays empty.
            If objectTable.RowCount > 0 Then
                Properties("Runtime_Document_ID").Value = CLng(objectTable.GetValue(0, 0))
                LoadDocumentById()
            End If
        Catch ex As Exception
            Properties("Runtime_Document_ID").Value = Nothing
        End Try
    End Sub

    Private Sub LoadDocumentFromPath()
        Try
            If Not String.IsNullOrEmpty(m_DocumentFilePathForPreview) Then
                ' The viewer is looked up by control name on the host; a missing control or a load
                ' error is ignored.
                Dim pdfViewer As Global.Nortavex.Controls.PdfViewerControl = Host.Control("pdfViewerDocumentPreview")
                If Not pdfViewer Is Nothing Then
                    pdfViewer.LoadContent(m_DocumentFilePathForPreview)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
