' A business item that records a document attached as an accounting source to another item,
' storing the document reference plus a snapshot of the document and the source item. New records
' are built through CreateAccountingSourceDocument, which fills the fields from both objects. Once
' saved, a record is opened read-only, and OnBeforeSave refuses changes to the listed properties.
' ArchiveDocuments copies the referenced files into a folder the user picks and flags each record
' as archived. OnDeleteItem allows deletion only when the source item agrees.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.CMS
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.ObjectModel

Namespace Documents

    Public Class AccountingSourceDocument
        Inherits BusinessItem

#Region "Constants"

        ''' <summary>
        ''' The list of properties which are read-only
        ''' </summary>
        Private Shared ReadOnly ReadOnlyPropertyNames() As String = {"AccountingSourceDocument_Document_ID", _
                                                                "AccountingSourceDocument_Date", _
                                                                "AccountingSourceDocument_Name", _
                                                                "AccountingSourceDocument_Type", _
                                                                "AccountingSourceDocument_Size", _
                                                                "AccountingSourceDocument_Personnel_ID", _
                                                                "AccountingSourceDocument_Item_ID", _
                                                                "AccountingSourceDocument_Item_BOID", _
                                                                "AccountingSourceDocument_SourceItem_Date", _
                                                                "AccountingSourceDocument_SourceItem_Summary"}

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Factory pattern for accounting source documents
        ''' </summary>
        Public Shared Function CreateAccountingSourceDocument(ByVal sourceDocument As OblaTec.BusinessSuite.Documents.DocumentBase, ByVal sourceItem As IAttachmentAccountingSourceDocument) As AccountingSourceDocument
            ' Creates an unsaved record; FillOutProperties throws for any record that already has
            ' an ID.
            Dim accountingSourceDocument As AccountingSourceDocument = CType(sourceDocument.Portal.CreateItem(Nortavex.Business.Constants.DocumentManagement.Objects.AccountingSourceDocument.Guid, False), AccountingSourceDocument)
            accountingSourceDocument.FillOutProperties(sourceDocument, sourceItem)
            Return accountingSourceDocument
        End Function

        ''' <summary>
        ''' Copies the documents of the selected source documents into a chosen folder and marks them as archived
        ''' </summary>
        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ArchiveDocuments(ByVal aci As ActionCallerInfo)
            ' A failure stops the remaining items; it is logged and shown in a message box. Items
            ' processed before the failure stay copied and archived.
            Try
                ' Ask for output folder
                Dim PIFolder As String = FileDialog.ChooseFolder("", "Choose Folder", Environment.SpecialFolder.Desktop, True)

                ' An empty or null folder ends the action before any item is opened.
                If String.IsNullOrEmpty(PIFolder) Then
                    Exit Sub
                End If

                Dim relatedItems() = aci.RelatedItemIDRange
                For Each itemID As Int64 In relatedItems
                    Dim documentManagementItem As AccountingSourceDocument = Portal.CurrentInstance.OpenItem(itemID, Constants.DocumentManagement.Objects.AccountingSourceDocument.Id, BusinessItem.OpenStyle.OpenForWrite)
                    Try
                        ' Tries the name without a suffix first, then _1, _2 and so on. For
                        ' example, if "X.pdf" and "X_1.pdf" both exist, the loop tries index 1 and
                        ' then 2, and the copy goes to "X_2.pdf".
                        Dim sourceItemFullPath As String = IO.Path.Combine(PIFolder, documentManagementItem.GetArchiveFileName(0))
                        Dim index As Integer = 1

                        While IO.File.Exists(sourceItemFullPath)
                            sourceItemFullPath = IO.Path.Combine(PIFolder, documentManagementItem.GetArchiveFileName(index))
                            index += 1
                        End While

                        Dim documentID As Int64 = documentManagementItem.Properties("AccountingSourceDocument_Document_ID").ValueAsInt64
                        ' A record without a document ID aborts the whole action through the outer
                        ' Catch.
                        If documentID = 0 Then
                            Throw New InvalidOperationException(String.Format("Source document {0} refers to a document with id 0", itemID))
                        End If

                        Dim fileDocument As FileDocument = Nothing
                        Try
                            fileDocument = CType(Portal.CurrentInstance.OpenItem(documentID, BusinessItem.OpenStyle.OpenReadOnly, Nothing), FileDocument)
                            IO.File.Copy(fileDocument.GetDocumentCopy, sourceItemFullPath)
                            ' Clears the read-only attribute that the copied file may carry,
                            ' leaving its other attributes unchanged.
                            IO.File.SetAttributes(sourceItemFullPath, IO.File.GetAttributes(sourceItemFullPath) And Not IO.FileAttributes.ReadOnly)
                        Finally
                            If fileDocument IsNot Nothing Then fileDocument.Close()
                        End Try

                        ' Set only after the copy succeeded; if the copy throws, the Finally below
                        ' closes the record without saving.
                        documentManagementItem.Properties("AccountingSourceDocument_IsArchived").ManagedValue = True
                        documentManagementItem.SaveAndClose()
                    Finally
                        ' After SaveAndClose the item is already closed; this branch only runs on
                        ' the failure path.
                        If documentManagementItem IsNot Nothing AndAlso Not documentManagementItem.IsClosed Then
                            documentManagementItem.Close()
                        End If
                    End Try
                Next
            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log(ex)
                Portal.CurrentInstance.Application.StartItem.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly)
            End Try
        End Sub

#End Region


#Region "Overriden methods"
        ''' <summary>
        ''' Implements OnCreate
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Extra string property for the GUID of the source item's business object; it is
            ' filled only for records that already have an ID.
            Properties.Add("AccountingSourceDocument_Item_BusinessObject_Guid", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            If ID <> 0 Then
                ' A failed GUID lookup is ignored and leaves the property empty.
                Try
                    Properties("AccountingSourceDocument_Item_BusinessObject_Guid").ManagedValue = Portal.GetItemGUIDbyID(Properties("AccountingSourceDocument_Item_BOID").ValueAsInt64)
                Catch
                End Try
                ' Saved records become read-only; new records stay writable so FillOutProperties
                ' can set them.
                [ReadOnly] = True
            End If
        End Sub

        ''' <summary>
        ''' View the Document
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub ViewDocument()
            ' Opens the referenced document read-only and runs its default action when the stored
            ' ID is nonzero.
            Dim DocumentID As Int64 = Properties("AccountingSourceDocument_Document_ID").ValueAsInt64
            If DocumentID Then
                OpenItem(DocumentID, BusinessItem.OpenStyle.OpenReadOnly, Nothing).InvokeDefaultAction()
            End If
        End Sub

        ''' <summary>
        ''' Gets the file name to use for archiving documents
        ''' </summary>
        Private Function GetArchiveFileName(ByVal i As Integer) As String
            ' Builds "<item text>_<yyyy_MM_dd>_<summary>". Splitting on invalid file name
            ' characters and joining with "_" replaces each such character with an underscore; two
            ' adjacent ones give "__".
            Dim archiveFileName As String = Portal.Cache.GetItemTextMedium(Properties("AccountingSourceDocument_Item_BOID").ValueAsInt64) & "_" &
                        Properties("AccountingSourceDocument_SourceItem_Date").ValueAsDateTime.ToString("yyyy_MM_dd") & "_" &
                        Properties("AccountingSourceDocument_SourceItem_Summary").ValueAsString
            archiveFileName = String.Join("_", archiveFileName.Split(IO.Path.GetInvalidFileNameChars()))

            ' The suffix is added after sanitizing and before the type, so the type always ends
            ' the name; it is appended with no separator.
            If i > 0 Then archiveFileName &= "_" & i.ToString

            archiveFileName &= Properties("AccountingSourceDocument_Type").ValueAsString

            Return archiveFileName
        End Function

        ''' <summary>
        ''' Implements OnBeforeSave
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            ' For saved records, a change to any listed property cancels the save by throwing, not
            ' through Cancel. Properties not in the list, such as
            ' AccountingSourceDocument_IsArchived, can still be saved.
            MyBase.OnBeforeSave(Cancel)

            If ID Then
                For Each ReadOnlyPropertyName As String In ReadOnlyPropertyNames
                    If Me.Properties(ReadOnlyPropertyName).HasChanged Then
                        Throw New Exception("Operation cancelled")
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Implements OnDeleteItem
        ''' </summary>
        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
            ' Deletion is decided by the source item: it must implement
            ' IAttachmentAccountingSourceDocument, or be a sales or purchase DocumentBase that
            ' gets wrapped. If neither applies, or the item refuses, a BW2SecurityException stops
            ' the delete. The values are read straight from the table without opening this record.
            Dim table = DeleteInfo.Portal.GetTableNoCacheUpdate($"select AccountingSourceDocument_Item_ID, AccountingSourceDocument_Item_BOID, AccountingSourceDocument_Document_ID from terpAccountingSourceDocuments where AccountingSourceDocument_ID = {ItemID}")
            Dim sourceItemId As Int64 = Convert.ToInt64(table.GetValue("AccountingSourceDocument_Item_ID"))
            Dim sourceItemBoid As Int64 = Convert.ToInt64(table.GetValue("AccountingSourceDocument_Item_BOID"))

            ' Opened read-only only to ask for permission; the Finally always closes it.
            Dim sourceItem As BusinessItem = DeleteInfo.Portal.OpenItem(sourceItemId, sourceItemBoid, BusinessItem.OpenStyle.OpenReadOnly)
            Try
                Dim attachmentSourceDocument As IAttachmentAccountingSourceDocument = TryCast(sourceItem, IAttachmentAccountingSourceDocument)
                If attachmentSourceDocument Is Nothing AndAlso TypeOf sourceItem Is SalesPurchaseBase.Documents.DocumentBase Then
                    ' Sales and purchase documents that don't implement the interface are wrapped
                    ' so they can answer CanDeleteSourceDocument.
                    attachmentSourceDocument = New SalesPurchaseBase.Documents.SalesDocumentSourceDocumentItem(CType(sourceItem, SalesPurchaseBase.Documents.DocumentBase))
                End If

                If attachmentSourceDocument Is Nothing Then
                    Throw New BW2SecurityException("no delete permission")
                Else
                    Dim sourceDocumentId As Int64 = Convert.ToInt64(table.GetValue("AccountingSourceDocument_Document_ID"))
                    If Not attachmentSourceDocument.CanDeleteSourceDocument(sourceDocumentId) Then
                        Throw New BW2SecurityException("no delete permission")
                    End If
                End If
            Finally
                If sourceItem IsNot Nothing AndAlso Not sourceItem.IsClosed Then
                    sourceItem.Close()
                End If
            End Try

        End Sub


#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Fills out the properties of a new source document record from the document and the item it is attached to
        ''' </summary>
        Private Sub FillOutProperties(ByVal sourceDocument As OblaTec.BusinessSuite.Documents.DocumentBase, ByVal sourceItem As IAttachmentAccountingSourceDocument)
            ' Only unsaved records may be filled. When the document or the source item has no ID
            ' yet, a ResolveID built from its unique id is stored instead of a numeric ID.
            If Me.ID <> 0 Then
                Throw New InvalidOperationException("It is not allowed to delete modify source document records")
            End If

            If sourceDocument.ID <> 0 Then
                Me.Properties("AccountingSourceDocument_Document_ID").Value = sourceDocument.ID
            Else
                Me.Properties("AccountingSourceDocument_Document_ID").Value = New ResolveID(sourceDocument.UniqueId)
            End If
            ' Name, type, size and personnel are copied from the document's Document_* properties
            ' at creation time.
            Me.Properties("AccountingSourceDocument_Name").Value = sourceDocument.Properties("Document_Name").ValueAsString
            Me.Properties("AccountingSourceDocument_Type").Value = sourceDocument.Properties("Document_Type").ValueAsString
            Me.Properties("AccountingSourceDocument_Size").Value = sourceDocument.Properties("Document_Size").ValueAsInt32
            Me.Properties("AccountingSourceDocument_Personnel_ID").Value = sourceDocument.Properties("Document_Personnel_ID").ValueAsInt64
            Dim sourceItemUniqueId As ItemUniqueId = sourceItem.UniqueId
            If sourceItemUniqueId.Id <> 0 Then
                Me.Properties("AccountingSourceDocument_Item_ID").Value = sourceItemUniqueId.Id
            Else
                Me.Properties("AccountingSourceDocument_Item_ID").Value = New ResolveID(sourceItemUniqueId)
            End If
            ' The BOID is taken from the unique id even when the item's numeric ID is still 0.
            Me.Properties("AccountingSourceDocument_Item_BOID").Value = sourceItemUniqueId.Boid
            Me.Properties("AccountingSourceDocument_SourceItem_Date").Value = sourceItem.DocumentDate
            Me.Properties("AccountingSourceDocument_SourceItem_Summary").Value = sourceItem.Summary
        End Sub

#End Region


    End Class

End Namespace
