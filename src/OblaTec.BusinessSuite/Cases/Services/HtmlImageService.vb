' Keeps images embedded in one HTML property of a business item in step with stored file-document
' attachments. Images are keyed by the document GUID found in img src URLs of the form
' "../<getImageUrl>/<guid>". GetEmbeddedImages loads the current images from the HTML and records
' their keys as already stored. SetEmbeddedImages installs the working set. OnBeforeSave rewrites
' temporary-file src paths into the URL form and turns body tags into div. OnSaveInternal then
' attaches new keys, deletes keys that were dropped, and makes the working set the new stored
' baseline. It does nothing until SetEmbeddedImages has supplied a dictionary.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Documents
Imports Nortavex.Business
Imports Nortavex.Business.CRM.Documents

Namespace Cases.Services
    
    Friend Class HtmlImageService
        
        Private ReadOnly m_BusinessItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem
        
        Private ReadOnly m_fieldName As String
        
        Private ReadOnly m_getImageUrl As String
        
        Public Const ImageTempFilesFolderName As String = "Temp_files"
        
        ''' <summary>
        ''' Nothing means the images were never set, so saving leaves the attachments untouched. The
        ''' dictionary passed to SetEmbeddedImages is stored by reference.
        ''' </summary>
        Private m_Pictures As Dictionary(Of String, Byte()) = Nothing
        
        ''' <summary>
        ''' Keys known to exist as attachments. Saving compares against this set to decide what to
        ''' create and what to delete.
        ''' </summary>
        Private m_ExistedPictures As HashSet(Of String) = New HashSet(Of String)
        
        Public Sub New(ByVal bi As BusinessSuiteBase, ByVal propertyName As String, ByVal getImageUrl As String)
            MyBase.New
            m_BusinessItem = bi
            m_fieldName = propertyName
            m_getImageUrl = getImageUrl
        End Sub
        
        Public ReadOnly Property Portal As BW2Browser.Portal
            Get
                Return m_BusinessItem.Portal
            End Get
        End Property
        
        Public ReadOnly Property PropertyName As String
            Get
                Return m_fieldName
            End Get
        End Property
        
        Public Property Value As Object
            Get
                Return m_BusinessItem.Properties(m_fieldName).Value
            End Get
            Set
                m_BusinessItem.Properties(m_fieldName).Value = value
            End Set
        End Property
        
        Public Function GetEmbeddedImages() As Dictionary(Of String, Byte())
            If m_Pictures IsNot Nothing Then
                ' A new dictionary is returned each time, so adding or removing keys in it does
                ' not change the working set. While nothing is set, every call loads the images
                ' from the database again.
                Return New Dictionary(Of String, Byte())(m_Pictures)
            Else
                Return New Dictionary(Of String, Byte())(Me.InitPictures)
            End If
        End Function
        
        Public Sub OnSaveInternal(ByVal dbs As DBScript)
            If (m_Pictures IsNot Nothing) Then
                ' Creating comes before removing, and the baseline is replaced afterwards, so the
                ' next save compares against what this script has just written.
                Me.CreateDocuments(dbs)
                Me.RemoveOldDocuments(dbs)
                m_ExistedPictures = New HashSet(Of String)(m_Pictures.Keys)
            End If
        End Sub
        
        Public Sub SetEmbeddedImages(ByVal images As Dictionary(Of String, Byte()))
            m_Pictures = images
        End Sub
        
        Public Sub OnBeforeSave()
            Dim htmlValue As String = Me.Value
            
            If Not String.IsNullOrEmpty(htmlValue) Then
                ' Example with getImageUrl "img": src="Temp_files\abc.png" becomes
                ' src="../img/abc". The lazy group 2 stops before the first dot, so the extension
                ' is dropped and only the key stays in the URL.
                htmlValue = Regex.Replace(htmlValue, "src=""(Temp_files\\)(.+?)((\..+?"")|"")", "src=""../" & m_getImageUrl & "/$2""")
                
                ' We need to replace the "body" tag with an arbitrary tag because
                ' if we put the updated htmlBody string into the body tag with 
                ' "document.body.innerHTML = result" the browser will report an 
                ' error (when accessing the "value" property) for an invalid HTML.
                htmlValue = Regex.Replace(htmlValue, "<body[^>]*>", "<div>")
                htmlValue = htmlValue.Replace("</body>", "</div>")
            End If
            
            ' The property is written only when the text actually changed.
            If Not Object.Equals(htmlValue, Me.Value) Then
                Me.Value = htmlValue
            End If
        End Sub
        
        Private Sub RemoveOldDocuments(ByVal dbs As DBScript)
            For Each picture As String In m_ExistedPictures
                ' A key that was stored before but is missing from the working set has its
                ' attachment deleted. A failed lookup or delete is logged, and the loop goes on
                ' with the next key.
                If Not m_Pictures.ContainsKey(picture) Then
                    Dim dels As DeleteInfo = Portal.CreateDeleteInfo(Nothing)
                    Try 
                        Dim pictureID As Long = Portal.GetItemIDbyGUID(picture)
                        Dim docID As Long = Portal.GetItemIDbyGUID(Nortavex.Business.Constants.DocumentManagement.Objects.Document.Guid)
                        dels.DeleteItem(pictureID, docID)
                        Portal.PerformDeleteInfo(dels, dbs)
                    Catch ex As Exception
                        Portal.Trace.Log(ex, String.Format("An embedded picture attachment with guid [{0}] does not exist", picture), Me)
                    End Try
                End If
            Next
        End Sub
        
        Private Sub CreateDocuments(ByVal dbs As DBScript)
            Dim filesManager As IDocumentService = Nortavex.ContainerFactory.GetItem(Of IDocumentService)(Nothing)
            
            For Each entry As KeyValuePair(Of String, Byte()) In m_Pictures
                ' Only keys not yet stored are attached. Keys in both sets are left as they are.
                If Not m_ExistedPictures.Contains(entry.Key) Then
                    
                    Dim extension As String = Path.GetExtension(entry.Key)
                    ' A key with no extension, such as a bare GUID, is stored as ".png".
                    If String.IsNullOrEmpty(extension) Then
                        extension = ".png"
                    End If
                    
                    ' ID 0 means the item is not saved yet. In that case a ResolveID on its
                    ' UniqueId lets the script resolve the new item's ID when it runs.
                    If (m_BusinessItem.ID <> 0) Then
                        filesManager.CreateAttachment(dbs, m_BusinessItem.ID, entry.Key, entry.Value, extension, 0, True)
                    Else
                        filesManager.CreateAttachment(dbs, New ResolveID(m_BusinessItem.UniqueId), entry.Key, entry.Value, extension, 0, True)
                    End If
                End If
            Next
        End Sub
        
        Private Function InitPictures() As Dictionary(Of String, Byte())
            ' Convert.ToString turns a Nothing value into an empty string, which matches nothing
            ' and gives an empty dictionary.
            Dim pictures As Dictionary(Of String, Byte()) = Me.GetPictures(Convert.ToString(Me.Value))
            
            For Each picture As String In pictures.Keys
                m_ExistedPictures.Add(picture)
            Next
            
            Return pictures
        End Function
        
        Public Function GetPictures(ByVal val As String) As Dictionary(Of String, Byte())
            Dim pictures As Dictionary(Of String, Byte()) = New Dictionary(Of String, Byte())
            ' Matching ignores case. For example, <img src="../img/1234"> with getImageUrl "img"
            ' captures "1234" as the key.
            Dim pattern As String = "<img.*?src=""\.\./" & m_getImageUrl & "/(.*?)"""
            Dim matches As MatchCollection = Regex.Matches(val, pattern, RegexOptions.IgnoreCase)
            
            If (matches.Count <= 0) Then
                Return pictures
            End If
            
            For Each match As Match In matches
                If match.Success Then
                    Dim guid As String = match.Groups(1).Value
                    Dim doc As FileDocument = Nothing
                    
                    Try 
                        Dim docID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(guid)
                        
                        doc = CType(BW2Browser.Portal.CurrentInstance.OpenItem(docID, 0, Nothing),FileDocument)
                        
                        ' If the same GUID appears in two img tags, Add throws on the second one.
                        ' That exception is logged, and the document opened for it is still closed
                        ' in Finally.
                        pictures.Add(guid, doc.GetBytes)
                    Catch ex As Exception
                        Portal.Trace.Log(ex, "Failed CreateAttachment", Nothing)
                    Finally
                        If (Not doc Is Nothing) Then
                            doc.Close
                        End If
                    End Try
                End If
            Next
            
            Return pictures
        End Function
    End Class
End Namespace
