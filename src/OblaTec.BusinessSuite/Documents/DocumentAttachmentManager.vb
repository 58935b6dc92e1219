' Manages document attachments for a portal. Construction marks items whose attachment documents
' are locked, then prunes cached document folders on a background task, and OnExit repeats that
' pruning. When parent items are deleted, it builds database script steps that remove their
' attachment documents and links. It also queries and opens attached documents and walks
' parent/child tables. The ItemCreated and ItemDelete handlers only record attachment item IDs;
' ServerEventUpdateComplete later applies them to the windowed items and clears both sets.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business.Constants
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business
Imports OblaTec.BW2Global

Namespace Documents
    Public Class DocumentAttachmentManager
        Inherits AttachmentManagerBase

        ''' <summary>
        ''' Retention in days for interactive sessions when the registry value is negative.
        ''' </summary>
        Private Const DefaultCleanUpTimeInDays As Integer = 14
        ''' <summary>
        ''' Retention in days when the application is not interactive, whatever the registry holds.
        ''' </summary>
        Private Const DefaultServiceCleanUpTimeInDays As Integer = 1

        Private WithEvents m_app As OblaTec.BW2Browser.Application
        Private WithEvents m_portal As Portal
        ''' <summary>
        ''' Used as a set of attachment item IDs (the value 1 is never read). ItemCreated fills it,
        ''' and ServerEventUpdateComplete consumes and clears it.
        ''' </summary>
        Private m_AttachmentsToCheck As New Hashtable
        ''' <summary>
        ''' Same set pattern as m_AttachmentsToCheck, but for deleted attachment items.
        ''' </summary>
        Private m_AttachmentsToDelete As New Hashtable


        ''' <summary>
        ''' An interactive session uses the registry value, and 0 is accepted as a valid retention.
        ''' A negative value such as -1 falls back to 14 days.
        ''' </summary>
        Private ReadOnly Property CleanUpTimeInDays As Integer
            Get
                If Portal.Application.Interactive = False Then
                    Return DefaultServiceCleanUpTimeInDays
                Else
                    Dim timeInDays As Integer = Constants.DocumentManagement.Registry.DeleteTemporaryFilesAfterDays.Value
                    If timeInDays >= 0 Then Return timeInDays Else Return DefaultCleanUpTimeInDays
                End If
            End Get
        End Property


        ''' <summary>
        ''' Both event sources are assigned before Init runs. The cleanup is only started on a task,
        ''' so the constructor returns without waiting and the cleanup runs alongside later work.
        ''' </summary>
        Public Sub New(portal As Portal)
            MyBase.New(portal)

            m_portal = portal
            m_app = portal.Application

            Init()

            ' Uses the same policy arguments as OnExit. The retention comes from
            ' CleanUpTimeInDays, read when the task runs.
            Task.Factory.StartNew(Sub() CleanupCachedDocuments(New AttachmentManager.CleanupPolicy(False, TimeSpan.FromDays(CleanUpTimeInDays), False)))
        End Sub


        ''' <summary>
        ''' Reads the IDs of items linked to attachment documents that have a lock user, and passes
        ''' each one to ModifyBusy with True. An item linked to several locked attachments is passed
        ''' once per row.
        ''' </summary>
        Public Sub Init()
            Dim t As Tools.Table = Portal.GetTableNoCacheUpdate("SELECT DocumentLink_Item_ID FROM terpDocumentsLinks INNER JOIN terpDocuments ON Document_ID=DocumentLink_Document_ID WHERE Document_IsAttachment=1 AND Document_Lock_User_ID IS NOT NULL")
            For i As Integer = 0 To t.RowCount - 1
                ModifyBusy(CType(t.GetValue(i, 0), Long), True)
            Next
        End Sub

        ''' <summary>
        ''' Runs the same cleanup as the constructor, but synchronously on the calling thread.
        ''' </summary>
        Protected Overrides Sub OnExit()
            CleanupCachedDocuments(New AttachmentManager.CleanupPolicy(False,
                                   TimeSpan.FromDays(CleanUpTimeInDays), False))

        End Sub

        ''' <summary>
        ''' Unless ClearAll is set, first loads the GUIDs of all locked documents. If that query
        ''' fails, tDocs stays Nothing and the CheckedOut folders are left alone. Copy, temp and
        ''' short folders are always pruned by the policy. With ClearAll, the CheckedOut folders are
        ''' emptied without a policy, so every file goes. Otherwise a CheckedOut subfolder is
        ''' deleted recursively only when its lower-cased name is not a locked item GUID.
        ''' </summary>
        Public Overrides Sub CleanupCachedDocuments(policy As AttachmentManager.CleanupPolicy)
            Dim tDocs As Tools.Table
            If policy.ClearAll = False Then
                Try
                    tDocs = Portal.GetTableNoCacheUpdate("SELECT Item_Guid FROM tbw2Items INNER JOIN terpDocuments ON Item_ID=Document_ID WHERE Document_Lock_User_ID IS NOT NULL")
                Catch
                End Try
            End If
            ' An exception here abandons the remaining folders, but the report temp files below
            ' are still deleted.
            Try

                ' Paths under the base path, the user's documents folder, the portal temp path
                ' without its trailing slash, and both short paths.
                For Each folder As String In New String() {GetDocumentBasePath() & "Copy",
                    Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BW2_Documents\Copy",
                    Portal.TempPath.TrimEnd("/\".ToCharArray), GetDocumentShortPath(), GetDocumentShortCopyPath()}
                    DeleteSubdirectories(folder, policy)
                Next
                Dim paths As String() = New String() {GetDocumentBasePath() & "CheckedOut", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BW2_Documents\CheckedOut"}
                If policy.ClearAll Then
                    For Each path As String In paths
                        DeleteSubdirectories(path)
                    Next
                ElseIf tDocs IsNot Nothing Then
                    For Each path As String In paths
                        Dim di As New IO.DirectoryInfo(path)
                        If di.Exists Then
                            For Each dSub In di.GetDirectories
                                ' GetRowIndex returns a negative value when column 0 holds no
                                ' matching GUID, so only folders of documents that are no longer
                                ' locked are removed.
                                If tDocs.GetRowIndex(dSub.Name.ToLower(Globalization.CultureInfo.InvariantCulture), 0) < 0 Then
                                    Try
                                        dSub.Delete(True)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try

            ' Runs whether or not the folder cleanup succeeded.
            Reports.ReportEngine.DeleteTemporaryFiles(Portal)
        End Sub

        ''' <summary>
        ''' Goes one level deep only. Each immediate subfolder has its qualifying files deleted and
        ''' is removed once empty. The top folder's files are filtered too, but the folder itself is
        ''' kept. A subfolder that still holds a nested folder stays. An empty or missing path does
        ''' nothing.
        ''' </summary>
        Private Sub DeleteSubdirectories(path As String, Optional policy As AttachmentManager.CleanupPolicy = Nothing)
            If Not String.IsNullOrEmpty(path) Then
                Dim di As New IO.DirectoryInfo(path)
                If di.Exists Then
                    For Each sd As IO.DirectoryInfo In di.GetDirectories
                        DeleteFilesInDirectory(sd, True, policy)
                    Next
                    DeleteFilesInDirectory(di, False, policy)
                End If
            End If
        End Sub

        Private Sub DeleteFilesInDirectory(d As IO.DirectoryInfo, deleteDirectoryIfEmpty As Boolean, policy As AttachmentManager.CleanupPolicy)
            For Each fi As IO.FileInfo In d.GetFiles
                ' A Nothing policy deletes every file. Otherwise a file goes if ClearAll or
                ' CleanDocumentCache is set, or if it was last accessed before
                ' policy.LastAccessTime. Per-file failures are ignored, so locked files just stay
                ' behind.
                If policy Is Nothing OrElse policy.ClearAll OrElse policy.CleanDocumentCache OrElse fi.LastAccessTime < policy.LastAccessTime Then
                    Try
                        ' FileInfo.Delete refuses read-only files, so the read-only flag is
                        ' cleared first.
                        If fi.Attributes And IO.FileAttributes.ReadOnly Then fi.Attributes = fi.Attributes And Not IO.FileAttributes.ReadOnly
                        fi.Delete()
                    Catch
                    End Try
                End If
            Next
            ' GetFileSystemInfos counts both files and folders, and Delete(False) is
            ' non-recursive, so a folder still holding anything is kept.
            If deleteDirectoryIfEmpty AndAlso d.GetFileSystemInfos.Length = 0 Then
                Try
                    d.Delete(False)
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Builds StartupPath\Documents\&lt;portal GUID&gt;\&lt;cleaned user name&gt;\ and creates
        ''' it if needed. The trailing backslash lets callers append Copy or CheckedOut directly.
        ''' The path is returned even when creation failed.
        ''' </summary>
        Public Overridable Function GetDocumentBasePath() As String
            Dim strPath As String = Portal.Application.StartupPath & "\Documents\" & Portal.GUID & "\" & Tools.StringFunctions.CleanFilename(Portal.User.Name) & "\"
            If Not IO.Directory.Exists(strPath) Then
                Try
                    IO.Directory.CreateDirectory(strPath)
                Catch ex As Exception
                End Try
            End If
            Return strPath
        End Function

        Public Overridable Function GetDocumentShortPath() As String
            Return GetShortPath("")
        End Function
        Public Overridable Function GetDocumentShortCopyPath() As String
            Return GetShortPath("Copy")
        End Function

        ''' <summary>
        ''' Built on the root of the startup drive. For a startup path of C:\App\Bin, postfix ""
        ''' gives C:\Temp\bw2doc\ and "Copy" gives C:\Temp\bw2docCopy\.
        ''' </summary>
        Private Function GetShortPath(postfix As String) As String
            Dim strPath As String = IO.Path.GetPathRoot(IO.Path.GetFullPath(Portal.Application.StartupPath)) & "Temp\bw2doc" & postfix & "\"
            If Not IO.Directory.Exists(strPath) Then
                Try
                    IO.Directory.CreateDirectory(strPath)
                Catch ex As Exception
                End Try
            End If
            Return strPath
        End Function

        ''' <summary>
        ''' Returns the same file hash as GetDocumentHashCode, converted to text by TextConverter.
        ''' </summary>
        Public Shared Function GetDocumentHash(filename As String) As String
            Return TextConverter.ByteArrayToText(FileManager.GetFileHash(filename))
        End Function
        Public Shared Function GetDocumentHashCode(filename As String) As Byte()
            Return FileManager.GetFileHash(filename)
        End Function

        ''' <summary>
        ''' Compared with BusinessObjectInfo.GUID in the item event handlers to pick out attachment
        ''' items.
        ''' </summary>
        Public Overrides ReadOnly Property AttachmentBusinessObjectGuid As String
            Get
                Return "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8"
            End Get
        End Property

        ''' <summary>
        ''' An empty array adds nothing. IDs such as {5, 7} become "5,7" and are used as the IN
        ''' list.
        ''' </summary>
        Public Overrides Sub OnDeleteParentItems(ItemIDs() As Long, DeleteInfo As DeleteInfo)
            If ItemIDs.Length > 0 Then
                OnDeleteParentItemsSQL(TextConverter.Join(ItemIDs, ","), DeleteInfo.BeforeDeleteDBScript)
            End If
        End Sub

        ''' <summary>
        ''' SelectItemIDSubQuery is placed inside IN (...), so it may be an ID list or a subquery.
        ''' The new Guid suffix keeps result set names unique when several calls add to one script.
        ''' Each delete block runs only if its select returned rows. Web access rows are deleted
        ''' before their documents, and only documents flagged as attachments are deleted. Linked
        ''' documents lose only the attachment-type and relation-type links.
        ''' </summary>
        Public Overrides Sub OnDeleteParentItemsSQL(SelectItemIDSubQuery As String, dbs As Database.DBScript)
            If SelectItemIDSubQuery <> "" Then
                Dim sel As String = Guid.NewGuid.ToString
                dbs.AddSelect("Attachments_" & sel, "SELECT Document_ID, Document_BOID FROM terpDocuments, terpDocumentsLinks WHERE DocumentLink_Document_ID=Document_ID AND DocumentLink_Item_ID IN (" & SelectItemIDSubQuery & ") AND Document_IsAttachment = 1")
                dbs.AddIf(DBCondition.NonEmpty, "Attachments_" & sel)
                dbs.AddDeleteItemsUnchecked("SELECT DocumentWebAccess_ID FROM terpDocumentsWebAccess WHERE DocumentWebAccess_Document_ID IN ([{ForEach.ResultSet.Attachments_" & sel & ".Document_ID}])", Constants.DocumentManagement.Objects.DocumentWebLink.Id)
                dbs.AddDeleteItemsUnchecked("SELECT Document_ID FROM terpDocuments WHERE Document_ID IN ([{ForEach.ResultSet.Attachments_" & sel & ".Document_ID}])", Constants.DocumentManagement.Objects.Document.Id)
                dbs.AddEndIf()
                ' Link business object IDs are resolved from their GUIDs while the script is
                ' built, not when it runs.
                Dim AttachmentLinkID As Long = Portal.GetItemIDbyGUID("53bf03eb-dd5b-4550-8297-8f9531c3a280")
                dbs.AddSelect("DocumentAttachmentLinks_" & sel, "SELECT DocumentLink_ID, DocumentLink_BOID FROM terpDocumentsLinks WHERE DocumentLink_BOID = " & AttachmentLinkID & " AND DocumentLink_Item_ID IN (" & SelectItemIDSubQuery & ")")
                dbs.AddIf(DBCondition.NonEmpty, "DocumentAttachmentLinks_" & sel)
                dbs.AddDeleteItemsUnchecked("SELECT DocumentLink_ID FROM terpDocumentsLinks WHERE DocumentLink_ID IN ([{ForEach.ResultSet.DocumentAttachmentLinks_" & sel & ".DocumentLink_ID}])", AttachmentLinkID)
                dbs.AddEndIf()

                ' Delete related document to item links
                Dim DocumentRelationLinkID As Long = Portal.GetItemIDbyGUID("f5ce0de0-7980-4e72-9316-c838aae2f5a0")
                dbs.AddSelect("DocumentRelationLinks_" & sel, "SELECT DocumentLink_ID, DocumentLink_BOID FROM terpDocumentsLinks WHERE DocumentLink_BOID = " & DocumentRelationLinkID & " AND DocumentLink_Item_ID IN (" & SelectItemIDSubQuery & ")")
                dbs.AddIf(DBCondition.NonEmpty, "DocumentRelationLinks_" & sel)
                dbs.AddDeleteItemsUnchecked("SELECT DocumentLink_ID FROM terpDocumentsLinks WHERE DocumentLink_ID IN ([{ForEach.ResultSet.DocumentRelationLinks_" & sel & ".DocumentLink_ID}])", DocumentRelationLinkID)
                dbs.AddEndIf()
            End If

        End Sub

        ''' <summary>
        ''' Creating an attachment item needs no document-specific step here.
        ''' </summary>
        Protected Overrides Sub OnCreateAttachmentItem(item As AttachmentItem, Optional parent As BusinessItem = Nothing)
        End Sub

        ''' <summary>
        ''' Returns both attachments and linked documents, skipping those in the recycle bin. The
        ''' columns listed are the ones OnSetAttachedItem reads.
        ''' </summary>
        Public Overrides Function OnGetAttachedItemsSQL(itemID As Long, BOI As BusinessObjectInfo) As String
            Return "SELECT Document_ID, Document_BOID, Document_Name, Document_Type, Document_IsAttachment, Document_IsArchived FROM terpDocuments, terpDocumentsLinks WHERE DocumentLink_Document_ID=Document_ID AND Document_RecycleBin = 0 AND DocumentLink_Item_ID=" & itemID
        End Function

        ''' <summary>
        ''' IsLinkedDocument is the inverse of Document_IsAttachment, so a row with
        ''' Document_IsAttachment = 0 is reported as a linked document.
        ''' </summary>
        Public Overrides Sub OnSetAttachedItem(ByRef attachment As BusinessItem.AttachmentStruct, t As Tools.Table, i As Integer)
            attachment.ID = CType(t.GetValue(i, "Document_ID"), Long)
            attachment.BOID = CType(t.GetValue(i, "Document_BOID"), Long)
            attachment.Name = CType(t.GetValue(i, "Document_Name"), String)
            attachment.Extension = CType(t.GetValue(i, "Document_Type"), String)
            attachment.IsLinkedDocument = Not CType(t.GetValue(i, "Document_IsAttachment"), Boolean)
            attachment.IsArchived = CType(t.GetValue(i, "Document_IsArchived"), Boolean)
        End Sub

        ''' <summary>
        ''' Walks a parent/child table level by level. Nothing as itemIDs selects every row matching
        ''' where. An empty array selects none and ignores where. Otherwise rows whose parentfield
        ''' is in the list are selected. Each level's IDs become the parents for the next call, and
        ''' descendants are appended after their level. For example, with itemIDs {1}, rows 2 and 3
        ''' under 1, and row 4 under 2, the result is 2, 3, 4. Recursion stops only when a level
        ''' returns no rows, so the parent data must not form a cycle.
        ''' </summary>
        Public Shared Function CollectChildItems(Portal As Portal, itemIDs As Long(), tablename As String, idfield As String, parentfield As String, where As String, selectfields As String) As Tools.Table
            Dim strwhere As String = where
            Dim strselectfields As String = selectfields
            If strwhere <> "" Then strwhere = " AND " & where
            If strselectfields <> "" Then strselectfields = "," & selectfields
            Dim Query As String = "SELECT " & idfield & "," & parentfield & strselectfields & " FROM " & tablename & " WHERE "
            If itemIDs Is Nothing Then
                Query &= "1=1" & strwhere
            ElseIf itemIDs.Length = 0 Then
                Query &= "0=1"
            Else
                Query &= parentfield & " IN ("
                Query &= itemIDs(0)
                For i As Integer = 1 To itemIDs.GetUpperBound(0)
                    Query &= ","
                    Query &= itemIDs(i)
                Next
                Query &= ")" & strwhere
            End If
            Dim t As Tools.Table = Portal.GetTable(Query)
            If t.RowCount > 0 Then
                Dim IDs(t.RowCount - 1) As Long
                For i As Integer = 0 To t.RowCount - 1
                    IDs(i) = t.GetValue(i, idfield)
                Next
                Dim tChild As Tools.Table = CollectChildItems(Portal, IDs, tablename, idfield, parentfield, where, selectfields)

                Dim currentrowcount As Integer = t.RowCount
                ' Adds empty rows, then copies column by column. This relies on tChild having the
                ' same columns, which holds because it uses the same selectfields.
                t.Rows.Add(tChild.RowCount)
                For j As Integer = 0 To tChild.RowCount - 1
                    For i As Integer = 0 To t.Columns.Count - 1
                        t.SetValue(j + currentrowcount, i, tChild.GetValue(j, i))
                    Next
                Next
            End If
            Return t
        End Function

        ''' <summary>
        ''' The filename is matched with LIKE against Document_Name+Document_Type after doubling
        ''' single quotes. LIKE wildcards such as % in the name still act as patterns. The lowest
        ''' matching Document_ID is opened, whether it is an attachment or a linked document.
        ''' Nothing is returned when nothing matches.
        ''' </summary>
        Public Overrides Function GetAttachment(AttachmentOf_Item_ID As Long, Optional filename As String = "") As AttachmentItem
            Dim strfilename As String = ""
            If filename <> "" Then strfilename = " AND Document_Name+Document_Type LIKE '" & Replace(filename, "'", "''") & "'"
            Dim t As Tools.Table = Portal.GetTable("SELECT Document_ID, Document_BOID FROM terpDocuments, terpDocumentsLinks WHERE DocumentLink_Document_ID=Document_ID AND DocumentLink_Item_ID = " & AttachmentOf_Item_ID & strfilename & " ORDER BY Document_ID")

            If t.RowCount > 0 Then
                Return Portal.OpenItem(CType(t.GetValue(0, 0), Long), CType(t.GetValue(0, 1), Long))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Repeated events for the same ID are stored once, because the ID is the key.
        ''' </summary>
        Private Sub m_app_ItemCreated(ItemID As Long, boi As BusinessObjectInfo) Handles m_app.ItemCreated
            If boi.GUID = AttachmentBusinessObjectGuid Then
                m_AttachmentsToCheck(ItemID) = 1
            End If
        End Sub

        ''' <summary>
        ''' Only attachment items are recorded, and they are handled after the next server update
        ''' completes.
        ''' </summary>
        Private Sub m_app_ItemDelete(ItemID As Long, boi As BusinessObjectInfo) Handles m_app.ItemDelete
            If boi.GUID = AttachmentBusinessObjectGuid Then
                m_AttachmentsToDelete(ItemID) = 1
            End If
        End Sub


        ''' <summary>
        ''' Each windowed item is notified of every deleted attachment ID, whether or not that
        ''' attachment belonged to it. Any recorded creation makes every windowed item refresh its
        ''' attachments on demand. On Error Resume Next keeps the loops going past a failing call
        ''' and ensures both sets are cleared, so each recorded event is applied once.
        ''' </summary>
        Private Sub m_portal_ServerEventUpdateComplete() Handles m_portal.ServerEventUpdateComplete
            On Error Resume Next
            If m_AttachmentsToDelete.Count > 0 Then
                For Each bi As BusinessItem In m_app.BusinessItems.GetWindowedItems

                    For Each attID As Long In m_AttachmentsToDelete.Keys
                        Attachments.NotifyAttachmentDetached(m_app, bi.ID, attID)
                    Next

                Next
            End If

            If m_AttachmentsToCheck.Count > 0 Then
                For Each bi As BusinessItem In m_app.BusinessItems.GetWindowedItems
                    bi.Attachments.UpdateOnDemand()
                Next
            End If
            m_AttachmentsToCheck.Clear()
            m_AttachmentsToDelete.Clear()

        End Sub

    End Class
End Namespace
