' Extends the suite's base business item with user actions and relation handling. It attaches
' documents, scans and archive jobs, and adds report, template, identifier and relation entries to
' shared action menus, then routes invoked menu keys to their handlers. Opening and saving are
' hooked as well. A comment count queued by the shared open hook is read back in OnAfterOpen, and
' item-security checks can downgrade an open to read-only. Save hooks enforce the license check
' and queue extra setting rows into the same DBScript before the base save runs.
Imports System.Diagnostics.CodeAnalysis
Imports System.Linq
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.ObjectModel
Imports Nortavex.ObjectModel.ItemUnique

Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

#Region "Actions: Notes and Documents"

    ''' <summary>
    ''' Links the documents picked in a multi-select browser to this item. It saves the item first,
    ''' because links need a persisted ID. Work for every picked document is collected into one
    ''' DBScript transaction, and nothing is written until Execute at the end.
    ''' </summary>
    Public Sub AttachDocumentLinks()
        '
        'Attach link to documents
        '

        If Me.EnsureObjectIsSaved = False Then Exit Sub

        Dim dummy As MessageBoxButton
        Dim ids() As Long
        ids = Me.BrowseMultiSelect(Nortavex.Business.Constants.DocumentManagement.Objects.Document.Guid)

        If dummy <> MessageBoxButton.Cancel AndAlso ids.Length > 0 Then
            ' Reads the documents already linked to this item, once, before the loop. Link-only
            ' mode uses it to skip duplicates. Links added during this run are not in this table.
            Dim t As Table = Me.Portal.GetTable("SELECT DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID=" & Me.ID)
            Dim documentLinkBOID As Long = Me.Portal.GetItemIDbyGUID(Nortavex.Business.Constants.DocumentManagement.Objects.DocumentLink.Guid)

            Using dbscript As OblaTec.BW2Browser.Database.DBScript = Me.Portal.CreateDBScript
                dbscript.AddBeginTransaction()
                dbscript.AddCommitAllTransactionsOnExecute()

                ' The attach mode is read again for each selected document, so every document
                ' follows whatever GetDocumentAttachMode returns at that point.
                For i = 0 To ids.GetUpperBound(0)
                    Select Case Me.GetDocumentAttachMode
                        Case DocumentAttachMode.CopyAttachedDocument

                            'Alternative: Create multiple instances of a document and link each to this task
                            Dim document As OblaTec.BW2Browser.BusinessObjects.AttachmentItem
                            ' Opens the selected document with its own BOID so a copy can be added
                            ' to the script. The Finally block closes the document even when
                            ' adding the copy throws.
                            document = DirectCast(MyBase.OpenItem(ids(i), Me.Portal.GetItemBOID(ids(i))), OblaTec.BW2Browser.BusinessObjects.AttachmentItem)

                            Try
                                AddDocumentCopyAsAttachment(dbscript, document, True)
                            Finally
                                document.BusinessItem.Close()
                            End Try

                        Case DocumentAttachMode.CreateDocumentLinkOnly
                            ' GetRowIndex below zero means the document is not yet linked. For
                            ' example, with existing links {3, 8}, picking 8 and 11 creates a link
                            ' only for 11.
                            If t.GetRowIndex(ids(i), 0) < 0 Then
                                Dim documentLink As OblaTec.BW2Browser.BusinessObjects.BusinessItem = MyBase.CreateItem(documentLinkBOID, Nothing, True)

                                documentLink.Properties("DocumentLink_Document_ID").Value = ids(i)
                                documentLink.Properties("DocumentLink_Item_ID").Value = Me.ID
                                ' Saving to the script only queues the insert; the rows are
                                ' committed when dbscript.Execute runs after the loop.
                                documentLink.SaveAndCloseToDBScript(dbscript)
                            End If
                    End Select
                Next
                dbscript.Execute()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Scans a document into a file, attaches that file to the saved item, then deletes the
    ''' temporary file.
    ''' </summary>
    Public Sub AttachScanDocument()
        If Me.EnsureObjectIsSaved = False Then Exit Sub

        ' An empty or null result means no scan was produced, and then nothing is attached.
        Dim file As String = Documents.ScannedDocumentSearch.ScanDocument(Me)
        If String.IsNullOrEmpty(value:=file) = False Then
            MyBase.AddAttachment(file, False, Nothing)
            If IO.File.Exists(file) Then
                Try
                    ' A failed delete is only logged, so the attachment that was just added is
                    ' kept.
                    IO.File.Delete(file)
                Catch ex As Exception
                    Me.Portal.Trace.Log(ex, "Failed to delete temporary scan file", Me)
                End Try
            End If
        End If
    End Sub

    <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub ArchiveAttachments()
        ' An unsaved item has no links, so there is nothing to archive.
        If Me.ID = 0 Then Return
        ' Selects only attachment documents that are not yet archived and that have a link row
        ' pointing at this item.
        Dim t As OblaTec.BW2Browser.Tools.Table = Me.Portal.GetTable("SELECT Document_ID FROM terpDocuments WHERE Document_IsArchived = 0 AND Document_IsAttachment = 1 AND EXISTS (SELECT 1 FROM terpDocumentsLinks WHERE DocumentLink_Document_ID = Document_ID AND DocumentLink_Item_ID = " & Me.ID & ")")
        If t.RowCount = 0 Then Return
        Dim documentIDs As New List(Of Long)
        For i = 0 To t.RowCount - 1
            ' Collects the IDs so they can be passed to the job as one comma-separated parameter.
            ' For example, IDs 3 and 8 become "3,8".
            documentIDs.Add(CLng(t.GetValue(i, 0)))
        Next i
        Using dbs As Database.DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()
            Dim parameters As New Specialized.NameValueCollection
            parameters("Action") = "archive"
            parameters("DocumentIDs") = String.Join(",", documentIDs)
            ' Queues an "ArchiveDocuments" job with action "archive" instead of archiving here. A
            ' fresh GUID is used as its external key, so each call adds a separate job.
            OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs:=dbs, jobcode:="ArchiveDocuments", extkey:=System.Guid.NewGuid.ToString, params:=parameters)
            dbs.Execute()
        End Using
    End Sub

#End Region

#Region "Actions: Add Objects"


    ''' <summary>
    ''' Ensures that the current object has been saved and has persistend ID.
    ''' </summary>
    ''' <returns>Returns True if object saved or opened in edit mode. Otherwise - False.</returns>
    Protected Function EnsureObjectIsSaved() As Boolean
        ' Stays False when saving throws, so callers such as AttachDocumentLinks stop before
        ' touching the database.
        Dim objectSaved As Boolean = False

        ' Only databound objects can be saved to get an ID. Any other object type throws
        ' InvalidOperationException instead of returning False.
        If Me.BusinessObject.Type = OblaTec.BW2Browser.Infos.BusinessObjectInfo.ObjectType.Databound Then
            'Save the current object before adding the document
            If Me.ID = 0 Then
                Try
                    ' A new item (ID 0) is saved now; an item that already has an ID counts as
                    ' saved without saving again.
                    objectSaved = Me.Save()
                Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                    ' Data exceptions go to the item's own data-exception handler. Any other
                    ' exception is shown to the user in a message box, and the method then returns
                    ' False.
                    Me.OnDataException(ex, False)
                Catch ex As Exception
                    Me.MsgBox(Me.GetCaptionByKey("BW2CouldNotSaveItem") & vbNewLine & ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "Cancel")
                End Try
            Else
                objectSaved = True
            End If
        Else
            Throw New InvalidOperationException("Operation can be invoked on databound objects only")
        End If

        Return objectSaved
    End Function

#End Region


    Protected Sub HandleAdditionalRelationsGridControlEvent(sender As OblaTec.BW2Browser.Controls.TreeGrid, e As OblaTec.BW2Browser.Forms.ControlEventArg)
        ' Only the additional-relations and identifiers grids are handled; events from other
        ' TreeGrid controls pass through unchanged.
        If sender.Name = "TGAdditionalRelations" OrElse sender.Name = "TGIdentifiers" Then
            If e.Name = "RefreshingData" Then
                ' On each data refresh, FullTranslate is run on the grid's table with the related
                ' item ID and BOID columns and the Runtime_DisplayName column before the rows are
                ' shown.
                DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table.FullTranslate(Me.Portal, "ItemAdditionalRelation_Related_Item_ID", "ItemAdditionalRelation_Related_Item_BOID", "Runtime_DisplayName", "Long")
            End If
        End If
    End Sub


    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        ' The license check runs before the base save logic. If the license does not allow saving
        ' this business object, the save is aborted by throwing a cancellation exception rather
        ' than by setting Cancel.
        If Not OblaTec.BW2Browser.ClientLicenseChecker.Instance.CanSaveObject(Me.BusinessObject.ID) Then Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("CantSaveBusinessObjectBecauseOfInvalidLicense")
        MyBase.OnBeforeSave(Cancel)
    End Sub

    Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript, propertyResolver As System.Collections.Hashtable)
        ' The settings row is written only for customizable objects with the optional-import
        ' export style whose solution GUID differs from the listed one.
        If Me.BusinessObject.IsCustomizable AndAlso Me.BusinessObject.ExportStyle = OblaTec.BW2Browser.Infos.BusinessObjectInfo.ExportDataStyle.OptionalImport AndAlso Me.BusinessObject.BusinessSolutionGUID <> "bb6a8a90-5d25-401f-98dc-68c6ee5fafa5" Then
            If Not Me.BusinessObject.IsNative AndAlso Not Me.isImport Then    'Do not add customization spec, for example, for terpControlPersistence created in_DeployDocuments from recycling bin
                ' Only on the first save (ID 0), so the marker row is created once per item.
                If Me.ID = 0 Then
                    Dim BusinessObjectSetting_Overridden As OblaTec.BW2Browser.BusinessObjects.BusinessItem = MyBase.CreateItem("ffa6e226-5ddb-498c-94c7-c123e4fe352f", True)
                    BusinessObjectSetting_Overridden.Properties("BusinessObjectSetting_BusinessObject_Guid").Value = Me.BusinessObject.GUID
                    BusinessObjectSetting_Overridden.Properties("BusinessObjectSetting_Item_Guid").Value = Me.GUID
                    BusinessObjectSetting_Overridden.Properties("BusinessObjectSetting_Overridden").Value = True
                    ' The settings item goes into the same DBScript as the item itself, so both
                    ' are committed or rolled back together.
                    BusinessObjectSetting_Overridden.SaveAndCloseToDBScript(dbs)
                End If
            End If
        End If

        If Me.ID = 0 AndAlso Me.BusinessObject.IsInGroup("85099e76-655a-4a4a-bd35-56de3c5100e1") Then 'IsCommunicationParticipant
            ' Resolves this item's GUID to its ID within the pending script, because the new ID
            ' does not exist yet. That value is then used as the user ID for the password call.
            Dim strResolverString As String = OblaTec.BW2Browser.BusinessObjects.ResolveID.GetResolverString(dbs, Me.GUID)
            Me.Portal.User.SetPassword(UserID:=strResolverString, dbs:=dbs)
        End If

        ' The base save runs last, after the extra rows have been queued.
        MyBase.OnSaveInternal(dbs, propertyResolver)
    End Sub

    Protected Overrides Sub OnPostServerEvent(se As OblaTec.BW2Browser.BusinessObjects.BusinessItem.PostServerEventStructure, ByRef cancel As Boolean)
        ' Base processing runs first; assignment and then status-update details are added to the
        ' same event structure afterwards.
        MyBase.OnPostServerEvent(se, cancel)

        Me.AddItemAssignmentEventDetails(se)
        Me.AddItemStatusUpdateEventDetails(se)
    End Sub

    Protected Overrides Sub OnActionInvoke(ActionMenuItem As OblaTec.BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)
        MyBase.OnActionInvoke(ActionMenuItem)

        ' The key is lower-cased with the invariant culture, so every case label must be written
        ' in lower case.
        Select Case ActionMenuItem.Key.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Case "document:documentwizard"
                Me.ShowDocumentWizard()
            Case "document:attachfiles"
                Me.AttachFiles()
            Case "document:attachdocumentlinks"
                Me.AttachDocumentLinks()
            Case "document:attachscans"
                Me.AttachScanDocument()
        End Select
    End Sub

    ''' <summary>
    ''' Runs before an item is loaded. It adds a comment-count query to the shared open script under
    ''' the key "&lt;ItemID&gt;_CommentsCount". For example, item 42 uses "42_CommentsCount", which
    ''' OnAfterOpen reads back.
    ''' </summary>
    Public Shared Sub OnOpenItemInternal(ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal dbs As OblaTec.BW2Browser.Database.DBScript)
        Try
            If AreCommentsAvailable(ItemID, boi) Then
                ' Counts comments that are not in the recycle bin and that either belong to the
                ' current user or have a security dimension other than the item resolved from the
                ' GUID.
                dbs.AddSelect(ItemID & "_CommentsCount", "SELECT COUNT(*) FROM terpComments WHERE Comment_Item_ID=" & ItemID & " AND Comment_RecycleBin=0 AND (Comment_User_ID=" & boi.Portal.User.ID & " OR Comment_Security_Dimension_ID<>" & boi.Portal.GetItemIDbyGUID("61f493a0-c1c7-483b-9145-d318db2b8490") & ")")
            End If
        Catch ex As Exception
            ' A failure while queuing the count is only logged, so the item still opens without a
            ' comment count.
            boi.Portal.Trace.Log(ex, boi.Portal.Application.StartItem)
        End Try
        '
        'The reflection info is used to call all inherited methods of the object
        '
        ReflectionInfo.InvokeBaseClass()
    End Sub

