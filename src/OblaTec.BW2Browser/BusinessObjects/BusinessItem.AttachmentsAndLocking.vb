' Extends the business item with its fixed record properties, an in-memory list of attachments,
' deletion, server-event posting, and item locking together with the read-only state that depends
' on it. Attachments are kept as an array of structures: AddAttachment appends to it through
' UpdateAttachmentInternal, DeleteAttachmentInternal shrinks it, and each change raises an event
' on the attachments collection. Lock builds one database script that inserts a lock row only when
' no other instance holds one, then sets m_Reserved or m_Locked from the result. ReadOnly,
' CheckReadOnly and CloseInternal read those flags, so the lock state only takes effect after Lock
' has run on an open item. Delete checks edit mode, save state and permissions, closes the item,
' deletes it in the database and disposes the instance.
Imports OblaTec.BW2Browser.Database.SQLTemplate
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects.PropertySets
Imports Nortavex.ContainerFactory
Imports System.Threading
Imports System.IO
Imports System.Collections.Generic

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements Forms.IntelliSensePropertyProvider

#Region "Variables"

#End Region

        ''' <summary>
        ''' Registers the ten record columns as properties, then marks every entry in the property
        ''' collection as read-only and not added by code. Because the loop walks the whole
        ''' collection, any property added before this call is also made read-only.
        ''' </summary>
        Private Sub Addtbw2ItemsProperties()
            Properties.Add("Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_Guid", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_BOID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_LockedBy_Session_Guid", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_Version", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_CreationDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_Creation_Session_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_MutationDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_Mutation_Session_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Item_Mutations", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, _
                           True, PropertyInfo.ContentType.ctNormal, 0)
            Dim de As DictionaryEntry
            For Each de In Properties
                With CType(de.Value, BusinessProperty)
                    .m_AddedByCode = False
                    .m_MustNotSave = False
                    .m_ReadOnly = True
                End With
            Next
        End Sub

        ''' <summary>
        ''' Clears the changed flag of every property, so a later save sees no pending change;
        ''' nothing is written to the database here.
        ''' </summary>
        Public Sub MarkAsUnchanged()
            Dim bp As BusinessProperty
            For Each bp In m_Properties.GetProperties
                bp.m_Changed = False
            Next
        End Sub

#Region "Attachements"

        ''' <summary>
        ''' Removes every attachment entry whose ID matches by copying the others into a same-sized
        ''' array and trimming it to the kept count. For example, three entries with the middle one
        ''' matching give Ptr = 2 and a two-element array. Removing the only entry gives ReDim to
        ''' -1, which leaves an empty array. If nothing matches, the old array stays and no event is
        ''' raised. Returns whether any entry was removed.
        ''' </summary>
        Friend Function DeleteAttachmentInternal(ByVal ID As Long) As Boolean
            Dim Found As Boolean = False

            Dim Attachments(m_Attachments.GetUpperBound(0)) As AttachmentStruct
            Dim i, Ptr As Integer
            For i = 0 To m_Attachments.GetUpperBound(0)
                If m_Attachments(i).ID <> ID Then
                    Attachments(Ptr) = m_Attachments(i)
                    Ptr += 1
                Else
                    Found = True
                End If
            Next

            If Found Then
                ReDim Preserve Attachments(Ptr - 1)
                m_Attachments = Attachments

                ' Listeners are notified only after m_Attachments already holds the shortened
                ' array.
                m_AttachmentsColl.RaiseDeleted()
            End If
            Return Found
        End Function
        ''' <summary>
        ''' Opens the attachment with the given ID. Throws an exception if the attachment doesn't belong to this item.
        ''' </summary>
        Friend Function GetAttachment(ByVal ID As Long, ByRef isNew As Boolean) As AttachmentItem
            ' isNew starts False, so callers see False if the ID is not found and the throw below
            ' leaves the method.
            isNew = False
            Dim found As Boolean
            Dim BOID As Long
            Dim I As Integer
            ' Linear scan of the in-memory attachment list; this array, not the database, decides
            ' whether the ID belongs to this item.
            For I = 0 To m_Attachments.GetUpperBound(0)
                If m_Attachments(I).ID = ID Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                Throw New Exception("Attachment doesn't exist !")
            End If
            ' The attachment is opened fresh below, so callers such as GetAttachmentCopy and
            ' GetAttachmentBytes close it when this flag is set.
            isNew = True
            ' OpenItem needs the attachment's business-object ID, which is taken from the
            ' Attachments collection.
            BOID = Me.Attachments.GetItem(ID).BOID
            Return OpenItem(ID, BOID, OpenStyle.Normal)
        End Function
        ''' <summary>
        ''' does not create an entry in the history
        ''' </summary>
        Friend Sub SaveAttachmentCopyAs(ByVal ID As Long, ByVal filename As String)
            ' Unlike GetAttachment, this opens the attachment without scanning m_Attachments
            ' first; the BOID comes from the Attachments collection.
            Dim BOID As Long = Me.Attachments.GetItem(ID).BOID
            Dim at As AttachmentItem = OpenItem(ID, BOID, OpenStyle.Normal)
            Try
                ' GetDocumentCopy returns a temporary file path, and that file is moved rather
                ' than copied, so no temporary copy remains.
                Dim temp As String = at.GetDocumentCopy()
                ' File.Move fails if the target exists, so an existing file at filename is deleted
                ' first and thereby overwritten.
                If File.Exists(filename) Then
                    File.Delete(filename)
                End If
                File.Move(temp, filename)
            Finally
                ' The opened attachment is closed even when copying or moving throws.
                at.BusinessItem.Close()
            End Try
            at = Nothing
        End Sub
        ''' <summary>
        ''' Returns the path of a temporary copy of the attachment document, or an empty string if
        ''' no copy was made.
        ''' </summary>
        Friend Function GetAttachmentCopy(ByVal ID As Long) As String
            Dim AttachmentItem As AttachmentItem
            Dim isnew As Boolean
            AttachmentItem = GetAttachment(ID, isnew)
            Dim FileName As String = ""
            If AttachmentItem IsNot Nothing Then
                ' The copy is made inside ExecuteAsInteractive; the lambda writes to FileName,
                ' which it captures from this method.
                ExecuteAsInteractive(Of IInteractive)(Sub(o)
                                                          FileName = AttachmentItem.GetDocumentCopy()
                                                      End Sub, Nothing)
                ' Only an attachment that GetAttachment opened is closed here.
                If isnew Then
                    CType(AttachmentItem, BusinessItem).Close()
                End If
            End If
            Return FileName
        End Function
        ''' <summary>
        ''' Returns the attachment content as bytes, or Nothing if reading fails. A read failure is
        ''' traced instead of thrown, while an unknown ID still throws from GetAttachment.
        ''' </summary>
        Friend Function GetAttachmentBytes(ByVal ID As Long) As Byte()
            Dim isnew As Boolean
            Dim AttachmentItem As AttachmentItem = GetAttachment(ID, isnew)
            Dim bytes As Byte() = Nothing

            If AttachmentItem IsNot Nothing Then

                Try
                    bytes = AttachmentItem.GetBytes()
                Catch ex As Exception
                    m_Portal.m_Trace.BW2Trace(ex, Me)
                End Try

                ' The close follows the Try block, so the attachment is released whether GetBytes
                ' succeeded or its failure was traced.
                If isnew Then
                    DirectCast(AttachmentItem, BusinessItem).Close()
                End If

            End If

            Return bytes
        End Function
        ''' <summary>
        ''' Adds an attachment to the current BusinessItem.
        ''' The document is added to DMS, a new AttachmentItem is created and the Filename attached to it. 
        ''' </summary>
        ''' <param name="Filename">The path of the file to add as attachment</param>
        ''' <remarks>only works on a saved BusinessItem</remarks>
        Public Sub AddAttachment(ByVal Filename As String, _
                                 Optional ByVal Show As Boolean = True, _
                                 Optional ByVal OverrideProps As Hashtable = Nothing)
            ' m_ID = 0 means the item has no database record yet, so an attachment could not refer
            ' to it.
            If m_ID = 0 Then
                Throw New BW2Exception("item has not been saved !")
            End If
            If Not File.Exists(Filename) Then
                Throw New ArgumentException("File doesn't exist !")
            End If
            ' BlockingLevel sets the policy: 1 rejects the file with a security exception, 2 asks
            ' the user, and any other value continues without asking.
            Dim blocking As Integer = Me.Application.FileManager.BlockingLevel(Filename)
            If blocking = 1 Then
                Dim Security As New BW2SecurityException(GetCaptionByKey("FileAccessBlockedFor"))
                Security.TranslationItem("Filename") = Filename
                Throw Security
            End If
            If blocking = 2 Then
                Dim information As IDictionary
                ' The replacement table passed with the question supplies the Filename value, with
                ' keys compared case-insensitively.
                information = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                information("Filename") = Filename
                ' An interactive service instance is obtained and bound to this item before the
                ' question is asked.
                Dim itl As IInteractive = GetItem(Of IInteractive)(Nothing)
                itl.Init(Me)
                Dim ai As New AskInformationInfo(Of OkCancelResult)
                ai.Default = OkCancelResult.Cancel
                ai.Message = "BlockedFileAccessRequest"
                ai.Title = "FileAccess"
                ai.IsExclamation = True
                ai.ReplaceTable = information
                ai.ButtonCaptions = New String() {"ContinueAnyway", "Cancel"}
                ' The default answer is Cancel. A Cancel result throws a cancellation exception
                ' that wraps the same kind of security exception that level 1 throws.
                Dim result As OkCancelResult = itl.Ask(ai)
                If result = OkCancelResult.Cancel Then
                    Dim Security As New BW2SecurityException(GetCaptionByKey("FileAccessBlockedFor"))
                    Security.TranslationItem("Filename") = Filename
                    Throw New BW2CancelledException(GetCaptionByKey("UserDeniedAccess"), Security)
                End If
            End If

            Dim f As New FileInfo(Filename)
            ' The new attachment item is created for this item; its property values can then be
            ' preset from OverrideProps.
            Dim item As AttachmentItem = Portal.Application.FileManager.AttachmentManager.CreateAttachmentItem(Me)
            If Not OverrideProps Is Nothing Then
                ' Only keys that exist as properties are copied. Any exception while assigning is
                ' swallowed, so the keys after a failing one are skipped.
                Try
                    Dim de As DictionaryEntry
                    For Each de In OverrideProps
                        If item.BusinessItem.Properties.Exists(CStr(de.Key)) Then
                            item.BusinessItem.Properties.Item(CStr(de.Key)).Value = de.Value
                        End If
                    Next
                Catch
                End Try
            End If


            ' Name is the file name without its extension: report.pdf gives Extension .pdf and
            ' Name report. A file without an extension keeps its full name.
            item.Extension = f.Extension
            item.Name = f.Name.Substring(0, f.Name.Length - f.Extension.Length)
            ' The flag records whether SetDocument finished, so the Finally block shows or saves
            ' the item only on success but still closes it on failure.
            Dim SetDocumentSucess As Boolean = False
            Try
                item.SetDocument(Filename)
                SetDocumentSucess = True
            Finally
                Try
                    If SetDocumentSucess Then
                        If Show Then
                            ' While the dialog is shown, the item must neither close on hide nor
                            ' be disposed, because UpdateAttachmentInternal reads it afterwards
                            ' and the inner Finally closes it.
                            item.BusinessItem.m_CloseAfterHide = False
                            item.BusinessItem.m_NoDispose = True
                            item.BusinessItem.ShowDialog()
                            item.BusinessItem.m_NoDispose = False
                        Else
                            ' Without a dialog, the attachment item is saved directly.
                            item.BusinessItem.Save()
                        End If
                        ' An entry is added only if the attachment got a database ID; a dialog
                        ' left without saving keeps ID 0, and then nothing is added.
                        Me.UpdateAttachmentInternal(item)
                    End If
                Finally
                    ' The attachment item is closed in every case, including when SetDocument
                    ' threw.
                    item.BusinessItem.Close()
                    item = Nothing
                End Try
            End Try
        End Sub
        ''' <summary>
        ''' Appends an entry by growing the array by one, using Length as the new upper bound; for
        ''' example, 2 entries become 3 and the new one goes at index 2. Items with ID 0 are
        ''' ignored, and no duplicate check is made.
        ''' </summary>
        Friend Sub UpdateAttachmentInternal(ByVal a As AttachmentItem)
            If CType(a, BusinessItem).ID <> 0 Then
                ReDim Preserve m_Attachments(m_Attachments.Length)
                With m_Attachments(m_Attachments.GetUpperBound(0))
                    .ID = CType(a, BusinessItem).ID
                    .BOID = DirectCast(a, BusinessItem).BusinessObject.ID
                    .Name = a.Name
                    .Extension = a.Extension
                    .IsLinkedDocument = a.IsLinkedDocument
                End With
                ' Raised after the entry is filled in, so listeners see the complete entry.
                m_AttachmentsColl.RaiseAdded()
            End If
        End Sub
        ''' <summary>
        ''' A non-empty title is treated as a caption key and translated before the save dialog is
        ''' shown; an empty title is passed through unchanged.
        ''' </summary>
        Protected Function SaveAsDialog(ByVal title As String, Optional ByVal file As String = "", Optional ByVal path As String = "") As String
            If title <> "" Then
                title = GetCaptionByKey(title)
            End If
            Return FileDialog.SaveAsDialog(title, file, path, Nothing)
        End Function
        ''' <summary>
        ''' Asks you for one or more files, copies them to BW2 DMS and attaches them to the item. 
        ''' </summary>
        ''' <param name="ShowFileItem">True if you want to see the file before sending it. False otherwise.</param>
        ''' <remarks>only works on a saved BusinessItem</remarks>
        Public Sub AddAttachment(ByVal ShowFileItem As Boolean)
            ' Files are collected with a multi-select dialog that returns only existing paths.
            Dim o As New OpenFileDialog
            o.AddExtension = True
            o.CheckFileExists = True
            o.CheckPathExists = True
            o.DereferenceLinks = True
            o.Multiselect = True
            o.Title = GetCaptionByKey("addattachment")
            If o.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' All selected files are added inside one ExecuteAsInteractive call. Each file
                ' goes through the file-name overload, so its blocking checks apply per file, and
                ' an exception ends the loop for the remaining files.
                ExecuteAsInteractive(Of IInteractive)(Sub(itl As IInteractive)
                                                          Dim filename As String
                                                          For Each filename In o.FileNames
                                                              AddAttachment(filename, ShowFileItem)
                                                          Next
                                                      End Sub, Nothing)
            End If
        End Sub
        ''' <summary>
        ''' Empty hook; RaiseOnAddingAttachment is the Friend entry point that calls it.
        ''' </summary>
        Protected Sub OnAddingAttachment(ByVal AttachmentItem As AttachmentItem)

        End Sub
        Friend Sub RaiseOnAddingAttachment(ByVal AttachmentItem As AttachmentItem)

            OnAddingAttachment(AttachmentItem)
        End Sub
#End Region

        ''' <summary>
        ''' Looks for a public Shared GetItemSecurity, matched case-insensitively, on the item class
        ''' of boi or on its nearest base class that declares one. It calls that method with
        ''' tableName and columnNamePrefix passed through an argument array, and returns True when
        ''' tableName ends up non-empty.
        ''' </summary>
        Public Shared Function CheckItemSecurity(ByVal boi As BusinessObjectInfo, ByRef tableName As String, ByRef columnNamePrefix As String) As Boolean
            Dim args() As Object = New Object() {tableName, columnNamePrefix}
            Dim currentType As Type = CType(Portal.CurrentInstance.Application.BusinessItems.GetObjectType(boi.ClassName), Type)
            Dim method As System.Reflection.MethodInfo = Nothing
            ' DeclaredOnly makes each step examine one class, so the walk up BaseType finds the
            ' most derived declaration; for a class deriving from BusinessItem it stops at
            ' BusinessItem at the latest.
            Do While Not currentType Is Nothing AndAlso method Is Nothing
                method = currentType.GetMethod("GetItemSecurity", Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
                currentType = currentType.BaseType
            Loop
            If Not method Is Nothing Then
                ' Reflection passes ByRef arguments through the array, so the updated values must
                ' be read back from args afterwards.
                method.Invoke(Nothing, args)
                tableName = CStr(args(0))
                columnNamePrefix = CStr(args(1))
            End If
            Return Not String.IsNullOrEmpty(tableName)
        End Function
        ''' <summary>
        ''' Base declaration with no effect, leaving both arguments unchanged; a derived item class
        ''' can declare its own Shared version for CheckItemSecurity to find.
        ''' </summary>
        Public Shared Sub GetItemSecurity(ByRef tableName As String, ByRef columnNamePrefix As String)

        End Sub
        ''' <summary>
        ''' When you call this function, the BusinessItem gets destroyed and removed from the database. (the tbw2items record is deleted !)
        ''' You will no longer be able to access the record/retrieve it. XXXGet() will fail to find it and you will be unable to execute any SQL statement
        ''' on the ID specified. For example, even a SELECT * FROM tbw2items WHERE Item_ID = 123 (assuming 123 is the ID of the Item) will return 0 records.
        ''' Make sure you are not using the BusinessItem after returning from Delete.
        ''' </summary>
        ''' <remarks>The instance of BusinessItem becomes unusable once the delete is done. Normally the Item is closed too !</remarks>
        <CallableAction(CallableActionMode.None)> _
        Public Function Delete() As Boolean
            ' Deletion is refused while the host is in edit mode, and for an item that has never
            ' been saved.
            If Not Host Is Nothing AndAlso Host.Editmode Then
                Throw New Exception("cannot Delete in Editmode")
            End If

            If m_ID = 0 Then
                Throw New BW2Exception("BusinessItem hasn't been saved yet !")
            End If

            ' The general delete permission for the object's security group is checked first.
            If Not Portal.User.HasPermission(m_BusinessObjectInfo.SecurityGroupGUID, ItemPermission.delete, BusinessObject, ID, Me) Then
                Throw New BW2SecurityException("no delete permission")
            End If

            Dim tbx As String = ""
            Dim tby As String = ""

            ' For non-admins, item-level security applies only when the class names a table
            ' through GetItemSecurity and the item's <prefix>_ItemSecurityActive property is true.
            ' In that case the query must find the item's row with the delete rule met, and a
            ' result of zero means no permission.
            If Not Portal.User.IsAdmin AndAlso BusinessItem.CheckItemSecurity(BusinessObject, tbx, tby) AndAlso CBool(Properties(tby & "_ItemSecurityActive").Value) Then
                If CLng(Portal.GetSQLValue(ReplaceSQL("SELECT TOP 1 " & tby & "_ID FROM " & tbx & " WHERE " & tby & "_ID = " & CStr(ID) & " AND ([{IsAdmin()}]=1 OR ([{SQLTemplate.ItemsSecuritySettings.SecurityDelete(COLUMNPREFIX=" & tby & ")}]))", False, Nothing, False))) = 0 Then
                    Throw New BW2SecurityException("no delete permission")
                End If
            End If

            Dim InfoMessage As String = ""
            Dim Port As Portal = Me.Portal
            Dim BO As BusinessObjectInfo = BusinessObject
            Dim app As Application = Me.Application
            ' m_NoDispose stops Close from disposing the instance, because the steps below still
            ' read ID, BusinessObject and Properties.
            m_NoDispose = True
            Close()
            Dim Exc As PelriVexException
            Try
                ' An exception of the caught type is rethrown as a BW2Exception that carries its
                ' Mark value as the message.
                Portal.DeleteItem(ID, BusinessObject, Nothing, Nothing)
            Catch ex As PelriVexException
                Exc = ex
                Throw New BW2Exception(CStr(Exc.Mark))
            End Try
            If InfoMessage = "" Then
                ' After the delete, every property is marked unchanged and the item is flagged as
                ' deleted and not to be saved, so nothing tries to write the removed record.
                For Each DE As DictionaryEntry In Properties
                    CType(DE.Value, BusinessProperty).m_Changed = False
                Next
                m_NotToSave = True
                m_Deleted = True
            Else
                Throw New Exception(InfoMessage)
            End If

            ' Disposal is allowed again and done at once; the instance cannot be used after Delete
            ' returns.
            m_NoDispose = False
            Me.Dispose()
            Return True
        End Function

        ''' <summary>
        ''' Deletes the current BusinessItem with a question to the user. If the user accepts the action,
        ''' then the BusinessItem will be deleted (see <see cref="Delete"/>)
        ''' </summary>
        <CallableAction(CallableActionMode.None)> _
        Public Overridable Sub DeleteWithQuestion()
            ' Multi-item actions use the plural prompt with the generic title, while a single item
            ' uses the singular prompt titled with the object's caption key.
            Dim askMsgKey As String = "BW2ItemDeletePrompt"
            Dim titleKey As String = "BW2ItemDeleteTitle"
            If ActionCallerInfo.IsMultiAction Then
                askMsgKey = "BW2ItemsDeletePrompt"
            Else
                titleKey = Me.BusinessObject.m_CaptionKey
            End If
            ' Delete runs only when the message box call returns True.
            If ActionCallerInfo.IsToInvokeMsgBox(askMsgKey, titleKey, MessageBoxStyle.Question, Nothing) Then
                Me.Delete()
            End If

        End Sub
        ''' <summary>
        ''' Queues a server event about this item into the script, unless the script suppresses
        ''' events. An unsaved item (ID 0) is referenced by a result-set placeholder from the
        ''' script's save step for this item's GUID, so the event resolves to the new ID when the
        ''' script runs. Without such a save step, the method throws.
        ''' </summary>
        Public Sub PostServerEvent(ByVal dbs As DBScript, ByVal eventtype As ServerEventEnum, Optional ByVal Source_ID As Long = Long.MaxValue, Optional ByVal Destination_ID As Long = Long.MaxValue, Optional ByVal filter As String = "")
            Dim BO_ID As Object
            If Not dbs.SuppressServerEvents Then
                If ID <> 0 Then
                    BO_ID = ID
                Else
                    Dim e As String = dbs.StringItem("BW2ItemSaveGuid." & m_GUID)
                    If e <> "" Then
                        BO_ID = "[{ResultSet." & e & "_Items.Item_ID}]"
                    Else
                        Throw New BW2Exception("Item has not been saved.")
                    End If
                End If
                Dim Info As New ServerEventInfo(eventtype, BO_ID, BusinessObject.ID, Source_ID, Destination_ID, filter, "")
                Dim cancel As Boolean = False
                ' m_PostingServerEvent guards against reentry: if OnPostServerEvent posts again,
                ' the nested call skips the hook and posts directly.
                If Not m_PostingServerEvent Then
                    m_PostingServerEvent = True
                    Try
                        Using r As New PostServerEventStructure(dbs, Info)
                            OnPostServerEvent(r, cancel)
                            ' When the hook does not cancel, the data it placed in the structure
                            ' is carried with the event.
                            If Not cancel Then   ' the Server event is posted !
                                Info.DataDictionary = r.DataDictionary
                            End If
                        End Using
                    Finally
                        m_PostingServerEvent = False
                    End Try
                End If
                ' cancel stays False when the hook is skipped, so a reentrant call always posts.
                If Not cancel Then
                    serverEventServiceLazy.Value.PostEvent(New ServerEventContext(dbs), Info)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Builds the event from ID and the business-object ID and posts it to clients only; unlike
        ''' PostServerEvent, there is no suppression check and no placeholder for unsaved items.
        ''' </summary>
        Protected Sub PostLocalServerEvent(ByVal dbs As DBScript, ByVal eventtype As OblaTec.BW2Global.ServerEventEnum, Optional ByVal Source_ID As Long = Long.MaxValue, Optional ByVal Destination_ID As Long = Long.MaxValue, Optional ByVal filter As String = "")
            Dim Info As New ServerEventInfo(eventtype, ID, BusinessObject.ID, Source_ID, Destination_ID, filter, "")
            PostLocalServerEvent(dbs, Info)
        End Sub
        Protected Sub PostLocalServerEvent(ByVal script As DBScript, ByVal info As ServerEventInfo)
            serverEventServiceLazy.Value.PostEvent(New ServerEventContext(script, ServerEventContext.TargetType.OnlyClient), info)
        End Sub
        ''' <summary>
        ''' Overridable hook called from PostServerEvent; setting cancel keeps the event from being
        ''' posted.
        ''' </summary>
        Protected Overridable Sub OnPostServerEvent(ByVal se As PostServerEventStructure, ByRef cancel As Boolean)

        End Sub
        ''' <summary>
        ''' <para>Locks the current BusinessItem, i.e. sends a signal to the server saying that you want to be the
        ''' only one to modify this object</para>
        ''' <para>This method can be used with both pessimist and optimist lock methods. ReadOnly will be set to true
        ''' is you set the object as reserved (in the case of optimist lock method)</para>
        ''' </summary>
        ''' <returns>True if this object was already locked or reserved</returns>
        ''' <remarks>Only works on an unlocked object</remarks>
        Public Function Lock() As Boolean
            ' Nothing is sent when the item already holds a reservation or is known to be locked
            ' by someone else; the current m_Reserved is returned.
            If Not (m_Reserved OrElse m_Locked) Then
                If IsClosed Then
                    Throw New InvalidOperationException("a closed item can't be locked.")
                End If
                ' One transactional script reads lock rows for this item held by other instances.
                ' Only if none exist does it insert its own lock row and post the lock event;
                ' otherwise it reads the session that holds the lock.
                Dim dbs As New DBScript(Me, True)
                Try
                    dbs.AddBeginTransaction()

                    ' Rows of this same instance (m_ClassGUID) are excluded, so a lock row left by
                    ' this instance does not block it.
                    dbs.AddSelect("lock", "SELECT ItemLock_Item_ID,ItemLock_Session_Guid FROM tbw2ItemsLocks WHERE ItemLock_Item_ID = " & ID & " AND ItemLock_InstanceGuid <> '" & m_ClassGUID & "'")
                    dbs.AddIf(DBCondition.Empty, "lock")

                    dbs.AddSQL("INSERT INTO tbw2ItemsLocks ( ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid ) VALUES ( '" & m_ClassGUID & "', " & ID & ", " & BusinessObject.ID() & ", '" & Portal.m_SessionGuid & "' )")
                    ' The business object's setting decides whether the lock event goes through
                    ' the server or only to clients through PostLocalServerEvent.
                    If BusinessObject.AllowServerEventsLockUnlock Then
                        Me.PostServerEvent(dbs, ServerEventEnum.LockEvent, Portal.User.ID, Long.MaxValue, "")
                    Else
                        Me.PostLocalServerEvent(dbs, ServerEventEnum.LockEvent, Portal.User.ID, Long.MaxValue, "")
                    End If
                    dbs.AddCommitAllTransactionsOnExecute()
                    dbs.AddElse()
                    dbs.AddSelect("lockedby", "SELECT * FROM tbw2Sessions WHERE Session_Guid = '[{ResultSet.lock.ItemLock_Session_Guid}]'")
                    dbs.AddEndIf()
                    Dim rs As ResultSet = dbs.Execute()
                    Dim haslock As Boolean
                    ' haslock is True when another instance's lock row was found, meaning someone
                    ' else holds the item.
                    haslock = rs.HasData("lock")
                    ' With no foreign lock, the insert ran, so the item is reserved by this
                    ' instance and not locked. The BW2Locked history entry is removed if the item
                    ' is visible, and True is returned.
                    If Not haslock Then
                        m_Reserved = Not haslock
                        m_Locked = haslock
                        If Me.Visible Then
                            Me.Host.RemoveHistoryEntry("BW2Locked")
                        End If
                        Return m_Reserved
                    End If
                    Dim LockedByTable As Tools.Table
                    ' Builds the locked-by details from the first session row. Each column's raw
                    ' value goes under Original.<name>, and integer columns whose value is a
                    ' cached item also get that item's medium text under the plain name.
                    Dim lockedBy As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                    LockedByTable = rs.GetTable("lockedby")
                    With LockedByTable.Columns
                        Dim i As Integer
                        For i = 0 To .Count - 1
                            Dim oval As Object = LockedByTable.GetValue(0, i)
                            If .Column(i).DataType = DataTypeEnum.tLong OrElse .Column(i).DataType = DataTypeEnum.tInteger Then
                                If Portal.Cache.CacheExists(CLng(oval)) Then
                                    lockedBy.Add(.Column(i).Name, Portal.Cache.GetItemTextMedium(CLng(oval)))
                                End If
                            End If
                            lockedBy.Add("Original." & .Column(i).Name, oval)
                        Next
                    End With
                    m_itemlockedby_ht = lockedBy
                    UpdateLockState()
                    ' ReadOnly is sampled after UpdateLockState but before the flags change, so
                    ' CheckReadOnly runs only when setting m_Locked actually changes the read-only
                    ' result; a foreign lock makes ReadOnly true.
                    Dim b As Boolean = [ReadOnly]
                    m_Reserved = Not haslock
                    m_Locked = haslock
                    If b <> [ReadOnly] Then
                        CheckReadOnly()
                    End If
                Finally
                    ' The script is disposed on every path, including the early Return.
                    dbs.Dispose()
                End Try

            End If
            ' m_Reserved is set by the current Lock function. If this function has acquired the lock, m_Reserved is then set to true.
            Return m_Reserved
        End Function

        ''' <remarks>This value is read only. Set to 'true' if either an object is reserved or if the LockMethod has been setup as optimistic</remarks>
        Public ReadOnly Property Reserved() As Boolean
            Get
                Return m_Reserved
            End Get
        End Property

        ''' <remarks>Value is read only. Set to 'true' if the current object us controlled by the user and only him. 
        ''' Set only in the case where you use lock method is Pessimistic</remarks>
        Public ReadOnly Property Locked() As Boolean
            Get
                Return m_Locked
            End Get
        End Property
        ''' <summary>
        ''' Set to 'true' if the current BusinessObject uses the pessimistic locking method. The default return value is BusinessObjectInfo.LockMethod = BusinessObjectInfo.ItemLockMethod.Pessimistic.
        ''' </summary>
        Public Overridable ReadOnly Property IsPessimisticLockingEnabled As Boolean
            Get
                Return Me.BusinessObject.LockMethod = BusinessObjectInfo.ItemLockMethod.Pessimistic
            End Get
        End Property

        Public Property [ReadOnly]() As Boolean Implements IControlDataProvider.ReadOnly
            Get
                ' The item is read-only if any of these holds: the forced m_RealReadOnly flag, the
                ' settable m_ReadOnly flag, a foreign lock without its own reservation, or an
                ' invalid definition.
                If m_RealReadOnly Then
                    Return True
                End If
                If m_ReadOnly Then
                    Return True
                End If
                If m_Locked AndAlso Not m_Reserved Then
                    Return True
                End If
                Return m_InvalidDefinition
            End Get
            Set(ByVal Value As Boolean)
                ' Setting is ignored while m_RealReadOnly is set, and CheckReadOnly runs only when
                ' the value actually changes.
                If Not m_RealReadOnly AndAlso m_ReadOnly <> Value Then
                    m_ReadOnly = Value
                    CheckReadOnly()
                End If
            End Set
        End Property

        ''' <summary>
        ''' item will be always read write
        ''' </summary>
        Public Sub SetReadWrite()
            ' m_RealReadOnly is cleared first because the setter would otherwise ignore the
            ' assignment; ReadOnly can still be true because of a foreign lock or an invalid
            ' definition.
            m_RealReadOnly = False
            [ReadOnly] = False
        End Sub

        ''' <summary>
        ''' Get or sets a boolean indicating whether the current definition of the item is correct or not
        ''' </summary>
        ''' <value>True if the layout is incorrect</value>
        ''' <remarks>This property is used to set an item ReadOnly.</remarks>
        Public Property InvalidDefinition() As Boolean
            Get
                Return m_InvalidDefinition
            End Get
            Set(ByVal Value As Boolean)
                ' Exceptions from refreshing the read-only state are ignored, so the new flag is
                ' kept anyway.
                If m_InvalidDefinition <> Value Then
                    m_InvalidDefinition = Value
                    Try
                        Me.CheckReadOnly()
                    Catch
                    End Try
                End If
            End Set
        End Property
        Protected Overridable Sub OnCheckReadOnly()

        End Sub

        ''' <summary>
        ''' Refreshes the read-only state of the properties, of the controls and of the actions.
        ''' </summary>
        Public Overridable Sub CheckReadOnly()
            ' Derived classes adjust their state first; then every property, and every host
            ' control when the item is visible, re-evaluates its read-only state.
            OnCheckReadOnly()
            Dim de As DictionaryEntry
            For Each de In m_Properties
                CType(de.Value, BusinessProperty).RaiseReadOnlyChanged()
            Next
            If Me.Visible Then
                Dim ctrl As Forms.Control
                For Each ctrl In Host.GetControls()
                    ctrl.CheckReadOnly()
                Next
            End If

            ' Actions and the toolbar are refreshed, and ReadOnlyChanged is raised, only when the
            ' computed value differs from the last one seen; errors from either step are ignored.
            If m_LastReadOnly <> [ReadOnly] Then
                m_LastReadOnly = [ReadOnly]
                m_Actions.Reset()
                Try
                    Me.UpdateToolBar()
                Catch
                End Try
                Try
                    RaiseEvent ReadOnlyChanged(Me)
                Catch
                End Try
            End If

        End Sub
        Protected Overridable Sub OnClose(ByRef cancel As Boolean)

        End Sub
        ''' <summary>
        ''' Closing is raised only if OnClose did not cancel, and its handlers can still set cancel.
        ''' </summary>
        Private Sub OnCloseWithRaisingClosingEvent(ByRef cancel As Boolean)
            OnClose(cancel)
            If Not cancel Then
                RaiseEvent Closing(Me, cancel)
            End If
        End Sub

        Public ReadOnly Property IsClosed() As Boolean Implements IControlDataProvider.IsClosed
            Get
                ' An item counts as closed once it has no class GUID or no application, and also
                ' while closing is in progress, so it cannot be locked during close.
                Return m_ClassGUID = "" OrElse m_App Is Nothing OrElse m_Closing
            End Get
        End Property
        ''' <summary>
        ''' Adds the unlock steps to the caller's script; m_Closing is set first, so IsClosed is
        ''' true from this point on.
        ''' </summary>
        Private Sub CloseInternal(ByVal dbs As DBScript)
            m_Closing = True
            If Me.Application.m_ItemsCreatedByAction.ContainsKey(Me) Then
                Me.Application.m_ItemsCreatedByAction.Remove(Me)
            End If
            ' An unsaved item skips unlocking when the script suppresses locks.
            If ID = 0 AndAlso dbs.SuppressLocks Then
                Return
            End If
            ' Only an item reserved by this instance is unlocked; with a foreign lock or no
            ' reservation there is nothing to release.
            If Not m_Reserved OrElse m_Locked Then
                Return
            End If
            ' The script timeout is raised by 10 to allow for the added unlock steps.
            dbs.Timeout += 10
            dbs.AddBeginTransaction()

            Dim sendLockedEvent As Boolean = True
            ' For an unsaved item, the lock row belongs to the ID created by this script's save
            ' step, so it is deleted through that saved item's result-set placeholder. Without a
            ' lock entry or a save step for the item's GUID, no row is deleted and no unlock event
            ' is sent.
            If ID = 0 Then
                If dbs.IntegerItem("BW2ItemLockedGuid." & m_GUID) = 0 Then
                    sendLockedEvent = False
                Else
                    Dim temp As String = dbs.StringItem("BW2ItemSaveGuid." & m_GUID)
                    If temp <> "" Then
                        dbs.AddSQL(String.Format("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=[{{ResultSet.{0}_Items.Item_ID}}]", temp))
                    Else
                        sendLockedEvent = False
                    End If
                End If
            Else
                ' A saved item's unlock is added through the script's helper for this ID and
                ' business object.
                dbs.AddAndRegisterUnlockItem(ID, BusinessObject.ID)
            End If
            ' The unlock event follows the same choice as in Lock: through the server or only to
            ' clients.
            If sendLockedEvent Then
                If BusinessObject.AllowServerEventsLockUnlock Then
                    Me.PostServerEvent(dbs, ServerEventEnum.UnlockEvent, Portal.User.ID, Long.MaxValue, "")
                Else
                    Me.PostLocalServerEvent(dbs, ServerEventEnum.UnlockEvent, Portal.User.ID, Long.MaxValue, "")
                End If
            End If
        End Sub
    End Class
End Namespace
