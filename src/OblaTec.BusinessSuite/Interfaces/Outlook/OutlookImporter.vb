Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports System.IO
Imports System.Text.RegularExpressions
Imports Nortavex
Imports Nortavex.Business.CRM.Documents

Namespace Interfaces.Outlook
    ''' <summary>
    ''' Imports items from the local Outlook profile, reached through late-bound COM, into email
    ''' business items and mirrors the Outlook folder tree as per-user folder dimensions.
    ''' ImportInbox drives a run, LoopFolderAndSubFolder walks the folders and LoopFolder converts
    ''' items into SQL queued in batched DB scripts. GetFolderIDByName and CreatePrivateIdentifier
    ''' tie each item to its folder. A mapping table keyed by the Outlook EntryID keeps items from
    ''' being imported twice across runs. The stop and running flags coordinate the import loop with
    ''' the Stop button and the close handler.
    ''' </summary>
    Public Class OutlookImporter
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Set by a Stop button click. It is checked between items and between folders, so an item
        ''' already being converted is finished before the run ends.
        ''' </summary>
        Dim m_stop As Boolean = False
        ''' <summary>
        ''' True only while ImportInbox is inside its Try block. OnClose reads it to refuse closing
        ''' the form in the middle of an import.
        ''' </summary>
        Dim m_running As Boolean = False
        ''' <summary>
        ''' Maps "userID.folderPath" to a folder dimension ID. GetFolderIDByName fills it, so each
        ''' path is looked up or created at most once per instance. Entries are never removed.
        ''' </summary>
        Private htF As New Hashtable
        Private documentService As IDocumentService

        ''' <summary>
        ''' Resolves the document service from the container once. LoopFolder uses it to store
        ''' attachments that are not embedded in the HTML body.
        ''' </summary>
        Public Sub New()
            documentService = ContainerFactory.GetItem(Of IDocumentService)(Nothing)
        End Sub

        ''' <summary>
        ''' Returns the folder dimension ID for a backslash-separated Outlook path and creates any
        ''' missing folders on the way. The path is split at its last backslash and the parent part
        ''' is resolved first by recursion. For example, "Inbox\Projects\A" resolves "Inbox" (parent
        ''' 0), then "Projects" under it, then "A" under that. Every level, including newly created
        ''' ones, is cached under its full path.
        ''' </summary>
        Public Function GetFolderIDByName(userID As Int64, n As String) As Int64
            ' A zero user would match folders that have no owner, so the call is refused instead.
            If userID = 0 Then Throw New BW2Exception("No user specified")
            ' A missing key returns Nothing, which converts to 0. Any nonzero value therefore
            ' means a cache hit.
            Dim id As Int64 = htF.Item(userID & "." & n)
            If id Then Return id
            Dim PID As Int64 = 0
            Dim realName As String = n, idx As Int32 = n.LastIndexOf("\")
            If idx >= 0 Then
                PID = GetFolderIDByName(userID, n.Substring(0, idx))
                realName = n.Substring(idx + 1)
            End If
            ' A segment written as "($Key)" is a caption key. For "($Sent)" (length 7),
            ' Substring(2, 4) gives "Sent", and that key is then replaced by its caption text,
            ' which becomes the folder name.
            If realName.StartsWith("($") AndAlso realName.EndsWith(")") Then
                realName = realName.Substring(2, realName.Length - 3)
                realName = Me.GetCaptionByKey(realName)
            End If
            ' Looks for a folder of this business object type, owned by the user, with the same
            ' name under the same parent. COALESCE lets root folders, stored with a null parent,
            ' match PID 0. Single quotes in the name are doubled for the SQL literal.
            id = GetSQLValue("SELECT Dimension_ID FROM terpDimensions WHERE Dimension_Custom1_Item_ID=" & userID &
                             " AND COALESCE(Dimension_Parent_Dimension_ID,0)=" & PID &
                             " AND Dimension_Name='" & Replace(realName, "'", "''") & "'" &
                             " AND Dimension_BOID=" & Portal.GetItemIDbyGUID("9c8da30c-6cad-4b2c-af39-4ebfebd93a70"))
            ' When no folder matches, it is created and saved at once, because child folders and
            ' mail relations need its real ID.
            If id = 0 Then
                Dim fol As BusinessItem = Me.CreateItem("9c8da30c-6cad-4b2c-af39-4ebfebd93a70", False)
                fol.Properties("Dimension_Name").Value = realName
                ' The caption in the user's current language gets the same text as the name.
                fol.Properties("Caption_Caption" & Portal.User.CurrentLanguage).Value = realName
                fol.Properties("Dimension_Picturename").Value = "folder"
                fol.Properties("Dimension_Custom1_Item_ID").Value = userID

                ' Root folders leave the parent property unset instead of writing 0.
                If PID Then fol.Properties("Dimension_Parent_Dimension_ID").Value = PID
                fol.SaveAndClose()
                id = fol.ID
            End If
            ' The cache key uses the full path n, not the last segment, so equal names under
            ' different parents stay distinct.
            htF.Item(userID & "." & n) = id
            Return id
        End Function

        ''' <summary>
        ''' Runs a complete import of three default Outlook folders and their subfolders for the
        ''' current user. The buttons are switched while the form is visible and restored in
        ''' Finally, so the form is usable again even when the import throws.
        ''' </summary>
        <CallableAction(CallableActionMode.None)> _
        Public Sub ImportInbox()
            Me.m_stop = False
            If Visible Then
                Me.Host.Control("ButtonImportInbox").Enabled = False
                Me.Host.Control("ButtonStop").Enabled = True
                ' The host form cannot be hidden while the import runs.
                Me.Host.GetFormHost.AllowHide = False
            End If
            Try
                Me.m_running = True

                ' Deletes mapping rows whose item no longer exists in tbw2Items. Mails whose
                ' business items were deleted are then imported again instead of being skipped as
                ' already known.
                Dim DBS As DBScript = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()
                DBS.AddSQL("DELETE FROM terpInterfacesMappings WHERE InterfaceMapping_Item_ID IS NOT NULL AND InterfaceMapping_Item_ID NOT IN (SELECT Item_ID FROM tbw2Items)")
                DBS.Execute()

                ' Default folder numbers for GetDefaultFolder. The same three folders are imported
                ' below, but in the order 5, 16, 6.
                Dim arr As Int32() = {16, 6, 5}
                ' Every member access on these COM objects is resolved at run time, so a wrong
                ' member name fails only when that line executes.
                Dim objOutlook As Object = CreateObject("Outlook.Application")
                Dim objAccount As Object = objOutlook.GetNamespace("MAPI")   ' Get the MAPI namespace
                Dim total As Int32 = 0, curr As Int32 = 0
                ' Counting every item first gives a fixed denominator for the percentage in
                ' LoopFolder. The curr counter then advances across all three folder trees.
                For i As Int32 = 0 To arr.GetUpperBound(0)
                    total += CountFolderItems(objAccount.GetDefaultFolder(arr(i)))
                Next
                ' An empty mailbox would make curr / total divide by zero in the progress text;
                ' setting total to 1 keeps it defined.
                If total = 0 Then total = 1
                ' Each folder tree starts only if Stop was not pressed during the previous one.
                If Not (Me.m_stop) Then
                    LoopFolderAndSubFolder(objAccount.GetDefaultFolder(5), "", curr, total)
                End If
                If Not (Me.m_stop) Then
                    LoopFolderAndSubFolder(objAccount.GetDefaultFolder(16), "", curr, total)
                End If
                If Not (Me.m_stop) Then
                    LoopFolderAndSubFolder(objAccount.GetDefaultFolder(6), "", curr, total)
                End If
            Finally
                ' Runs whether the import finished, was stopped or threw, and undoes the button
                ' and hide changes made above.
                If Me.Visible Then
                    Me.Host.Control("ButtonImportInbox").Enabled = True
                    Me.Host.Control("ButtonStop").Enabled = False
                    Me.Host.GetFormHost.AllowHide = True
                End If
                ' Cleared here so OnClose allows closing again once the import has ended, however
                ' it ended.
                Me.m_running = False
                SetProgress("")
            End Try
            ' No completion message is shown after Stop. An exception also skips the message,
            ' because it leaves the Sub before this point.
            If Not (Me.m_stop) Then
                MsgBox("ImportComplete", "Prime", New MessageBoxStyle() _
                   , MessageBoxButtonStyle.OKOnly _
                 , Nothing, "")
            End If
        End Sub

        ''' <summary>
        ''' Counts the items of a folder plus all its subfolders by recursion. Outlook collections
        ''' are 1-based, hence the loop from 1 to Count. Items of every class are counted, and
        ''' LoopFolder also advances curr for every item, so the two counts agree.
        ''' </summary>
        Private Function CountFolderItems(f As Object) As Int32
            Dim c As Int32 = f.Items.Count
            If (f.Folders) IsNot Nothing Then
                For i As Int32 = 1 To f.Folders.Count
                    c += CountFolderItems(f.Folders(i))
                Next
            End If
            Return c
        End Function
        ''' <summary>
        ''' Walks depth-first, importing a folder's own items before its subfolders. name carries
        ''' the path joined with backslashes, the same separator GetFolderIDByName splits on, so
        ''' nested Outlook folders become nested folder dimensions. curr is ByRef so the running
        ''' count survives the recursion.
        ''' </summary>
        Private Sub LoopFolderAndSubFolder(f As Object, name As String, ByRef curr As Int32, total As Int32)
            If Not (Me.m_stop) Then
                If name <> "" Then
                    name = name & "\" & f.Name
                Else
                    name = f.Name
                End If
                ' The owner is always the logged-in user, matching the user filter on the mapping
                ' table in LoopFolder.
                Dim FolderID As Int64 = Me.GetFolderIDByName(Portal.User.ID, name)
                LoopFolder(f, FolderID, curr, total)
                If (f.Folders) IsNot Nothing Then
                    For i As Int32 = 1 To f.Folders.Count
                        Me.LoopFolderAndSubFolder(f.Folders(i), name, curr, total)
                        ' Skips the remaining sibling folders once Stop is set.
                        If (Me.m_stop) Then Exit For
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Converts the items of one Outlook folder, not its subfolders, into business items.
        ''' Already imported EntryIDs are read once per folder into t. Each new item is queued into
        ''' a DB script together with its mapping row, folder relation and attachments. The script
        ''' runs after more than 20 new items and once more in Finally.
        ''' </summary>
        Private Sub LoopFolder(f As Object, FolderID As Int64, ByRef curr As Int32, total As Int32)
            If Not (Me.m_stop) Then
                ' Column 1 holds the external key, the Outlook EntryID that GetRowIndex searches
                ' below. Rows are not added to t during the loop.
                Dim t As Table = Me.GetTable("SELECT InterfaceMapping_Item_ID, InterfaceMapping_ExternalKey FROM terpInterfacesMappings WHERE InterfaceMapping_InterfaceName='Outlook' AND InterfaceMapping_ObjectName='Mail' AND InterfaceMapping_User_ID=" & Portal.User.ID)
                Dim DBS As DBScript = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()
                DBS.SuppressServerEvents = True
                DBS.AutomaticCacheUpdate = False
                ' Counts the items queued into the current script since it last executed.
                Dim toCommit As Int32 = 0
                Try
                    With f.Items
                        For t1 As Int32 = 1 To .Count
                            Dim current As Object
                            ' Each item has its own Try, so a failing item is logged and the loop
                            ' moves on, and curr is still advanced for it.
                            Try
                                current = f.Items(t1)
                                Dim activity As BusinessItem
                                ' Class 41 items are stored without sender or recipients. Class 43
                                ' items get the full mail treatment below. Items of other classes
                                ' are only counted.
                                If CInt(current.class) = 41 Then
                                    ' Example: with curr 45 of total 200 the text reads "45 / 200
                                    ' (22%)", because CInt(22.5) rounds to the even number 22. The
                                    ' second argument passes the fraction 0.225.
                                    SetProgress(f.name & " : " & curr & " / " & total & " (" & Format(CInt(curr / total * 100), "0") & "%)", curr / total)
                                    ' A negative index means this EntryID has no mapping yet, so
                                    ' the item has not been imported for this user.
                                    Dim rowIndex As Int32 = t.GetRowIndex(current.entryid, 1)
                                    If (rowIndex < 0) Then
                                        'Check if exists in Database
                                        activity = Me.CreateItem(Portal.EmailBusinessObjectGUID, True)
                                        activity.Silent = True
                                        Dim m_text As String = ""
                                        ' HTMLbody is read inside its own Try because it may
                                        ' throw. An empty or failed HTML body falls back to the
                                        ' plain Body.
                                        Try
                                            m_text = current.HTMLbody
                                        Catch
                                        End Try
                                        If m_text = "" Then
                                            m_text = current.Body
                                        End If
                                        ' An empty subject is replaced by the translated
                                        ' "NoSubject" caption.
                                        If current.subject = "" Then
                                            activity.Properties("Activity_Subject").Value = Me.GetCaptionByKey("NoSubject")
                                        Else
                                            activity.Properties("Activity_Subject").Value = current.subject
                                        End If
                                        activity.Properties("Activity_Keywords").Value = current.categories
                                        ' No sender or recipients are read for this class; "-"
                                        ' fills both fields.
                                        activity.Properties("Activity_From").Value = "-"
                                        activity.Properties("Activity_To").Value = "-"
                                        activity.Properties("Activity_DateStart").Value = current.lastmodificationtime

                                        Dim u As String = ""
                                        ' Importance 0, 1 and 2 map to the low, normal and high
                                        ' priority dimensions. Any other value stores an empty
                                        ' string.
                                        Select Case CInt(current.importance)
                                            Case 0
                                                u = "8b7a0846-aba1-41f3-8135-12a391175e18" '"Low"
                                            Case 1
                                                u = "0bc599b5-1c28-4ede-a7ff-ec65482017b0" '"Normal"
                                            Case 2
                                                u = "49771f09-eaf4-42fd-8f4a-1f6b83716d72" '"High"
                                        End Select
                                        activity.Properties("Activity_Priority_Dimension_ID").Value = u

                                        u = ""
                                        activity.Properties("Activity_TID").Value = current.ConversationTopic
                                        ' The EntryID is also the external key written to the
                                        ' mapping table below.
                                        activity.Properties("Activity_UID").Value = current.EntryID
                                        Dim activityIcon As String = "e47fd727-44db-4a67-8178-af44fc32c7f3"
                                        Dim activityStatus As String = "e8b8d56c-e651-48c8-9aa2-169380be1dc6"
                                        activity.Properties("Activity_Icon_Dimension_ID").Value = activityIcon
                                        activity.Properties("Activity_Status_Dimension_ID").Value = activityStatus
                                        ' Sensitivity is read, but no case does anything, so it
                                        ' has no effect on the stored item.
                                        Select Case CInt(current.sensitivity)
                                            Case 0 'Normal
                                            Case 1 'Personal
                                            Case 2 'Private
                                            Case 3 'Confidential
                                        End Select
                                        ' Only counts the attachments, to decide whether the
                                        ' attachment loop below runs.
                                        Dim countAtt As Int32 = 0
                                        For iatt As Int32 = 1 To current.Attachments.Count
                                            countAtt += 1
                                        Next
                                        ' Inserting a space after "[{" means the stored text never
                                        ' keeps the exact sequence "[{ResultSet.".
                                        activity.Properties("Activity_Remarks").Value = Replace(m_text, "[{ResultSet.", "[{ ResultSet.")
                                        toCommit += 1
                                        ' This is the business object ID, the item's type, not the
                                        ' item's own ID, which does not exist until the script
                                        ' runs. It fills InterfaceMapping_Item_BOID.
                                        Dim activityID As Int64 = activity.BusinessObject.ID
                                        ' The item is queued into the script instead of being
                                        ' saved now. The item, its mapping row and its attachments
                                        ' are then written together when DBS executes.
                                        activity.SaveAndCloseToDBScript(DBS, False)
                                        ' The item ID comes from a resolver expression on the
                                        ' unsaved item's GUID and is filled in when the script
                                        ' runs. The EntryID is passed as parameter @1 instead of
                                        ' being concatenated into the SQL.
                                        DBS.AddSQL("INSERT INTO terpInterfacesMappings (InterfaceMapping_InterfaceName, InterfaceMapping_Item_ID, InterfaceMapping_Item_BOID, InterfaceMapping_ExternalKey, InterfaceMapping_ObjectName, InterfaceMapping_User_ID) VALUES ('Outlook'," & ResolveID.GetResolverString(DBS, activity.GUID) & "," & activityID & ",@1,'Mail'," & Portal.User.ID & ")", CStr(current.entryid))
                                        ' Lets the UI process events, which is how a Stop click
                                        ' reaches OnControlEvent during the loop.
                                        Me.Application.DoEvents(False)

                                        ' Relates the new item to its folder dimension inside the
                                        ' same script.
                                        CreatePrivateIdentifier(DBS, activity, FolderID)

                                        If countAtt > 0 Then
                                            For iatt As Int32 = 1 To current.Attachments.Count
                                                ' Each attachment gets its own GUID directory, so
                                                ' two attachments with the same file name cannot
                                                ' overwrite each other. The file and directory are
                                                ' removed after the upload.
                                                Dim TempPath As String = Portal.TempPath & System.Guid.NewGuid.ToString & "\"
                                                Directory.CreateDirectory(TempPath)
                                                Dim ffNameTemp As String = TempPath & current.Attachments.Item(iatt).FileName
                                                current.Attachments.Item(iatt).SaveAsFile(ffNameTemp)
                                                Try
                                                    ' A security exception is recorded as an item action
                                                    ' carrying its message for this session. Any other
                                                    ' failure is ignored here, so the temporary file is
                                                    ' still deleted.
                                                    documentService.CreateAttachment(DBS, New ResolveID(activity.UniqueId), ffNameTemp, 0L, Nothing, Nothing, False, Nothing)
                                                Catch ex As BW2SecurityException
                                                    DBS.AddSQL("INSERT INTO tbw2ItemsActions ( ItemAction_Item_ID, ItemAction_Session_ID, ItemAction_ActionGuid, ItemAction_Open_Item_ID ) " &
                                                    "VALUES ( " & activity.ID & ", " & Portal.SessionID & ", @1,NULL)", ex.Message)
                                                Catch ex As Exception
                                                End Try

                                                Me.Application.DoEvents(False)
                                                Dim fi1 As New FileInfo(ffNameTemp)
                                                ' The read-only attribute is cleared first, because
                                                ' FileInfo.Delete fails on read-only files.
                                                fi1.Attributes = fi1.Attributes And Not FileAttributes.ReadOnly
                                                fi1.Delete()
                                                Directory.Delete(TempPath, True)
                                            Next
                                        End If
                                    Else
                                        'Item Exists on Database
                                        Me.Application.DoEvents(False)
                                    End If
                                ElseIf CInt(current.class) = 43 Then
                                    '43 - Mail
                                    SetProgress(f.name & " : " & curr & " / " & total & " (" & Format(CInt(curr / total * 100), "0") & "%)", curr / total)
                                    ' Same EntryID check as in the class 41 branch.
                                    Dim rowIndex As Int32 = t.GetRowIndex(current.entryid, 1)
                                    If (rowIndex < 0) Then
                                        'Check if exists in Database
                                        activity = Me.CreateItem(Portal.EmailBusinessObjectGUID, True)
                                        activity.Silent = True
                                        Dim m_text As String = ""
                                        Try
                                            m_text = current.HTMLbody
                                        Catch
                                        End Try
                                        If m_text = "" Then
                                            m_text = current.Body
                                        End If
                                        If current.subject = "" Then
                                            activity.Properties("Activity_Subject").Value = Me.GetCaptionByKey("NoSubject")
                                        Else
                                            activity.Properties("Activity_Subject").Value = current.subject
                                        End If
                                        activity.Properties("Activity_Keywords").Value = current.categories
                                        Dim c_address As String = ""
                                        Try
                                            ' A sender address starting with "/" is replaced by
                                            ' the sender's display name. The name is also used
                                            ' when reading the address throws.
                                            If CStr(current.SenderEmailAddress).StartsWith("/") Then
                                                c_address = current.SenderName
                                            Else
                                                c_address = current.SenderEmailAddress
                                            End If
                                        Catch
                                            c_address = current.SenderName
                                        End Try
                                        Dim c_ToAddress As String = ""
                                        Try
                                            With current
                                                ' Joins the To recipients (type 1) with "; ", using
                                                ' the name for any address that starts with "/". If
                                                ' any recipient access throws, the whole list is
                                                ' replaced by the item's To text.
                                                For irec As Int32 = 1 To .Recipients.Count
                                                    If .Recipients(irec).Type = 1 Then 'To
                                                        If c_ToAddress <> "" Then
                                                            c_ToAddress &= "; "
                                                        End If
                                                        If Not CStr(.Recipients(irec).Address).StartsWith("/") Then
                                                            c_ToAddress += .Recipients(irec).Address
                                                        Else
                                                            c_ToAddress += .Recipients(irec).Name
                                                        End If
                                                    End If
                                                Next
                                            End With
                                        Catch
                                            c_ToAddress = current.To
                                        End Try
                                        Dim c_Cc As String = ""
                                        Try
                                            With current
                                                ' Same joining for CC recipients (type 2). On error
                                                ' the list falls back to the item's Cc text.
                                                For irec As Int32 = 1 To .Recipients.Count
                                                    If .Recipients(irec).Type = 2 Then 'CC
                                                        If c_Cc <> "" Then
                                                            c_Cc &= "; "
                                                        End If
                                                        If Not CStr(.Recipients(irec).Address).StartsWith("/") Then
                                                            c_Cc += .Recipients(irec).Address
                                                        Else
                                                            c_Cc += .Recipients(irec).Name
                                                        End If
                                                    End If
                                                Next
                                            End With
                                        Catch
                                            c_Cc = current.Cc
                                        End Try
                                        Dim c_BCc As String = ""
                                        Try
                                            With current
                                                ' Same joining for BCC recipients (type 3), but with
                                                ' no fallback. On error the list keeps whatever was
                                                ' collected before the failure.
                                                For irec As Int32 = 1 To .Recipients.Count
                                                    If .Recipients(irec).Type = 3 Then 'BCC
                                                        If c_BCc <> "" Then
                                                            c_BCc &= "; "
                                                        End If
                                                        If Not CStr(.Recipients(irec).Address).StartsWith("/") Then
                                                            c_BCc += .Recipients(irec).Address
                                                        Else
                                                            c_BCc += .Recipients(irec).Name
                                                        End If
                                                    End If
                                                Next
                                            End With
                                        Catch
                                        End Try
                                        activity.Properties("Activity_From").Value = c_address
                                        activity.Properties("Activity_To").Value = c_ToAddress
                                        ' CC and BCC go into runtime properties, not Activity_
                                        ' fields.
                                        activity.Properties("Runtime_Cc").Value = c_Cc
                                        activity.Properties("Runtime_Bcc").Value = c_BCc

                                        ' Sent items are dated by their send time; all others by
                                        ' their receive time.
                                        If current.sent Then
                                            activity.Properties("Activity_DateStart").Value = current.senton
                                        Else
                                            activity.Properties("Activity_DateStart").Value = current.receivedtime
                                        End If

                                        Dim u As String = ""
                                        Select Case CInt(current.importance)
                                            Case 0
                                                u = "8b7a0846-aba1-41f3-8135-12a391175e18" '"Low"
                                            Case 1
                                                u = "0bc599b5-1c28-4ede-a7ff-ec65482017b0" '"Normal"
                                            Case 2
                                                u = "49771f09-eaf4-42fd-8f4a-1f6b83716d72" '"High"
                                        End Select
                                        activity.Properties("Activity_Priority_Dimension_ID").Value = u

                                        u = ""
                                        ' Flag status 1 maps to the complete dimension. Status 2
                                        ' picks a colour dimension by flag icon 1 to 6. Every
                                        ' other combination leaves the flag empty.
                                        Select Case CInt(current.flagstatus)
                                            Case 0
                                                u = ""  '"NotFlagged"
                                            Case 1
                                                u = "f047698a-8722-42fa-9369-8e970580b8c0" '"Complete"
                                            Case 2
                                                Select Case CInt(current.flagicon)
                                                    Case 1
                                                        u = "10799a49-5c9f-4b67-9af5-9c0840339d1a" '"Purple"
                                                    Case 2
                                                        u = "aeafac56-0559-4bbb-8a08-e46beccc44d9" '"Orange"
                                                    Case 3
                                                        u = "54ab182b-56c5-4946-9017-aa601afd2cb0" '"Green"
                                                    Case 4
                                                        u = "49ab9e06-010b-4f65-94e0-d0829226a721" '"Yellow"
                                                    Case 5
                                                        u = "03ef10a2-9b09-460d-be04-faf2aad8893c" '"Blue"
                                                    Case 6
                                                        u = "f6416c41-1a88-41ca-9efc-fa4068fa9eef" '"Red"
                                                    Case Else
                                                        u = ""
                                                End Select
                                        End Select
                                        activity.Properties("Activity_Flag_Dimension_ID").Value = u

                                        ' The reminder date is set only when a reminder is active;
                                        ' otherwise the property is left untouched.
                                        If current.reminderset Then
                                            activity.Properties("Activity_DateReminder").Value = current.remindertime
                                        End If
                                        activity.Properties("Activity_TID").Value = current.ConversationTopic
                                        activity.Properties("Activity_UID").Value = current.EntryID
                                        Dim activityIcon As String = ""
                                        Dim activityStatus As String = ""
                                        ' Chooses one of three icon and status pairs: sent with a
                                        ' receiver name, sent without one, or not sent. In the
                                        ' first case the status depends on
                                        ' Runtime_ImportInboxCompleted. OnCreate adds that
                                        ' property as True, so the first GUID is used unless the
                                        ' property is changed.
                                        If current.Sent Then
                                            If current.ReceivedByName <> "" Then
                                                activityIcon = "e47fd727-44db-4a67-8178-af44fc32c7f3"
                                                activityStatus = IIf(Me.Properties("Runtime_ImportInboxCompleted").Value, "e8b8d56c-e651-48c8-9aa2-169380be1dc6", "c2f12b89-4bb2-4dc4-aab8-e9a71289de19")
                                            Else
                                                activityIcon = "b9d3d484-ace0-402f-baf9-8ae852484ac7"
                                                activityStatus = "bf9c5383-1cc9-4124-99e1-db4a65ec3fd5"
                                            End If
                                        Else
                                            activityIcon = "76599e4c-f68c-4a16-84ae-a44472280753"
                                            activityStatus = "6bb33b56-32f7-423a-a16c-6fe3dd19bcc2"
                                        End If
                                        activity.Properties("Activity_Icon_Dimension_ID").Value = activityIcon
                                        activity.Properties("Activity_Status_Dimension_ID").Value = activityStatus
                                        ' For each sent mail, records the sender address,
                                        ' lower-cased with the invariant culture, plus the date
                                        ' and user. AddSQLIgnoreException is used, so a failing
                                        ' insert does not abort the script.
                                        If current.sent Then
                                            DBS.AddSQLIgnoreException("INSERT INTO terpEmailsSent (EmailSent_Address,EmailSent_Date,EmailSent_User_ID) " &
                                                          "VALUES (@1," & BusinessProperty.GetTimeStamp(CDate(activity.Properties("Activity_DateStart").Value), DateFormat.GeneralDate) & "," & Portal.User.ID & ")", c_address.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        Select Case CInt(current.sensitivity)
                                            Case 0 'Normal
                                            Case 1 'Personal
                                            Case 2 'Private
                                            Case 3 'Confidential
                                        End Select
                                        Dim countAtt As Int32 = 0
                                        ' Sized Count + 1 so the 1-based attachment indexes fit,
                                        ' leaving element 0 unused. True marks an attachment
                                        ' embedded into the HTML body; such an attachment is not
                                        ' stored again as a separate document.
                                        Dim b_isAtt(current.Attachments.Count) As Boolean
                                        For iatt As Int32 = 1 To current.Attachments.Count
                                            b_isAtt(iatt) = False
                                            ' Only attachment types 5 and 1 are checked for inline
                                            ' use. All others jump to se and count as ordinary
                                            ' attachments.
                                            If Not (CInt(current.Attachments(iatt).Type) = 5 OrElse CInt(current.Attachments(iatt).Type) = 1) Then GoTo se
                                            Dim foundImageAtt As Boolean = False
                                            Dim strRegEx1 As String = Regex.Escape("""cid:" & current.Attachments(iatt).FileName & "@") & "[^""]*"""
                                            If Regex.IsMatch(m_text, strRegEx1, RegexOptions.IgnoreCase) Then
                                                foundImageAtt = True
                                            Else
                                                ' Tries a second form with "$" right after the file
                                                ' name. Regex.Escape makes it a literal "\$", not an
                                                ' end anchor. If this form matches, strRegEx1 keeps
                                                ' it for the replace below.
                                                strRegEx1 = Regex.Escape("""cid:" & current.Attachments(iatt).FileName & "$") & "[^""]*"""
                                                If Regex.IsMatch(m_text, strRegEx1, RegexOptions.IgnoreCase) Then
                                                    foundImageAtt = True
                                                End If
                                            End If

                                            If foundImageAtt Then
                                                ' Inline images use a GUID folder under the
                                                ' application's startup path, not Portal.TempPath.
                                                Dim TempPath As String = Me.Application.StartupPath & "\" & System.Guid.NewGuid.ToString & "\"
                                                Directory.CreateDirectory(TempPath)
                                                Dim ffNameTemp As String = TempPath & current.Attachments.Item(iatt).FileName
                                                Try
                                                    current.Attachments(iatt).SaveAsFile(ffNameTemp)
                                                    b_isAtt(iatt) = True
                                                    m_text = HtmlHelper.AddEmbeddedFile(Regex.Replace(m_text, strRegEx1, """Temp_files\" & current.Attachments(iatt).FileName & """", RegexOptions.IgnoreCase), ffNameTemp, current.Attachments(iatt).FileName)
                                                    Dim fi1 As New FileInfo(ffNameTemp)
                                                    fi1.Attributes = fi1.Attributes And Not FileAttributes.ReadOnly
                                                    fi1.Delete()
                                                    Directory.Delete(TempPath, True)
                                                Catch exImg As Exception
                                                    ' On failure the attachment is later stored as an
                                                    ' ordinary one, and only the temporary folder is
                                                    ' cleaned up.
                                                    b_isAtt(iatt) = False
                                                    Portal.Trace.Log(exImg, Me)
                                                    Try
                                                        Directory.Delete(TempPath, True)
                                                    Catch
                                                    End Try
                                                End Try
                                            End If
' Reached for every attachment; each one that was not embedded adds to countAtt.
se:
                                            If Not (b_isAtt(iatt)) Then countAtt += 1
                                        Next
                                        ' Set after the loop, so the remarks hold the HTML with
                                        ' the images embedded.
                                        activity.Properties("Activity_Remarks").Value = Replace(m_text, "[{ResultSet.", "[{ ResultSet.")
                                        toCommit += 1
                                        Dim activityID As Int64 = activity.BusinessObject.ID
                                        activity.SaveAndCloseToDBScript(DBS, False)
                                        DBS.AddSQL("INSERT INTO terpInterfacesMappings (InterfaceMapping_InterfaceName, InterfaceMapping_Item_ID, InterfaceMapping_Item_BOID, InterfaceMapping_ExternalKey, InterfaceMapping_ObjectName, InterfaceMapping_User_ID) VALUES ('Outlook'," & ResolveID.GetResolverString(DBS, activity.GUID) & "," & activityID & ",@1,'Mail'," & Portal.User.ID & ")", CStr(current.entryid))
                                        Me.Application.DoEvents(False)

                                        CreatePrivateIdentifier(DBS, activity, FolderID)

                                        ' A second pass stores only the attachments that were not
                                        ' embedded, each through the document service in its own
                                        ' GUID temporary folder.
                                        If countAtt > 0 Then
                                            For iatt As Int32 = 1 To current.Attachments.Count
                                                If Not (b_isAtt(iatt)) Then
                                                    Dim TempPath As String = Portal.TempPath & System.Guid.NewGuid.ToString & "\"
                                                    Directory.CreateDirectory(TempPath)
                                                    Dim ffNameTemp As String = TempPath & current.Attachments.Item(iatt).FileName
                                                    current.Attachments.Item(iatt).SaveAsFile(ffNameTemp)

                                                    Try
                                                        documentService.CreateAttachment(DBS, New ResolveID(activity.UniqueId), ffNameTemp, 0L, Nothing, Nothing, False, Nothing)
                                                    Catch ex As BW2SecurityException
                                                        DBS.AddSQL("INSERT INTO tbw2ItemsActions ( ItemAction_Item_ID, ItemAction_Session_ID, ItemAction_ActionGuid, ItemAction_Open_Item_ID ) " &
                                                "VALUES ( " & activity.ID & ", " & Portal.SessionID & ", @1, NULL )", ex.Message)
                                                    Catch ex As Exception
                                                        ' Unlike the class 41 branch, other failures are
                                                        ' logged here.
                                                        Portal.Trace.Log(ex, Me)
                                                    End Try

                                                    Me.Application.DoEvents(False)
                                                    Dim fi1 As New FileInfo(ffNameTemp)
                                                    fi1.Attributes = fi1.Attributes And Not FileAttributes.ReadOnly
                                                    fi1.Delete()
                                                    Directory.Delete(TempPath, True)
                                                End If
                                            Next
                                        End If
                                    Else
                                        'Item Exists on Database
                                        Me.Application.DoEvents(False)
                                    End If
                                End If
                                ' Drops the reference and forces a collection after each item, so
                                ' the runtime can release the COM wrapper of the Outlook item
                                ' before the next one is fetched.
                                current = Nothing
                                GC.Collect()
                            Catch ex As Exception
                                ' Only the first 160 characters of the message are logged. If the
                                ' failure came before the item's mapping row was queued, a later
                                ' run tries the item again.
                                Portal.Trace.Log(Left(ex.Message, 160), Me)
                            End Try
                            ' Advanced for every item of every class, matching the total from
                            ' CountFolderItems.
                            curr += 1
                            ' Once more than 20 new items are queued (after every 21st), the
                            ' script is executed and replaced. The new script gets its own
                            ' transaction and commit-all setting.
                            If toCommit > 20 Then
                                DBS.Execute()
                                DBS.Dispose()
                                DBS = Portal.CreateDBScript
                                DBS.AddBeginTransaction()
                                DBS.AddCommitAllTransactionsOnExecute()
                                toCommit = 0
                            End If
                            ' Stops on Stop or when the form was closed. Exit Sub still runs
                            ' Finally, so the items already queued are written.
                            If Me.IsClosed OrElse Me.m_stop Then
                                Exit Sub
                            End If
                        Next
                    End With
                Finally
                    ' Writes whatever the last batch holds, also after Exit Sub or an exception in
                    ' the loop.
                    DBS.Execute()
                End Try
            End If
        End Sub
        ''' <summary>
        ''' The Stop button only sets the flag. The import loop sees it at its next check, which its
        ''' DoEvents calls make possible while it runs.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If sender.Name = "ButtonStop" AndAlso e.Name = "Click" Then
                Me.m_stop = True
            End If
            MyBase.OnControlEvent(sender, e)
        End Sub
        ''' <summary>
        ''' Closing is cancelled while an import runs, so the loop never keeps using a closed form.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            If Me.m_running Then cancel = True
        End Sub
        Protected Overrides Sub OnCreate()
            ' Adds a runtime-only boolean that defaults to True. LoopFolder reads it to choose the
            ' status of sent mails that have a receiver name.
            Me.Properties.Add("Runtime_ImportInboxCompleted", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Nothing, 0)
        End Sub

        ''' <summary>
        ''' Queues, into the same script, a relation item that links the new mail to its folder
        ''' dimension. The mail is referenced by a ResolveID on its UniqueId because it has no
        ''' database ID until the script runs. Errors are logged and swallowed, so a failed link
        ''' does not stop the mail from being imported.
        ''' </summary>
        Private Sub CreatePrivateIdentifier(DBS As OblaTec.BW2Browser.Database.DBScript, BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, FolderID As Int64)
            Try
                Dim addRel As BusinessItem = Me.CreateItem("395e4af5-ce01-443d-be1d-0670331f27b7", False)
                Try
                    addRel.Properties("ItemAdditionalRelation_Item_ID").ManagedValue = New ResolveID(BItem.UniqueId)
                    addRel.Properties("ItemAdditionalRelation_Related_Item_ID").ManagedValue = FolderID
                    addRel.SaveAndCloseToDBScript(DBS, False)
                Finally
                    ' addRel is closed and released even when setting its properties or queuing it
                    ' fails.
                    If addRel IsNot Nothing Then
                        addRel.Close()
                        addRel = Nothing
                    End If
                End Try
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub
    End Class
End Namespace
