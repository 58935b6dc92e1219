' Implements IConverterPortalStorage by sending each save, close, attachment and action-history
' call into the one DBScript given at construction. All of these writes therefore go into the same
' script instead of being carried out separately. Nothing here executes the script; the caller
' that holds it decides when it runs.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business.CRM.Documents


Namespace Activities

    Public Class ConverterPortalStorage
        Implements IConverterPortalStorage
        ''' <summary>
        ''' Shared by every method; the caller keeps it and runs it.
        ''' </summary>
        Protected ReadOnly dbScript As DBScript

        Public Sub New(ByVal dbs As DBScript)
            Me.dbScript = dbs
        End Sub

        ''' <summary>
        ''' ignoreRequiredValues is handed on unchanged to the item's own save.
        ''' </summary>
        Public Sub SaveAndClose(ByVal businessItem As BusinessItem, Optional ByVal ignoreRequiredValues As Boolean = False) Implements IConverterPortalStorage.SaveAndClose
            businessItem.SaveAndCloseToDBScript(dbScript, ignoreRequiredValues)
        End Sub

        Public Sub SaveToDBScript(ByVal businessItem As BusinessItem) Implements IConverterPortalStorage.SaveToDBScript
            ' Always passes False as the second argument of the item's save.
            businessItem.SaveToDBScript(dbScript, False)
        End Sub

        Public Sub CloseToDBScript(ByVal businessItem As BusinessItem) Implements IConverterPortalStorage.CloseToDBScript
            businessItem.CloseToDBScript(dbScript)
        End Sub

        Public Function CreateAttachment(itemID As Object, filename As String, Optional userID As Long = 0, Optional itemGuid As String = Nothing, Optional fileExtension As String = Nothing) As String Implements IConverterPortalStorage.CreateAttachment
            ' Resolves the document service from the container on each call and returns the Guid
            ' of the attachment it creates in this script.
            Return Nortavex.ContainerFactory.GetItem(Of IDocumentService)().CreateAttachment(dbScript, itemID, filename, userID, itemGuid, fileExtension).Guid
        End Function

        Public Sub AddActionHistoryEntry(itemGuid As String, captionKey As String, Optional openId As Long? = Nothing) Implements IConverterPortalStorage.AddActionHistoryEntry
            dbScript.AddActionHistoryEntry(itemGuid, captionKey, openId)
        End Sub

        ''' <summary>
        ''' Overload keyed by item id instead of GUID; both overloads forward openId unchanged.
        ''' </summary>
        Public Sub AddActionHistoryEntry(itemId As Long, captionKey As String, Optional openId As Long? = Nothing) Implements IConverterPortalStorage.AddActionHistoryEntry
            dbScript.AddActionHistoryEntry(itemId, captionKey, openId)
        End Sub

        Public Sub DeleteActionHistoryEntry(itemId As Long, captionKey As String) Implements IConverterPortalStorage.DeleteActionHistoryEntry
            dbScript.DeleteActionHistoryEntry(itemId, captionKey)
        End Sub

        Public Sub AddSingleActionHistoryEntry(itemId As Long, captionKey As String, Optional openId As Long? = Nothing) Implements IConverterPortalStorage.AddSingleActionHistoryEntry
            dbScript.AddSingleActionHistoryEntry(itemId, captionKey, openId)
        End Sub
    End Class

End Namespace
