' Dispatches the events of a TreeGrid that shows either documents or document links, on behalf of
' this business item. HandleDocumentGridControlEvent first works out from the event name or type
' and the grid's mode whether the event is available. It then applies a few adjustments that run
' regardless of that flag: the link column position, the identifier tooltip, and drag-over
' feedback. When the event is available, a chain of per-event branches takes over opening,
' deleting, context menus and new-item creation. Drops are passed on to
' HandleDocumentDragAndDropEvent, which delegates to a service from ContainerFactory.
' SetDocumentLinkRole and AttachFiles are separate entry points, and the new-item branch calls
' AttachFiles for one member GUID.
Imports System.Collections.Generic
Imports WIASCANLib
Imports OblaTec.BW2Global.DataTypes
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Managers
Imports Nortavex
Imports Nortavex.ObjectModel
Imports Nortavex.Business.Constants
Imports Nortavex.Shared.DataTypes
Imports OblaTec.BusinessSuite.DataTypes
Imports System.ComponentModel

Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    ''' <summary>
    ''' Handles the document grid control event.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="OblaTec.BW2Browser.Forms.ControlEventArg" /> instance containing the event data.</param>
    Protected Sub HandleDocumentGridControlEvent(ByVal sender As OblaTec.BW2Browser.Controls.TreeGrid, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

        ' Gates the drag-drop forwarding and the whole per-event chain at the bottom; events not
        ' named in the tests below keep False and only get the unconditional adjustments.
        Dim available As Boolean = False

        ' For these events, availability follows whether the grid shows documents; drag-over and
        ' drag-drop events qualify by their type rather than their name.
        If e.Name = "RefreshingData" OrElse e.Name = "MenuItem.OpenItem" OrElse e.Name = "MenuItem.NewItem" OrElse e.Name = "DoubleClickRow" _
           OrElse e.Name = "MenuItemsRefreshed" OrElse e.Name = "QueryHideNewItemMember" OrElse e.Name = "OnAddExternalControlMenuItems" _
           OrElse TypeOf e Is TreeGrid.DragDropEvent OrElse TypeOf e Is TreeGrid.DragOverEvent Then

            available = sender.IsGridShowingDocuments

        ElseIf e.Name = "MenuItem.DeleteItem" OrElse e.Name = "OnShowContextMenu" OrElse e.Name = "MenuItemsRefreshed" _
               OrElse e.Name = "OnAddExternalControlMenuItems" OrElse TypeOf e Is TreeGrid.DragDropEvent Then

            ' Delete and context-menu events depend instead on the grid showing document links.
            available = sender.IsGridShowingDocumentsLinks
        End If

        ' Runs on every data refresh in link mode, whether or not the event is available: the
        ' DocumentLink_BOID picture column is created on the first refresh and moved back to
        ' position 0 on later ones. Column errors are swallowed so the refresh itself goes on.
        If TypeOf e Is TreeGrid.RefreshingData Then
            With sender
                If .IsGridShowingDocumentsLinks Then
                    Try
                        If Not .Columns.Exists("DocumentLink_BOID") Then
                            Dim columnGuid = .Columns.AddAsPicture("DocumentLink_BOID", "PictureName", "table_columnheader_objecttype", "DocumentLink_BOID", False, "", False, False, True)
                            .Columns.MoveToPos(0, columnGuid)
                        Else
                            .Columns.MoveToPos(0, .Columns.Item("DocumentLink_BOID"))
                        End If
                    Catch

                    End Try
                End If
            End With
        End If

        ' Identifier lists arrive joined by "; ", so "A; B; C" is shown as three tooltip lines;
        ' other columns keep the grid's own text.
        If e.Name = "QueryTooltipText" AndAlso TypeOf e Is TreeGrid.QueryTooltipText Then
            Dim _e As TreeGrid.QueryTooltipText = e
            If _e.ColumnName = "Document_Identifier_Dimension_IDLIST" Then
                _e.Text = Replace(_e.Text, "; ", vbCrLf)
                _e.Handled = True
            End If
        End If

        ' Drag feedback is only given for payloads that carry a portal document object or a file
        ' path; other payloads leave the drop effect as it was.
        If TypeOf e Is TreeGrid.DragOverEvent Then
            If available Then
                Dim _e As TreeGrid.DragOverEvent = e

                ' Check if the dragged things has a portal document
                If _e.Argument("PortalDocumentDataObject") IsNot Nothing OrElse _e.Argument("FilePathDataObject") IsNot Nothing Then
                    Dim dataObject As IDataObject = _e.Argument("PortalDocumentDataObject")

                    ' If the drop target equals the drop source, dropping is not possible
                    Dim hashCode As Integer = sender.GetHashCode()
                    ' The source grid's hash code travels in the data object, so a match means the
                    ' drag started in this same grid and is refused. With only a file path,
                    ' dataObject is Nothing, the ?. call yields Nothing, Equals is False and Copy
                    ' is offered.
                    If hashCode.Equals(dataObject?.GetData("SourceTreeGridHashCode")) Then
                        DirectCast(_e, TreeGrid.DragDropBase).DropEffect = DragDropEffects.None

                    Else
                        DirectCast(_e, TreeGrid.DragDropBase).DropEffect = DragDropEffects.Copy
                    End If

                End If


            End If
        End If

        ' A drop is forwarded only when it carries the same payloads that drag-over accepts.
        If TypeOf e Is TreeGrid.DragDropEvent Then
            If available Then
                Dim _e As TreeGrid.DragDropEvent = e

                If _e.Argument("PortalDocumentDataObject") IsNot Nothing OrElse _e.Argument("FilePathDataObject") IsNot Nothing Then
                    HandleDocumentDragAndDropEvent(sender, e)
                End If

            End If
        End If

        ' Each branch below that takes over an event sets Handled, and most of them Return at
        ' once, so only one branch runs per event.
        If available Then
            If e.Name = "MenuItemsRefreshed" Then
                ' In link-only attach mode, the grid's delete button is relabelled with the
                ' DeleteRelation tooltip key and picture; a missing toolbar item is ignored.
                If Me.GetDocumentAttachMode = DocumentAttachMode.CreateDocumentLinkOnly AndAlso sender.IsGridShowingDocumentsLinks Then
                    Try
                        If sender.ToolBar.Exists("DeleteItem") Then
                            sender.ToolBar.Item("DeleteItem").SetToolTipTextKey("DeleteRelation")
                            sender.ToolBar.Item("DeleteItem").PictureID = "DeleteRelation"
                        End If
                    Catch

                    End Try
                End If
            ElseIf e.Name = "RefreshingData" Then
                Dim _e As TreeGrid.RefreshingData = e
                ' Hands the refreshed table to RefreshDocumentType together with the type and icon
                ' column names, then marks the refresh handled.
                Me.RefreshDocumentType(Portal, _e.Table, "Document_Type", "Document_Type_Icon")
                _e.Handled = True
                Return
            ElseIf e.Name = "OnAddExternalControlMenuItems" Then
                e.Handled = True
                Dim menuToolBar As ToolBar = e.Argument("Toolbar")
                ' The separator and the two view-mode entries are added only when the thumbnail
                ' registry setting is on; either way the event is handled.
                If Nortavex.Business.Constants.DocumentManagement.Registry.DocumentViewModeThumbnailActive.Value Then
                    menuToolBar.AddSeparator()
                    menuToolBar.Add(Menus("DocumentViewModeDetails"), False, 0)
                    menuToolBar.Add(Menus("DocumentViewModeThumbnail"), False, 0)
                End If

                Return
            ElseIf TypeOf e Is TreeGrid.OnShowContextMenu Then
                Dim _e As TreeGrid.OnShowContextMenu = e
                With sender
                    ' The row menu is cleared first, so a row that fails any test below gets no
                    ' context menu at all. A DeleteDocument menu is offered only for a real row
                    ' (not grouped, not a link, index 0 or more) whose Document_IsAttachment is
                    ' False, and only when the grid is not read-only.
                    .RowContextMenu = Nothing
                    If Not _e.IsGroupedRow AndAlso Not _e.IsLink Then
                        If _e.RowIndex >= 0 Then
                            If .InnerTable.Columns.Exists("Document_IsAttachment") AndAlso Not CBool(.InnerTable.GetValue(_e.RowIndex, "Document_IsAttachment")) Then
                                If Not .OpenItemReadOnly Then
                                    Dim contextMenuBar As New MenuBar
                                    contextMenuBar.Add(Menus("DeleteDocument"))
                                    .RowContextMenu = contextMenuBar
                                    _e.Handled = True
                                End If
                            End If
                        End If
                    End If
                End With
                Return
            ElseIf e.Name = "DoubleClickRow" Then
                Dim parentItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem
                ' If any ancestor is a BrowseLayoutItem, the method returns without setting
                ' Handled, so the double-click is left to other handling.
                parentItem = Me.Parent
                Do While parentItem IsNot Nothing
                    If TypeOf parentItem Is OblaTec.BW2Browser.BusinessObjects.BrowseLayoutItem Then
                        Exit Sub
                    End If
                    parentItem = parentItem.Parent
                Loop

                e.Handled = True
                With sender.InnerTable
                    ' Selected rows are opened in order; an archived row shows
                    ' ArchivedDocumentText and stops the loop, so selected rows after it are not
                    ' opened.
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows.Selected(i) Then

                            If .Columns.Exists("Document_IsArchived") AndAlso .GetValue(i, "Document_IsArchived") Then
                                Me.MsgBox("ArchivedDocumentText", "Information", MessageBoxStyle.Information)
                                Exit For
                            End If
                            Dim documentId As Long = .GetValue(i, "Document_ID")
                            Dim documentBoid As Long = .GetValue(i, "Document_BOID")
                            ' A registered control data provider for the document object type
                            ' takes precedence and is asked to run ViewDocument. Without one, the
                            ' document is opened as a BusinessItem and its default action is
                            ' invoked.
                            Dim documentDataProvider As IControlDataProvider = ContainerFactory.GetItem(Of IControlDataProviderFactory)().GetControlDataProvider(DocumentManagement.Objects.Document.Guid,
                                                                                                                                                                documentId)


                            If documentDataProvider IsNot Nothing Then
                                documentDataProvider.InvokeAction("ViewDocument")
                            Else
                                Dim doc As BusinessItem = Nothing
                                Try
                                    doc = Me.OpenItem(documentId, documentBoid, BusinessItem.OpenStyle.Normal)
                                    Try
                                        doc.InvokeDefaultAction()
                                        'fix doppelte documente 'quickfix
                                        If doc.Visible = False Then
                                            If doc.NeedsSave Then
                                                doc.SaveAndClose()
                                            Else
                                                doc.Close()
                                            End If
                                        End If
                                    Catch
                                        ' Any failure in the default action closes the item, and a
                                        ' failure while closing is ignored.
                                        Try
                                            doc.Close()
                                        Catch ex As Exception

                                        End Try

                                    End Try
                                Catch bc As BW2CancelledException
                                    ' A cancellation stops the remaining rows silently, whereas a
                                    ' BW2Exception shows its message before stopping.
                                    Exit For
                                Catch ex As BW2Exception
                                    Me.MsgBox(ex.Message)
                                    Exit For
                                End Try
                            End If
                        End If
                    Next
                End With
                Return
            ElseIf e.Name = "MenuItem.OpenItem" Then
                e.Handled = True
                With sender.InnerTable
                    ' The loop is the same as for double-click but shows a form: the provider's
                    ' ShowForm(False), or the item opened through the grid and shown. No archive
                    ' check applies here.
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows.Selected(i) Then

                            Dim documentId As Long = .GetValue(i, "Document_ID")
                            Dim documentBoid As Long = .GetValue(i, "Document_BOID")
                            Dim grid As TreeGrid = sender

                            Try
                                Dim documentDataProvider As IControlDataProvider = ContainerFactory.GetItem(Of IControlDataProviderFactory)().GetControlDataProvider(DocumentManagement.Objects.Document.Guid,
                                                                                                                                                                     documentId)

                                If documentDataProvider IsNot Nothing Then
                                    documentDataProvider.ShowForm(False)
                                Else
                                    Dim documentItem As BusinessItem = grid.OpenItem(documentId, documentBoid, BusinessItem.OpenStyle.Normal)
                                    Try
                                        ' Documents opened from an item that sits in the recycle
                                        ' bin are shown read-only.
                                        If Me.IsDeletedToRecycleBin Then
                                            documentItem.ReadOnly = True
                                        End If
                                        documentItem.Show()
                                    Catch
                                        Try
                                            documentItem.Close()
                                        Catch ex As Exception
                                        End Try
                                    End Try
                                End If
                            Catch bc As BW2CancelledException
                                Exit For
                            Catch ex As BW2Exception
                                Me.MsgBox(ex.Message)
                                Exit For
                            End Try
                        End If
                    Next
                End With
                Return
            ElseIf e.Name = "MenuItem.DeleteItem" Then
                ' Deletion is swallowed while this item is in the recycle bin.
                If Me.IsDeletedToRecycleBin Then
                    e.Handled = True
                    Exit Sub
                End If

                Dim count As Integer = 0
                Dim countLink As Integer = 0
                With sender
                    ' Selected attachment rows are counted in count and all other selected rows in
                    ' countLink. Without the Document_IsAttachment column both stay 0, and the
                    ' event ends handled with no prompt.
                    If .InnerTable.Columns.Exists("Document_IsAttachment") Then
                        For irow As Integer = 0 To .InnerTable.RowCount - 1
                            If .InnerTable.Rows.Selected(irow) Then
                                If .InnerTable.GetValue(irow, "Document_IsAttachment") Then
                                    count += 1
                                Else
                                    countLink += 1
                                End If
                            End If
                        Next
                    End If
                End With

                e.Handled = True
                If (count + countLink) > 0 Then
                    Dim textkey As String = "BW2ItemDeletePrompt"
                    Dim titleKey As String = "BW2ItemDeleteTitle"
                    If sender.AreMultipleRowsSelected Then textkey = "BW2ItemsDeletePrompt"
                    Dim infoDocumentLink = Portal.ConfigurationInfo.BusinessObjectInfos(DocumentManagement.Objects.DocumentLink.Guid)
                    Dim infoAttachmentLink = Portal.ConfigurationInfo.BusinessObjectInfos(DocumentManagement.Objects.DocumentAttachmentLink.Guid)
                    ' Case-insensitive placeholder values passed to the message box; for 2
                    ' attachments and 1 link, AttachmentCount is 2 and DocumentLinkCount is 1.
                    Dim keys As System.Collections.IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

                    ' The prompt follows the mix of rows. Only attachments uses the
                    ' attachment-link caption as title with DeleteAttachmentsPrompt. Only links
                    ' uses the document-link caption with DeleteDocumentLinksPrompt. A mix of both
                    ' keeps BW2ItemDeleteTitle and uses the combined prompt.
                    If countLink = 0 Then
                        titleKey = infoAttachmentLink.CurrentCaption
                        textkey = "DeleteAttachmentsPrompt"
                    ElseIf count = 0 Then
                        titleKey = infoDocumentLink.CurrentCaption
                        textkey = "DeleteDocumentLinksPrompt"
                    Else
                        textkey = "DeleteAttachmentsAndDocumentLinksPrompt"
                    End If
                    keys("DocumentLinkCount") = countLink
                    keys("AttachmentCount") = count
                    If Me.MsgBox(textkey, titleKey, MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, keys) = MessageBoxButton.Yes Then
                        With sender
                            If .InnerTable.Columns.Exists("DocumentLink_ID") Then

                                ' All deletions are queued in one script inside a transaction and
                                ' run together by Execute at the end; nothing runs without the
                                ' DocumentLink_ID column.
                                Dim ws As DBScript = Portal.CreateDBScript
                                ws.AddBeginTransaction()
                                ws.AddCommitAllTransactionsOnExecute()

                                For irow As Integer = 0 To .InnerTable.RowCount - 1
                                    If .InnerTable.Rows.Selected(irow) Then
                                        Dim documentLinkId As Long = .InnerTable.GetValue(irow, "DocumentLink_ID")
                                        Dim documentLinkBoid As Long = .InnerTable.GetValue(irow, "DocumentLink_BOID")

                                        ' A row whose link BOID is the DocumentLink object's ID
                                        ' removes only the link. Any other link BOID removes the
                                        ' link and also the row's document.
                                        If documentLinkBoid = infoDocumentLink.ID Then
                                            Dim gdi As DeleteInfo = Portal.CreateDeleteInfo()
                                            gdi.DeleteItemUnchecked(documentLinkId, documentLinkBoid)
                                            Portal.PerformDeleteInfo(gdi, ws)
                                        Else
                                            Dim gdi As DeleteInfo = Portal.CreateDeleteInfo()
                                            gdi.DeleteItemUnchecked(documentLinkId, documentLinkBoid)
                                            gdi.DeleteItem(.InnerTable.GetValue(irow, "Document_ID"), .InnerTable.GetValue(irow, "Document_BOID"))
                                            Portal.PerformDeleteInfo(gdi, ws)
                                        End If
                                    End If
                                Next

                                ' The delete server event is added to the same script only once
                                ' this item has been saved and has a non-zero ID.
                                If Me.ID <> 0 Then
                                    PostServerEvent(ws, ServerEventEnum.DeleteEvent, Portal.User.ID, Long.MaxValue, "")
                                End If

                                ws.Execute()
                            End If
                        End With
                    End If
                End If
                Return
            ElseIf TypeOf e Is TreeGrid.QueryHideNewItemMember Then
                ' This is done independently for the documents grid, where we only show the two members
                ' that the user can access
                Dim _e As TreeGrid.QueryHideNewItemMember = e

                ' The Document Wizard has higher priority than documents/attachments
                ' -------------------------------------------------------------------
                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists("54e99391-d01e-4239-8480-abe8595a1a6d") Then
                    ' The wizard entry is added only when its object is configured and the user
                    ' may read its security group. The KeyExists test keeps a repeated event from
                    ' adding a second entry.
                    Dim securityGroup = Portal.ConfigurationInfo.BusinessObjectInfos("54e99391-d01e-4239-8480-abe8595a1a6d").SecurityGroupGUID
                    If Portal.User.HasPermission(securityGroup, ItemPermission.Read) Then
                        If Not _e.MenuItem.KeyExists("DocumentWizard") Then
                            ' The sorting order within the new item menu is defined through creating the menu items
                            ' in a specific order. This is because when the new item member is created, we use the sort
                            ' key of the TreeGridControl and the new item, is therefore always created at the bottom
                            _e.MenuItem.Add("DocumentWizard", "DocumentWizard", "documentwizard").CustomData("SortKey") = "999" ' Much too high as to be visible
                        End If
                    End If
                End If

                ' Explicitly set the sort key so we can always sort these two items
                _e.SortKey = _e.BusinessObjectInfo.Code

                ' The caption and picture for this member follow the attach mode:
                ' CopyAttachedDocument gives Document_Link_Attachment, and any other mode gives
                ' Document_Link. Members matching neither GUID only get the sort key and stay
                ' unhandled.
                If _e.BusinessObjectInfo.GUID = "c47188bb-18e1-4bee-9ec9-83bcc6b5d213" Then
                    If Me.GetDocumentAttachMode = DocumentAttachMode.CopyAttachedDocument Then
                        _e.PictureKey = "Document_Link_Attachment"
                        _e.CaptionKey = "Document_Link_Attachment"
                    Else
                        _e.PictureKey = "Document_Link"
                        _e.CaptionKey = "Document_Link"
                    End If

                    _e.Handled = True


                ElseIf _e.BusinessObjectInfo.GUID = "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8" Then
                    _e.PictureKey = "Document_Attachment"
                    _e.CaptionKey = "Document_Attachment"
                    _e.Handled = True

                End If

                Return
            ElseIf e.Name = "MenuItem.NewItem" Then
                ' Handled is set up front, so nothing is created while in the recycle bin or after
                ' a failed save.
                e.Handled = True
                If Me.IsDeletedToRecycleBin Then
                    Return
                End If
                ' An unsaved databound item is saved first. A data exception goes to
                ' OnDataException and any other failure shows BW2CouldNotSaveItem; both abort the
                ' new item.
                If Me.ID = 0 AndAlso Me.BusinessObject.Type = BusinessObjectInfo.ObjectType.Databound Then
                    Try
                        Me.Save()
                    Catch ex As BW2DataException
                        Me.OnDataException(ex, False)
                        Return
                    Catch ex As Exception
                        Me.MsgBox(Me.GetCaptionByKey("BW2CouldNotSaveItem") & vbCrLf & ex.Message, "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "Cancel")
                        Return
                    End Try
                End If
                ' The key comes from the drop-down's selected entry, falling back to the grid's
                ' BusinessObjectGUID, while a plain NewItem button uses DefaultBusinessObjectGUID.
                ' An empty key skips creation.
                Dim memberToAdd As String = sender.BusinessObjectGUID
                If TypeOf sender.MenuItem("NewItem") Is DropDownButtonMenuItem Then
                    Dim ddb As DropDownButtonMenuItem = CType(sender.MenuItem("NewItem"), DropDownButtonMenuItem)
                    If ddb.SelectedItem IsNot Nothing Then
                        memberToAdd = ddb.SelectedItem.Key
                    End If
                Else : memberToAdd = sender.DefaultBusinessObjectGUID
                End If


                If memberToAdd <> "" Then
                    Try

                        ' Keys map to the wizard, AttachFiles, AttachDocumentLinks and
                        ' AttachScanDocument; unknown keys do nothing, and any exception is only
                        ' logged to the portal trace.
                        Select Case memberToAdd

                            Case "DocumentWizard"

                                Me.ShowDocumentWizard()

                            Case "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8"

                                Me.AttachFiles()

                            Case "c47188bb-18e1-4bee-9ec9-83bcc6b5d213"

                                Me.AttachDocumentLinks()

                            Case "e0dc9b8e-5983-42b7-ab5d-8fa802c549b7"

                                Me.AttachScanDocument()

                        End Select

                    Catch ex As Exception
                        Portal.Trace.Log(ex, Me)
                    End Try
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles a drag and drop event in a document control.
    ''' </summary>
    ''' <param name="sender">The control which received the event.</param>
    ''' <param name="e">The <see cref="ControlEventArg"/> with information about the event.</param>
    Private Sub HandleDocumentDragAndDropEvent(sender As TreeGrid, e As ControlEventArg)
        ' Reject the command if the object has already been closed
        ' --------------------------------------------------------
        If Me.IsClosed Then
            ' A closed owner cannot take the dropped documents, so the drop is aborted by throwing
            ' BW2CancelledException.
            Throw New BW2CancelledException("Downloading documents cancelled since the owner object has been closed", Nothing)
        End If

        If TypeOf e Is TreeGrid.DragDropEvent Then
            ' The command requires the control to be in document mode
            ' -------------------------------------------------------
            If sender.IsGridShowingDocuments OrElse sender.IsGridShowingDocumentsLinks Then
                ' Re-checks that the grid is in a document mode, then hands the event and this
                ' item to the drag-and-drop service resolved from ContainerFactory.
                ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.IDocumentDragAndDropService)().HandleDocumentDragAndDropEvent(e, Me)
            End If

        End If
    End Sub

#Region "Functions"

    ''' <summary>
    ''' Sets a role for all selected customer-document links.
    ''' </summary>
    ''' <param name="documentGrid">The document tree grid.</param>
    ''' <remarks>
    ''' This function will present a browse view on the document link role objects. The method will place the business item ID 
    ''' of the selected role in the ID field of the link(s) and save the link(s).
    ''' </remarks>
    Protected Sub SetDocumentLinkRole(documentGrid As TreeGrid)
        ' Limits the role browse to this object's group IDs; groups 3 and 7 give
        ' "Dimension_Custom1_Item_ID IN (3,7)".
        Dim whereClause As String = $"Dimension_Custom1_Item_ID IN ({String.Join(",", Me.BusinessObject.GetGroupIDs)})"
        Dim answer As MessageBoxButton
        ' Browse returns the chosen role ID and sets answer by reference; Cancel leaves every link
        ' untouched.
        Dim roleId As Long = Me.Browse("c5eff7a0-611e-48a1-bff2-ae077706c5cd", 0, whereClause, "", answer)

        ' Set the link role(s)
        If answer <> MessageBoxButton.Cancel Then
            With documentGrid.InnerTable
                ' Each selected grid ID is mapped back to its row to read DocumentLink_ID. Each
                ' link is opened, changed and saved on its own, so an exception stops the loop
                ' with the earlier links already saved.
                For Each ix As Long In documentGrid.GetSelectedIDs
                    Dim linkID As Long = .GetValue(documentGrid.GetRowIndex(ix), "DocumentLink_ID")
                    Dim link As BusinessItem = Nothing

                    Try
                        link = Me.OpenItem(linkID, BusinessItem.OpenStyle.Normal, Nothing)

                        ' Set the link role
                        link.Properties("DocumentLink_Role_Dimension_ID").Value = roleId
                        link.SaveAndClose()

                    Finally
                        ' Closes the link whenever SaveAndClose did not, for example when setting
                        ' the property or saving threw.
                        If link IsNot Nothing AndAlso link.IsClosed = False Then
                            link.Close()
                        End If
                    End Try

                Next
            End With

            ' Refresh the data we have locally
            documentGrid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Adds attachments only after EnsureObjectIsSaved returns True, then calls the base
    ''' AddAttachment with False; the new-item branch calls this for the member shown as
    ''' Document_Attachment.
    ''' </summary>
    Public Sub AttachFiles()
        If EnsureObjectIsSaved() Then
            MyBase.AddAttachment(False)
        End If
    End Sub

#End Region


End Class