#Region " called when an item is opened "

    ''' <summary>
    ''' After loading, non-admin users are checked against item-security settings. The result can
    ''' reject the open, downgrade it to read-only, or leave it unchanged; afterwards the comment
    ''' count queued at open time is read.
    ''' </summary>
    Protected Overrides Sub OnAfterOpen(rs As OblaTec.BW2Browser.Database.ResultSet)
        MyBase.OnAfterOpen(rs)

        'Check ReadSecurity by ItemSecurityGroup settings
        Dim BOTableIdentifier As String = ""
        Dim ColumnPrefix As String = ""

        If Not Me.Portal.User.IsAdmin Then
            ' CheckItemSecurity fills BOTableIdentifier and ColumnPrefix by reference. The check
            ' continues only when the item's own security flag is also set.
            If BusinessItem.CheckItemSecurity(Me.BusinessObject, BOTableIdentifier, ColumnPrefix) AndAlso CBool(Me.Properties(ColumnPrefix & "_ItemSecurityActive").Value) Then
                Dim sqlread As String = "SELECT TOP 1 " & ColumnPrefix & "_ID FROM " & BOTableIdentifier & " WHERE " & ColumnPrefix & "_ID = " & ID & " AND ([{IsAdmin()}]=1 OR ([{SQLTemplate.ItemsSecuritySettings.WhereStandard(COLUMNPREFIX=" & ColumnPrefix & ")}]))"
                Dim sqlwrite As String = "SELECT TOP 1 " & ColumnPrefix & "_ID FROM " & BOTableIdentifier & " WHERE " & ColumnPrefix & "_ID = " & ID & " AND ([{IsAdmin()}]=1 OR ([{SQLTemplate.ItemsSecuritySettings.SecurityWrite(COLUMNPREFIX=" & ColumnPrefix & ")}]))"
                ' Both permission queries run in one round trip. Element 0 is the read result and
                ' element 1 is the write result, and zero means no matching row.
                Dim sqlresults As Object() = Me.Portal.GetSQLValues(New String() {sqlread, sqlwrite})
                ' A read-only open needs read permission only. Write permission is not checked in
                ' this case.
                If Me.m_OpenStyle = BusinessItem.OpenStyle.OpenReadOnly Then
                    'Check if read permission is OK.
                    'The object can be opened in read only mode if we have write access but in this case must show the current version but not the predecessor.
                    If CLng(sqlresults(0)) = 0 Then
                        ' Closes the item before throwing, so a rejected open does not leave the
                        ' item open.
                        Me.Close()
                        Throw New OblaTec.BW2Global.BW2SecurityException("No read permission")
                    End If
                Else
                    ' An editable open without write permission falls back to read-only when read
                    ' is allowed. Without read permission as well, the item is closed and a
                    ' security exception is thrown.
                    If CLng(sqlresults(1)) = 0 Then
                        'No write permission
                        If CLng(sqlresults(0)) = 0 Then
                            Me.Close()
                            Throw New OblaTec.BW2Global.BW2SecurityException("No read permission")
                        Else
                            Me.Portal.Trace.Log("No write permission. Open business object in read only mode.", Me)
                            Me.m_OpenStyle = BusinessItem.OpenStyle.OpenReadOnly
                            Me.ReadOnly = True
                        End If
                    End If
                End If
            End If
        End If

        ' The count exists only if OnOpenItemInternal queued it and the query did not fail;
        ' otherwise m_CommentsCount keeps its previous value.
        If rs.HasData(ID & "_CommentsCount") Then
            m_CommentsCount = CInt(rs.GetValue(ID & "_CommentsCount", 0, 0))
        End If
    End Sub

#End Region

#Region " called when an item's shared action menu is filled "

    ''' <summary>
    ''' Fills the shared action menu in a fixed order: reports, templates, create-link actions,
    ''' identifiers, then additional relations.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
        AddReportActions(SharedActions:=sharedactions)
        AddTemplateActions(SharedActions:=sharedactions, BOInfo:=boi)
        AddCreateLinkActions(SharedActions:=sharedactions, boi:=boi)
        AddIdentifierActions(SharedActions:=sharedactions, ItemID:=ItemID, BOInfo:=boi)
        AddAdditionalRelationsActions(SharedActions:=sharedactions, ItemID:=ItemID, BOInfo:=boi)

    End Sub

    Private Shared Sub AddIdentifierActions(ByVal SharedActions As OblaTec.BW2Browser.BusinessObjects.SharedActions,
                                            ByVal ItemID As Long,
                                            ByVal BOInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo)

        ' Identifier actions are added only when the menu already has an "Identifiers" entry to
        ' hang them under.
        If SharedActions.MenuItem.KeyExists("Identifiers") Then
            Dim ActionMenuItem As OblaTec.BW2Browser.Tools.MenuItem = SharedActions.MenuItem("Identifiers")
            AddSharedMultiItemRelationAction(SharedActions, ActionMenuItem, OblaTec.BusinessSuite.Activities.ActivityBase.IdentifiersBOGuids, Nortavex.Business.Constants.Common.Objects.AdditionalRelation.Guid)

        End If

    End Sub

    Private Shared Sub AddAdditionalRelationsActions(ByVal SharedActions As OblaTec.BW2Browser.BusinessObjects.SharedActions,
                                                     ByVal ItemID As Long,
                                                     ByVal BOInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo)

        ' Likewise, relation actions need an existing "AdditionalRelations" entry.
        If SharedActions.MenuItem.KeyExists("AdditionalRelations") Then
            Dim actionMenuItem As OblaTec.BW2Browser.Tools.MenuItem = SharedActions.MenuItem("AdditionalRelations")
            AddSharedMultiItemRelationAction(SharedActions, actionMenuItem, OblaTec.BusinessSuite.Activities.ActivityBase.AdditionalRelationsBOGuids, Nortavex.Business.Constants.Common.Objects.AdditionalRelation.Guid)

        End If

    End Sub

    ''' <summary>
    ''' Adds a submenu for one browse target with "add" and "remove" shared actions. Their keys have
    ''' the form "itemrelation:add:&lt;BrowseGuid&gt;:&lt;CreateObjectGuid&gt;", and
    ''' OnSharedActionInvoke later routes them by the "itemrelation:" prefix.
    ''' </summary>
    Public Shared Sub AddSharedItemRelationAction(ByVal sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions,
                                      ByVal rootMenuItem As OblaTec.BW2Browser.Tools.MenuItem,
                                      ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo,
                                      ByVal BrowseGuid As String, ByVal CreateObjectGuid As String, Optional ByVal AdditionalProperties As System.Collections.Generic.Dictionary(Of String, Object) = Nothing)

        Try
            Dim itemPictureKey As String
            Dim currentCaption As String

            ' The browse GUID may name a business object or a business object group. The caption
            ' and picture come from whichever one exists.
            If boi.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BrowseGuid) Then

                Dim dataBoi As OblaTec.BW2Browser.Infos.BusinessObjectInfo
                dataBoi = boi.Portal.ConfigurationInfo.BusinessObjectInfos(BrowseGuid)
                itemPictureKey = dataBoi.PictureKey
                currentCaption = dataBoi.CurrentCaption

            ElseIf boi.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BrowseGuid) Then

                Dim boGroup As OblaTec.BW2Browser.Infos.BusinessObjectGroupInfo
                boGroup = boi.Portal.ConfigurationInfo.BusinessObjectGroupInfos(BrowseGuid)
                itemPictureKey = boGroup.PictureKey
                currentCaption = boGroup.CurrentCaption

            Else

                ' If the GUID matches neither, no submenu is added.
                Return

            End If

            Dim itemRelationMenuItem As OblaTec.BW2Browser.Tools.MenuItem
            itemRelationMenuItem = rootMenuItem.Add("itemrelation:" & BrowseGuid, currentCaption, itemPictureKey)
            itemRelationMenuItem.CurrentCaption = currentCaption

            ' The optional extra properties travel with the menu item in CustomData so the handler
            ' can read them when the action runs.
            itemRelationMenuItem.CustomData("AdditionalProperties") = AdditionalProperties

            sharedactions.AddSharedActionToMenu(itemRelationMenuItem, "itemrelation:add:" & BrowseGuid & ":" & CreateObjectGuid, "AddItems", "additem")
            sharedactions.AddSharedActionToMenu(itemRelationMenuItem, "itemrelation:remove:" & BrowseGuid & ":" & CreateObjectGuid, "RemoveItems", "removeitem")
        Catch
        End Try
    End Sub

    Public Shared Sub AddSharedMultiItemRelationAction(
                ByVal sharedactions As OblaTec.BW2Browser.BusinessObjects.SharedActions,
                ByVal rootMenuItem As OblaTec.BW2Browser.Tools.MenuItem,
                ByVal BrowseGuidList() As String,
                ByVal CreateObjectGuid As String)
        ' Delegates to the shared controller held in additionalRelationController, which builds
        ' entries for every browse GUID in the list under one root menu item.
        additionalRelationController.Value.AddSharedMultiItemRelationAction(sharedactions, BrowseGuidList, rootMenuItem, CreateObjectGuid)
    End Sub

    Public Shared Sub OnSharedActionInvoke(ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal ActionMenuItem As OblaTec.BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)
        ' Routes by key. The prefix checks ignore case, so "InvokeReport:..." also matches. Keys
        ' that match no case are passed on to the base class implementation.
        If ActionMenuItem.Key.StartsWith("invokereport:", StringComparison.InvariantCultureIgnoreCase) Then
            InvokeReportAction(ItemID, boi, ActionMenuItem)
        ElseIf (ActionMenuItem.Key.StartsWith("itemrelation:", StringComparison.InvariantCultureIgnoreCase)) Then
            BusinessSuiteBase.ItemRelationActionInvoked(ItemID, boi, ActionMenuItem)
        ElseIf (ActionMenuItem.Key.Equals("CopyObjectLinkToClipboard", StringComparison.CurrentCultureIgnoreCase)) Then
            Dim service As Nortavex.Business.Common.ICopyObjectLinkActionService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.ICopyObjectLinkActionService)(Nothing)
            ' Copy-link actions use only the first selected ID and BOID, so with several items
            ' selected only the first is used.
            service.CopyLinkToClipboard(New ItemUniqueId(ActionMenuItem.SharedActions.IDs(0), ActionMenuItem.SharedActions.BOIDs(0)))
        ElseIf (ActionMenuItem.Key.Equals("CopyObjectLinkToEmail", StringComparison.CurrentCultureIgnoreCase)) Then
            Dim service As Nortavex.Business.Common.ICopyObjectLinkActionService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.ICopyObjectLinkActionService)(Nothing)
            service.CreateLinkEmail(New ItemUniqueId(ActionMenuItem.SharedActions.IDs(0), ActionMenuItem.SharedActions.BOIDs(0)))
        Else
            ReflectionInfo.InvokeBaseClass()
        End If
    End Sub

#End Region

    Protected Shared Sub ItemRelationActionInvoked(ByVal ItemID As Long,
                                           ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo,
                                           ByVal ActionMenuItem As OblaTec.BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)


        ' Relation add and remove handling is resolved from the container at call time and is not
        ' implemented in this class.
        Dim manageRelation As OblaTec.BW2Browser.IManageRelationService = Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.IManageRelationService)(Nothing)
        manageRelation.ItemRelationActionInvoke(ActionMenuItem)

    End Sub

    ''' <summary>
    ''' Creates one relation item per tag ID, linking this item's ID through the first property and
    ''' the tag through the second. For example, tags {4, 7} produce two relation items. The extra
    ''' property values are applied afterwards, so they can overwrite either link column.
    ''' </summary>
    Public Overrides Sub AddRelationToDBScipt(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal firstRelationPropertyName As String, ByVal secondRelationPropertyName As String, ByVal relationItemGuid As String, tagIds() As Long, ByVal propertiesWithValues As Dictionary(Of String, Object))

        For Each tagId As Long In tagIds
            ' Each relation is queued into the caller's script and committed only when the caller
            ' executes it.
            Dim relation As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Me.CreateItem(relationItemGuid, False)
            relation.Properties(firstRelationPropertyName).Value = Me.ID
            relation.Properties(secondRelationPropertyName).Value = tagId

            'Setting the values to the relation
            For Each [property] As KeyValuePair(Of String, Object) In propertiesWithValues
                relation.Properties([property].Key).Value = [property].Value
            Next

            'saving the relation
            relation.SaveAndCloseToDBScript(dbs, False)
        Next

    End Sub

    ''' <summary>
    ''' Finds relation rows that link this item to any of the given tags and deletes each one. For
    ''' example, tagIds {4, 7} and ID 12 give "WHERE second IN (4, 7) AND first = 12".
    ''' </summary>
    Public Overrides Sub RemoveRelation(ByVal firstRelationPropertyName As String, ByVal secondRelationPropertyName As String, ByVal tableName As String, ByVal tagIds() As Long)
        ' The table info supplies the ID and BOID column names needed to identify and delete each
        ' relation row.
        Dim tableinfo As OblaTec.BW2Browser.Infos.DatabaseTableInfo = Me.Portal.ConfigurationInfo.GetTableInfo(tableName)
        Dim sql As String = String.Format(Globalization.CultureInfo.InvariantCulture,
                                vbNewLine & "Select {0}, {1},
{2}, {3}
FROM {4}
WHERE {5} IN ({6})
AND {7} = {8}", firstRelationPropertyName, secondRelationPropertyName, tableinfo.IDColumn, tableinfo.BOIDColumn, tableName, secondRelationPropertyName, String.Join(", ", tagIds), firstRelationPropertyName, Me.ID)

        'Retrieving relations between our object and one of the tags.
        Dim tr As IEnumerable(Of Nortavex.BW2Client.Extensions.ITableRow) = Nortavex.BW2Client.Extensions.DataTableProviderHelper.GetTableRows(Me.Portal.GetTable(sql))

        'Remove all relation objects.
        For Each row As Nortavex.BW2Client.Extensions.ITableRow In tr
            ' Each row is deleted straight through the portal using its own BOID. Unlike
            ' AddRelationToDBScipt, no DBScript is involved.
            Me.Portal.DeleteItem(ID:=row.AsInt64(tableinfo.IDColumn), boi:=Me.Portal.ConfigurationInfo.BusinessObjectInfos(row.AsInt64(tableinfo.BOIDColumn)))
        Next
    End Sub

    ''' <summary>
    ''' Opens a multi-select browser for the relation object and returns the chosen IDs, or Nothing
    ''' when the user cancels or selects nothing.
    ''' </summary>
    Public Overrides Function GetValueForManageRelationAction(ByVal relationObjectGuid As String, ownerKeys As IEnumerable(Of ItemUniqueId)) As Long()
        ' The relation table and columns are passed as Nothing, so the owner subquery is skipped
        ' and only the tag filter can apply.
        Dim ids = BrowseRelelatedItems(relationTable:=Nothing, ownerIdColumn:=Nothing, relationIdColumn:=Nothing, relationObjectGuid:=relationObjectGuid, ownerKeys:=ownerKeys, hostItem:=Me)
        If ids Is Nothing Then
            Return Nothing
        End If

        Return ids.ToArray()
    End Function

    ''' <summary>
    ''' Builds an optional WHERE predicate for the browse dialog. With a relation table, owner keys
    ''' 5 and 9 give "[{IDFIELD}] IN (SELECT relCol FROM table WHERE ownerCol IN (5,9))". For tag
    ''' objects, an identifier filter is appended with AND.
    ''' </summary>
    Protected Shared Function BrowseRelelatedItems(ByVal relationTable As String, ByVal ownerIdColumn As String, ByVal relationIdColumn As String, ByVal relationObjectGuid As String, ownerKeys As IEnumerable(Of ItemUniqueId), ByVal hostItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem) As IEnumerable(Of Long)
        Dim sqlWherePredicate As New System.Text.StringBuilder
        If ownerKeys IsNot Nothing AndAlso relationTable IsNot Nothing Then
            sqlWherePredicate.Append("[{IDFIELD}] IN (SELECT ").Append(relationIdColumn).Append(" FROM ").Append(relationTable).Append(" WHERE ").Append(ownerIdColumn).Append(" IN (")

            ' The enumerator loop writes a comma only between IDs, so there is no trailing comma.
            ' An empty key list throws, because "IN ()" would not be valid SQL.
            Dim keysEnumerator = ownerKeys.GetEnumerator()
            If keysEnumerator.MoveNext() Then
                While True
                    sqlWherePredicate.Append(keysEnumerator.Current.Id)
                    If Not keysEnumerator.MoveNext Then
                        Exit While
                    End If
                    sqlWherePredicate.Append(","c)
                End While
            Else
                Throw New ArgumentException("At least one id should be present in the enumeration of the owner object id")
            End If

            sqlWherePredicate.Append("))")
        End If

        ' The identifier filter is added only for tag and personal-tag relation objects, and only
        ' when owner keys are given.
        If ownerKeys IsNot Nothing AndAlso (relationObjectGuid = Nortavex.Business.Constants.Common.Objects.Tag.Guid OrElse relationObjectGuid = Nortavex.Business.Constants.Common.Objects.PersonalTag.Guid) Then
            If sqlWherePredicate.Length > 0 Then
                sqlWherePredicate.Append(" AND ")
            End If
            Dim ownerIds As Nortavex.ObjectModel.ItemUniqueId() = ownerKeys.Select(Function(p) New Nortavex.ObjectModel.ItemUniqueId(p.Id, p.Boid)).ToArray()
            sqlWherePredicate.Append(BusinessSuiteBase.GetIdentifierSqlWhere(relationObjectGuid, ownerIds))
        End If


        Dim cancel As OblaTec.BW2Browser.Forms.MessageBoxButton
        Dim ids() As Long = hostItem.BrowseMultiSelect(relationObjectGuid, sqlWherePredicate.ToString(), "", cancel)

        ' Cancel, a null result and an empty array all give Nothing, so callers check a single
        ' value.
        If cancel = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel OrElse ids Is Nothing OrElse ids.Length = 0 Then
            Return Nothing
        End If

        Return ids
    End Function

    ''' <summary>
    ''' Clears the item's read-only flag and applies that state to every additional-relations
    ''' TreeGrid found on the host form.
    ''' </summary>
    Protected Overridable Sub SetReadOnly()
        Me.ReadOnly = False

        ' Without a host form there are no controls to update; only the flag changes.
        If Me.Host IsNot Nothing Then
            For Each additionalRelationsControlName As String In BusinessSuiteBase.AdditionalRelationsTreeGridNames
                Dim treeGrid As OblaTec.BW2Browser.Controls.TreeGrid

                ' Grid names missing from the form give Nothing and are skipped.
                treeGrid = DirectCast(Me.Host.Control(additionalRelationsControlName), OblaTec.BW2Browser.Controls.TreeGrid)
                If treeGrid IsNot Nothing Then
                    treeGrid.ReadOnly = Me.ReadOnly
                    treeGrid.EnableActions = Not Me.ReadOnly

                    'Disable toolbar
                    Dim CellCount As Integer = treeGrid.ToolBar.CellCount
                    ' Only the children of the last toolbar cell are switched. Earlier cells keep
                    ' their current enabled state.
                    For Each MenuItemToolbar As OblaTec.BW2Browser.Tools.MenuItem In treeGrid.ToolBar.Cell(CellCount - 1).GetChildren
                        If Not MenuItemToolbar Is Nothing Then
                            MenuItemToolbar.Enabled = Not Me.ReadOnly
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies a default from the parent. PropertyNames is a semicolon list tried in order, and the
    ''' first parent property that exists with a non-null value wins. For example, with "A;B", where
    ''' A is missing and B holds 7, pDest becomes 7 and the loop stops.
    ''' </summary>
    Protected Overridable Overloads Sub TrySetDefaultValue(ByVal PropertyNames As String, ByVal pDest As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)
        ' When sub-requests are suppressed, nothing is read from the parent.
        If Me.SuppressSubRequests Then Exit Sub 'This may be used to prevent lock-ups.

        Dim pProperties() As String = Split(PropertyNames, ";")
        For i As Integer = 0 To pProperties.Length - 1
            Dim sPropName As String = pProperties(i)
            If Me.Parent.Properties.Exists(sPropName) Then
                Dim oValue As Object = Me.Parent.Properties(sPropName).Value
                If oValue IsNot Nothing Then
                    ' A read-only target is unlocked only for the assignment. The Finally block
                    ' restores read-only even if setting the value throws.
                    If pDest.ReadOnly Then
                        Try
                            pDest.ReadOnly = False
                            pDest.Value = oValue
                        Finally
                            pDest.ReadOnly = True
                        End Try
                    Else
                        pDest.Value = oValue
                    End If

                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Update USERVALIDATIONRULESSQL and USERVALIDATIONRULESRECOMMENDEDSQL
    ''' </summary>
    Public Sub UpdateUserValidationRulesSQL()
        ' Both rule SQL values are refreshed, standard first and then recommended.
        SetUserValidationRulesSQL()
        SetUserValidationRulesRecommendedSQL()
    End Sub

End Class
