Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Messages

Namespace BusinessObjects

    ''' <summary>
    ''' Provides access to attachments stored independently from the parent item. 
    ''' The item and its attachments may be saved at different times.
    ''' </summary>
    Public Interface AttachmentManager
        ''' <summary>
        ''' All attachments belonging to the specified item will be deleted.
        ''' </summary>
        ''' <param name="ItemIDs">The preceeding parent items</param>
        ''' <param name="DeleteInfo">Allows to track a successful deletion by adding DeletedID Statements to dbs.</param>
        ''' <remarks>
        ''' This routine must only return attachments it was responsible. The AttachmentsTable is 
        ''' capable of containing all kind of attachments.
        ''' </remarks>
        Sub OnDeleteParentItems(ByVal ItemIDs() As Long, ByVal DeleteInfo As DeleteInfo)
        ''' <summary>
        ''' All attachments belonging to the parent items returned by the given sub-select will be deleted.
        ''' </summary>
        ''' <param name="SelectItemIDSubQuery">The SQL subselect statement that returns the preceding item IDs.</param>
        ''' <param name="dbs"></param>
        ''' <remarks>
        ''' This routine deletes all attachments belonging to the parent items returned by the given sub-select.
        ''' </remarks>
        Sub OnDeleteParentItemsSQL(ByVal SelectItemIDSubQuery As String, ByVal dbs As DBScript)
        ''' <summary>
        ''' The SQL-statement getting all attachment items belonging to the given parent item ID.
        ''' </summary>
        ''' <param name="itemID">The preceeding parent item</param>
        ''' <param name="BOI">The BusinessObjectInfo of the attachments</param>
        ''' <returns>The SQL command</returns>
        ''' <remarks>
        ''' </remarks>
        Function OnGetAttachedItemsSQL(ByVal itemID As Long, ByVal BOI As BusinessObjectInfo) As String

        ''' <summary>
        ''' Retrieves the server-side Attachment data if Me.Items is requested.
        ''' </summary>
        ''' <param name="attachment">A record of the table</param>
        ''' <param name="t">The Table containing the item information</param>
        ''' <param name="index">Row index in table</param>
        ''' <remarks></remarks>
        Sub OnSetAttachedItem(ByRef attachment As BusinessItem.AttachmentStruct, ByVal t As Tools.Table, ByVal index As Integer)

        ''' <summary>
        ''' Creates a new AttachmentItem.
        ''' </summary>
        ''' <param name="parent">Business item that should be attached.</param>
        ''' <remarks></remarks>
        Function CreateAttachmentItem(Optional ByVal parent As BusinessItem = Nothing) As AttachmentItem

        ''' <summary>
        ''' Create a new AttachmentItem
        ''' </summary>
        ''' <param name="parent"></param>
        ''' <param name="suppressSubrequests"></param>
        ''' <param name="documentGuid">The unique identifier that will be automatically assigned to the Documenthash</param>
        ''' <returns></returns>
        Function CreateAttachmentItem(ByVal parent As IAttachmentParent, ByVal suppressSubrequests As Boolean, documentGuid As String) As AttachmentItem

        ''' <summary>
        ''' Identifies the business object that attachments handled by this manager belong to.
        ''' </summary>
        ReadOnly Property AttachmentBusinessObjectGuid As String

        Function GetAttachment(ByVal AttachmentOf_Item_ID As Long, Optional ByVal filename As String = "") As AttachmentItem

        ''' <summary>
        ''' Indicates whether the specified item is locked in the AttachmentManager
        ''' </summary>
        ''' <param name="ItemID">The busy state change checked</param>
        ''' <returns></returns>
        Function IsBusy(ByVal ItemID As Long) As Boolean

        ''' <summary>
        ''' If set to true, allows the AttachmentManager to do CleanupCachedDocuments in background
        ''' periodically in order to free up memory and disk space. Default is <c>true</c>. Set to <c>false</c>
        ''' if the manager is used outside the client process.
        ''' </summary>
        Property AllowBackgroundProcessing As Boolean

        ''' <summary>
        ''' Cleans up the cached and potentially open documents. This method evaluates the current state of the 
        ''' manager and cleans up the cached documents according to the cleanup policy.
        ''' <example>
        ''' <code>ApplicationContext.Current.AttachmentManager.CleanupCachedDocuments(New AttachmentManager.CleanupPolicy(False, New TimeSpan(0, 12, 0, 0), True))</code>
        ''' This example shows how to execute clean-up manually.
        ''' </example>
        ''' </summary>
        ''' <param name="policy">Clean-up policy defining clean-up rules</param>
        Sub CleanupCachedDocuments(ByVal policy As AttachmentManager.CleanupPolicy)

        ''' <summary>
        ''' Class defining document clean-up policy. See <see cref="BusinessObjects.AttachmentManager.CleanupCachedDocuments"/>.
        ''' </summary>
        Class CleanupPolicy
            ''' <summary>
            ''' Specifies whether all the documents should be cleaned up or only those that were not used recently.
            ''' </summary>
            Public ReadOnly ClearAll As Boolean

            ''' <summary>
            ''' Specifies whether to clean-up the documents from the cache directory.
            ''' </summary>
            Public ReadOnly CleanDocumentCache As Boolean

            ''' <summary>
            ''' Indicates the time span the documents should be kept if they were used within this timespan. Only applicable if ClearAll is set ot False.
            ''' </summary>
            Private ReadOnly LastUsedWithin As TimeSpan

            ''' <summary>
            ''' Initializes new instance of the <seealso cref="BusinessObjects.AttachmentManager.CleanupPolicy"/> class. 
            ''' </summary>
            ''' <param name="ClearAll">Specifies whether all the documents should be cleaned up or only those that were not used recently</param>
            ''' <param name="LastUsedWithin">Indicates the time span the documents should be kept if they were used within this timespan. Only applicable if ClearAll is False.</param>
            ''' <param name="CleanDocumentCache">Specifies the clean-up scope. If set to <c>true</c>, 
            ''' all the documents are deleted i.e. all the documents are lost and the underlying AttachmentItem instances 
            ''' are no longer linked to any document files. If set to false, the method deletes only the locak copies and 
            ''' the documents may be refetched from the server upon request.</param>
            Public Sub New(ByVal ClearAll As Boolean, ByVal LastUsedWithin As TimeSpan, Optional ByVal CleanDocumentCache As Boolean = False)
                ' All fields are ReadOnly, so a policy never changes after construction.
                Me.ClearAll = ClearAll
                ' Negative spans are clamped to zero. The documented example New TimeSpan(0, 12,
                ' 0, 0) keeps documents used within the last 12 hours.
                Me.LastUsedWithin = New TimeSpan(Math.Max(LastUsedWithin.Ticks, 0))
                Me.CleanDocumentCache = CleanDocumentCache
            End Sub

            ''' <summary>
            ''' The oldest possible possible timespot of the documents to be kept after cleanup. 
            ''' </summary>
            Public ReadOnly Property LastAccessTime As Date
                Get
                    ' Recomputed from Date.Now on every read, so two reads differ. At 14:00 with
                    ' 12 hours it returns 02:00 the same day; read it once per pass for one
                    ' consistent cutoff.
                    Return Date.Now.Add(-LastUsedWithin)

                End Get
            End Property
        End Class


        ''' <summary>
        ''' Event that is raised every time the item changes its state
        ''' </summary>
        ''' <param name="ItemID">Indicates which item has changed its busy state. 
        ''' May be 0 if it is actually unknown which item was changed when the handler is attached. </param>
        ''' <param name="busy">Indicates whether the item is busy</param>
        Event BusyStateChanged(ByVal ItemID As Long, ByVal busy As Boolean)
    End Interface
End Namespace
