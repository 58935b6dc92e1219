' Represents one stored version of a document. Each callable action opens the parent document
' read-only through DocumentVersion_Document_ID, hands itself to that document to print, open or
' copy the file, and closes the document in a Finally block. The properties read this version's
' stored columns. The shared delete hook reads the item's GUID before deletion, then queues a
' one-time handler that removes the stored file version once the delete has run.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Filters
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.ParsedInfos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Common
Imports OblaTec.BW2Browser.Infos.BusinessUserInfo


Namespace Documents
Public Class DocumentVersion
    Inherits BusinessSuiteBase

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Overridable Sub PrintDocument()
        ' Close in the Finally block runs even when printing throws.
        Dim document As DocumentBase = CType(Me.OpenItem(Me.Properties("DocumentVersion_Document_ID").Value, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing), DocumentBase)

        Try
            document.PrintDocumentVersion(Me)
        Finally
            document.Close()
        End Try

    End Sub


    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Overridable Sub OpenDocumentCopy()
        Dim document As DocumentBase = CType(Me.OpenItem(Me.Properties("DocumentVersion_Document_ID").Value, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing), DocumentBase)

        Try
            document.OpenDocumentVersionCopy(Me)
        Finally
            document.Close()
        End Try

    End Sub


    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Overridable Sub SaveCopyAs()
        Dim document As DocumentBase = CType(Me.OpenItem(Me.Properties("DocumentVersion_Document_ID").Value, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing), DocumentBase)

        Try
            Dim FilePath As String = ""

            Try
                ' The hourglass is turned off while the modal dialog is shown, then restored in
                ' the Finally block even if the dialog fails.
                Application.EndHourglass()

                FilePath = Me.SaveAsDialog("AttachmentSaveCopyAs", Me.DisplayFilename, "")
            Finally
                Application.Hourglass()
            End Try

            ' An empty path means the dialog was cancelled, so no copy is fetched or written.
            If FilePath <> "" Then

                Dim LocalDocument As String = document.GetDocumentVersionCopy(Me)

                ' File.Copy without overwrite throws if the target exists, so any existing file is
                ' deleted first.
                If System.IO.File.Exists(FilePath) = True Then System.IO.File.Delete(FilePath)
                System.IO.File.Copy(LocalDocument, FilePath)

            End If

        Finally

            document.Close()
        End Try

    End Sub


    Public Overridable Property DocumentHash() As String
        Get
            ' When no hash bytes are stored, the item's GUID is returned as the hash instead.
            If Me.Properties("DocumentVersion_Hashcode").Value Is Nothing Then
                Return Me.GUID
            Else
                Return TextConverter.ByteArrayToText(Me.Properties("DocumentVersion_Hashcode").Value)
            End If
        End Get
        Set(ByVal value As String)
            ' The hash is stored as bytes; the getter converts them back to text with the same
            ' TextConverter.
            Me.Properties("DocumentVersion_Hashcode").Value = TextConverter.TextToByteArray(value)
        End Set
    End Property

    Public Overridable ReadOnly Property DisplayFilename() As String
        Get
            Return Common.StringFunctions.CleanFilename(Me.Properties("DocumentVersion_DisplayFilename").Value)
        End Get
    End Property

    Public Overridable ReadOnly Property Path() As String
        Get
            Return Me.Properties("DocumentVersion_Path").Value
        End Get
    End Property

    Public Function GetPath(ByVal DocumentGUID As String, ByVal DisplayFilename As String) As String
        Dim sPath As String = ""

        ' Document "D", version "V" and name "a.pdf" give "D\V_a.pdf", so versions with the same
        ' display name get different paths.
        sPath = sPath & DocumentGUID & "\" & Me.GUID & "_" & DisplayFilename

        Return sPath
    End Function


    Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BW2Browser.Infos.BusinessObjectInfo, ByVal DeleteInfo As BW2Browser.DeleteInfo)
        Dim t As Table
        Dim sq As String

        ' The GUID is read before the delete, because the item row is no longer available once the
        ' delete has run.
        sq = "SELECT Item_Guid FROM tbw2Items WHERE Item_ID=" & ItemID
        t = DeleteInfo.Portal.GetTableNoCacheUpdate(sq)

        If t.RowCount <> 0 Then
            Dim afterDelete As BW2Browser.DeleteInfo.AfterDeletePerformedEventHandler
            ' The handler captures t and unsubscribes itself after its first run, so the file
            ' version is deleted only once for each DeleteInfo.
            afterDelete = Sub(di As OblaTec.BW2Browser.DeleteInfo)
                              di.Portal.FileServer.DeleteDBFileVersion(t.GetValueAsString(0, "Item_Guid"), Nothing)
                              RemoveHandler di.AfterDeletePerformed, afterDelete
                          End Sub
            AddHandler DeleteInfo.AfterDeletePerformed, afterDelete
        End If
    End Sub

End Class
End Namespace
