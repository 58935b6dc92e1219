' Declares the storage operations a converter portal uses to persist business items, attach files
' and record action history. Saving goes either through SaveAndClose, which can skip
' required-value checks, or through the DBScript pair. History entries are addressed by item GUID
' or by numeric item ID.
Namespace Activities
    Public Interface IConverterPortalStorage
        Sub SaveAndClose(ByVal businessItem As BW2Browser.BusinessObjects.BusinessItem, Optional ignoreRequiredValues As Boolean = False)

        Sub SaveToDBScript(ByVal businessItem As BW2Browser.BusinessObjects.BusinessItem)

        Sub CloseToDBScript(ByVal businessItem As BW2Browser.BusinessObjects.BusinessItem)

        Function CreateAttachment(ByVal itemID As Object, ByVal filename As String, Optional userID As Long = 0, Optional itemGuid As String = Nothing, Optional fileExtension As String = Nothing) As String
        Sub AddActionHistoryEntry(itemGuid As String, captionKey As String, Optional openId As Long? = Nothing)
        Sub AddActionHistoryEntry(itemId As Long, captionKey As String, Optional openId As Long? = Nothing)
        Sub AddSingleActionHistoryEntry(itemId As Long, captionKey As String, Optional openId As Long? = Nothing)
        Sub DeleteActionHistoryEntry(itemId As Long, captionKey As String)
    End Interface
End Namespace
