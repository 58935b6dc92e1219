' ReportManager runs a check-out/check-in cycle for report layouts that are kept as files in a
' local folder. Check-out sets Report_Lock_User_ID to the current user and downloads the layout.
' Editing works on that local file, and check-in uploads it back, clears the lock and deletes the
' file. Grid refreshes mark each row with DesignVersion (1 when the local file exists) and an
' overridden flag, and the row context menu is built from that local-file state and the lock
' owner. Menu clicks take Report_ID from the grid's current row, and the grid-based operations
' then recompute that row's DesignVersion.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls

Namespace Reports
    Public Class ReportManager
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Name of the extra result column that receives Portal.OverrideCache.IsOverridden for each
        ''' row during a refresh.
        ''' </summary>
        Private m_OverriddenColumn As String = "BW2OverriddenObject"

        ''' <summary>
        ''' The folders are asserted before any menu can trigger a download into them. The first
        ''' argument of each Add is the key that OnControlEvent looks up through Menus(...) and that
        ''' OnMenuItemClickInternal switches on. EditReport and CheckOut share the same remaining
        ''' arguments but stay separate keys, so the context menu can offer one or the other
        ''' depending on the local-copy state.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            'Assert that reports folders exist.
            BW2Global.FileTools.AssertPathExists(ReportEngine.GetDownloadFolder(Portal), False)
            BW2Global.FileTools.AssertPathExists(ReportEngine.GetLocalFolder(Portal), False)

            Dim Menu As BW2Browser.Tools.MenuItem = Me.Menus.Add("TGReportsMenuItems")
            Menu.Add("UndoCheckOut", "UndoCheckOut", "undocheckout", "TTTDisconnectFile")
            Menu.Add("CheckIn", "CheckInFile", "checkin", "TTTUploadReport")
            Menu.Add("EditReport", "FileCheckOut", "editdocument", "TTTEditLayout")
            Menu.Add("CheckOut", "FileCheckOut", "editdocument", "TTTEditLayout")
            Menu.Add("ShowReport", "FileOpenCopy", "printpreview", "TTTRunReport")
            Menu.Add("CopyReport", "Copy", "copy")

            Me.Menus.Add("RemoveLock", "RemoveLock", "undocheckout", "TTTDisconnectFile")
        End Sub

        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Try
                Select Case sender.Name
                    Case "TreeGridSearchResult"
                        ' Both columns are added only when missing, so a repeated refresh reuses
                        ' them. Every row is then recomputed from the current file system and
                        ' override cache.
                        If TypeOf e Is TreeGrid.RefreshingData Then
                            'Check if a local copy of the report is available. In this case, show the Design Report icon
                            With CType(e, TreeGrid.RefreshingData)
                                If Not .Table.Columns.Exists(m_OverriddenColumn) Then
                                    .Table.Columns.Add(m_OverriddenColumn, 4)
                                End If
                                If Not .Table.Columns.Exists("DesignVersion") Then
                                    .Table.Columns.Add("DesignVersion")
                                End If
                                For lIndex As Integer = 0 To .Table.RowCount - 1
                                    Dim ReportID As Long = .Table.GetValue(lIndex, "Report_ID")
                                    SetDesignVersion(ReportID, .Table, lIndex)
                                    .Table.SetValue(lIndex, m_OverriddenColumn, Portal.OverrideCache.IsOverridden(ReportID))
                                Next
                            End With
                        ElseIf e.Name = "MenuItem.DeleteItem" Then 'From Shortkey DELETE...
                            ' Handled stops any default delete from running. GetSelectedIDs
                            ' returns the item IDs and fills BOIDs in parallel, index for index,
                            ' which DeleteReports relies on.
                            e.Handled = True
                            Dim BOIDs() As Long
                            DeleteReports(CType(sender, TreeGrid).GetSelectedIDs(BOIDs), BOIDs)
                        ElseIf TypeOf e Is TreeGrid.OnShowContextMenu Then
                            Dim _tg As TreeGrid = CType(sender, TreeGrid)

                            ' The menu is built from three facts about the current row. Example:
                            ' local copy present and lock 0 gives Edit, Show, separator, CheckIn,
                            ' UndoCheckOut, separator, Copy. No local copy and locked by the
                            ' current user gives CheckOut, Show, UndoCheckOut, Copy. Locked by
                            ' another user (say lock 7, current user 3) gives no edit or check-out
                            ' entry, only Show, Copy and RemoveLock.
                            Dim HasLocal As Boolean = HasLocalCopy(_tg)
                            Dim LockUser As Long = _tg.InnerTable.GetValue("Report_Lock_User_ID")
                            Dim SameUser As Boolean = (LockUser = Portal.User.ID)

                            Dim CMenu As New MenuBar

                            'If Check out...
                            If HasLocal AndAlso (SameUser OrElse LockUser = 0) Then
                                CMenu.Add(Menus("EditReport"))
                            ElseIf LockUser = 0 OrElse (Not HasLocal AndAlso SameUser) Then
                                CMenu.Add(Menus("CheckOut"))
                            End If

                            CMenu.Add(Menus("ShowReport"))

                            If HasLocal AndAlso (SameUser OrElse LockUser = 0) Then
                                CMenu.AddSeparator()
                                CMenu.Add(Menus("CheckIn"))
                                CMenu.Add(Menus("UndoCheckOut"))
                            ElseIf (Not HasLocal AndAlso SameUser) Then
                                CMenu.AddSeparator()
                                CMenu.Add(Menus("UndoCheckOut"))
                            End If

                            CMenu.AddSeparator()
                            CMenu.Add(Menus("CopyReport"))

                            If LockUser <> 0 AndAlso Not SameUser Then
                                CMenu.AddSeparator()
                                CMenu.Add(Menus("RemoveLock"))
                            End If

                            _tg.RowContextMenu = CMenu
                        End If
                End Select

            Catch ex As Exception
                ' Errors from grid events are logged and shown, not rethrown, so one failing row
                ' does not break the grid.
                Portal.Trace.Log(ex, Me)
                MsgBox(ex.Message)
            End Try
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            ' Only a left-button click runs an action. Every action uses the grid's current row.
            If Button = Windows.Forms.MouseButtons.Left Then
                Try
                    Dim TG As TreeGrid = CType(Host.Control("TreeGridSearchResult"), TreeGrid)
                    Dim ReportID As Long = TG.InnerTable.GetValue("Report_ID")
                    Select Case sender.Key
                        Case "CheckOut"
                            ' EditReport opens the designer only if the local file exists. If
                            ' check-out was refused because of another user's lock or a failed
                            ' Lock, nothing opens.
                            CheckOut(TG, ReportID)
                            EditReport(ReportID)
                        Case "UndoCheckOut"
                            UndoCheckOut(TG, ReportID)
                        Case "RemoveLock"
                            ' After confirmation, this does the same as UndoCheckOut: it clears
                            ' another user's lock and deletes any local file for this report in
                            ' this user's local folder.
                            If MsgBox("AskToRemoveLock", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.OKCancel) <> MessageBoxButton.OK Then
                                Return
                            End If
                            UndoCheckOut(TG, ReportID)
                        Case "CheckIn"
                            CheckIn(TG, ReportID)
                        Case "EditReport"
                            EditReport(ReportID)
                        Case "ShowReport"
                            ' The engine is disposed in Finally whether or not the preview throws.
                            Dim Engine As New ReportEngine(Me, ReportID, False, False)
                            Try
                                Engine.PreviewReport()
                            Catch ex As Exception
                                Portal.Trace.Log(ex, Me)
                                MsgBox(ex.Message)
                            Finally
                                Engine.Dispose()
                                Engine = Nothing
                            End Try
                        Case "CopyReport"
                            CopyReport(ReportID)
                    End Select
                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                    MsgBox(ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Shared entry point for callers that hold a report GUID rather than a grid row. The GUID
        ''' is resolved to an ID, and no grid row is updated.
        ''' </summary>
        Public Shared Sub CheckIn(BItem As BusinessObjects.BusinessItem, ReportGUID As String)
            CheckInInner(BItem, BItem.Portal.GetItemIDbyGUID(ReportGUID))
        End Sub

        Private Sub CheckIn(TG As TreeGrid, ReportID As Long)
            CheckInInner(Me, ReportID)
            UpdateDesignVersion(ReportID, TG)
        End Sub

        ''' <summary>
        ''' Nothing happens when no local file exists. On success the layout is replaced from the
        ''' file, the lock is cleared and saved, and the local file is then deleted. On any failure
        ''' the error is shown and Return skips the delete, so local edits survive for another
        ''' attempt, while Finally still closes the item.
        ''' </summary>
        Private Shared Sub CheckInInner(BItem As BusinessObjects.BusinessItem, ReportID As Long)
            Dim ReportFileName As String = ReportEngine.GetLocalFileName(BItem.Portal, ReportID)

            If System.IO.File.Exists(ReportFileName) Then

                Dim Item As DefinitionBase = Nothing

                Try
                    Item = CType(BItem.OpenItem(ReportID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite), DefinitionBase)

                    Dim metaType As ReportEngine.ReportType = ReportEngine.GetReportType(BItem.Portal.GetItemBOGUID(ReportID))
                    ' When uploading the new layout we have to remove the LayoutDocumentInfos connected to the SerialDocumentTemplate, in order to prevent those to point to another document with the same GUID.
                    If metaType = ReportEngine.ReportType.Word Then
                        Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.ISerialLetterDocumentService)().UnlinkDocumentInfos(ReportFileName)
                    End If

                    Item.ChangeLayoutFromFile(ReportFileName)
                    Item.Properties("Report_Lock_User_ID").Value = Nothing
                    Item.SaveAndClose()
                Catch ex As Exception
                    BItem.Portal.Trace.Log(ex, BItem)
                    BItem.MsgBox(ex.Message)
                    Return
                Finally
                    If Item IsNot Nothing Then
                        Item.Close()
                        Item = Nothing
                    End If
                End Try

                ' This delete runs only after the upload block succeeds, and its errors are
                ' ignored.
                Try
                    FileFunctions.DeleteFile(ReportFileName)
                Catch ex As Exception
                End Try
            End If
        End Sub

        Private Sub CheckOut(TG As TreeGrid, ReportID As Long)
            CheckOutInner(Me, ReportID)
            UpdateDesignVersion(ReportID, TG)
        End Sub

        Public Shared Sub CheckOut(BItem As BusinessObjects.BusinessItem, ReportGUID As String)
            CheckOutInner(BItem, BItem.Portal.GetItemIDbyGUID(ReportGUID))
        End Sub

        ''' <summary>
        ''' An existing local file is treated as already checked out, so nothing is opened or
        ''' downloaded. Otherwise the report is opened for write and its lock owner is checked. It
        ''' is then locked and stamped with the current user, and it is downloaded only after
        ''' Finally has closed the item. Every early Return (foreign lock, failed Lock, exception)
        ''' skips the download, so no local file appears and the grid keeps showing no design copy.
        ''' </summary>
        Private Shared Sub CheckOutInner(BItem As BusinessObjects.BusinessItem, ReportID As Long)
            Dim ReportFileName As String = ReportEngine.GetLocalFileName(BItem.Portal, ReportID)

            ' Check if a report already exists in Downloads folder for this report ID...
            If Not System.IO.File.Exists(ReportFileName) Then

                Dim Item As BusinessObjects.BusinessItem = Nothing

                Try
                    Item = BItem.OpenItem(ReportID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)

                    Dim LockUser As Long
                    LockUser = Item.Properties("Report_Lock_User_ID").Value
                    If LockUser <> 0 AndAlso LockUser <> BItem.Portal.User.ID Then
                        Dim Msg As String = BItem.GetCaptionByKey("ReportLockedBy")
                        ' With start 1 and count -1, Replace substitutes every occurrence of the
                        ' placeholder, matching case-insensitively, with the locking user's
                        ' display text.
                        Msg = Replace(Msg, "[{LockedUser}]", BItem.Portal.Cache.GetItemTextMedium(LockUser), 1, -1, CompareMethod.Text)
                        BItem.MsgBox(Msg)
                        Return
                    End If

                    If Item.Lock() Then
                        Item.Properties("Report_Lock_User_ID").Value = BItem.Portal.User.ID
                        Item.Save()
                    Else
                        Return
                    End If
                Catch ex As Exception
                    ' Errors here go to the user trace and abort silently, unlike check-in, which
                    ' shows a message box.
                    BItem.Portal.Trace.UserTrace(ex, BItem)
                    Return
                Finally
                    If Item IsNot Nothing Then
                        Item.Close()
                        Item = Nothing
                    End If
                End Try

                ' Download report in Downloads folder...
                ReportEngine.DownloadReport(BItem, BItem.Portal.GetItemGUIDbyID(ReportID), ReportFileName, False)
            End If
        End Sub

        ''' <summary>
        ''' The lock is cleared no matter who holds it. The local file is deleted in Finally even
        ''' when saving the cleared lock fails, so unsaved local edits are always discarded. Delete
        ''' errors are ignored so that the grid row is still refreshed afterwards.
        ''' </summary>
        Private Sub UndoCheckOut(TG As TreeGrid, ReportID As Long)
            Dim Item As BusinessObjects.BusinessItem = Nothing

            Try
                Item = OpenItem(ReportID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)

                Item.Properties("Report_Lock_User_ID").Value = Nothing
                Item.Save()
            Catch ex As Exception
                Trace(ex)
            Finally
                If Item IsNot Nothing Then
                    Item.Close()
                    Item = Nothing
                End If

                Try
                    FileFunctions.DeleteFile(ReportEngine.GetLocalFileName(Portal, ReportID))
                Catch
                End Try
            End Try

            UpdateDesignVersion(ReportID, TG)
        End Sub

        ''' <summary>
        ''' The designer opens only on a checked-out report. Without the local file this does
        ''' nothing.
        ''' </summary>
        Private Sub EditReport(ReportID As Long)
            If System.IO.File.Exists(ReportEngine.GetLocalFileName(Portal, ReportID)) Then
                Dim Engine As New ReportEngine(Me, ReportID, True, False)
                Engine.DesignReport()
            End If
        End Sub

        ''' <summary>
        ''' The copy is made from the source opened for write, and the source is closed before the
        ''' copy is shown. The copy's lock field is cleared so it does not inherit the source's
        ''' check-out owner. On failure the unsaved copy is closed.
        ''' </summary>
        Private Sub CopyReport(ReportID As Long)
            Dim ItemCopy As BusinessObjects.BusinessItem = Nothing

            Try
                Dim SourceItem As BusinessObjects.BusinessItem
                SourceItem = OpenItem(ReportID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)
                ItemCopy = SourceItem.CreateItemCopy()
                SourceItem.Close()
                ItemCopy.Properties("Report_Lock_User_ID").Value = Nothing
                ItemCopy.Show()
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
                If ItemCopy IsNot Nothing Then
                    ItemCopy.Close()
                    ItemCopy = Nothing
                End If
                MsgBox(ex.Message)
            End Try
        End Sub

        Private Sub DeleteReports(IDs() As Long, BOIDs() As Long)
            Dim Msg As String = "BW2ItemDeletePrompt"
            ' GetUpperBound(0) is the last index, so a single ID gives 0 and the singular prompt,
            ' while two IDs give 1 and the plural one.
            If IDs.GetUpperBound(0) > 0 Then Msg = "BW2ItemsDeletePrompt"

            If MsgBox(Msg, "BW2ItemDeleteTitle", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo) = MessageBoxButton.Yes Then
                For lIndex As Integer = 0 To IDs.GetUpperBound(0)
                    Dim ReportID As Long = IDs(lIndex)
                    Dim Locked As Boolean = False

                    'Check lock...
                    Dim Item As BusinessObjects.BusinessItem = Nothing
                    ' This Try has no Catch, so a failure to open a report leaves the loop. The
                    ' exception reaches OnControlEvent's handler, and later reports in the
                    ' selection are not processed.
                    Try
                        Item = OpenItem(ReportID, BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly)
                        Dim LockUser As Long
                        LockUser = Item.Properties("Report_Lock_User_ID").Value
                        ' Reports locked by another user are skipped with a message. Those
                        ' unlocked or locked by the current user are deleted.
                        If LockUser <> 0 AndAlso LockUser <> Portal.User.ID Then
                            Dim Msg2 As String = GetCaptionByKey("ReportLockedBy")
                            Msg2 = Replace(Msg2, "[{LockedUser}]", Portal.Cache.GetItemTextMedium(LockUser), 1, -1, CompareMethod.Text)
                            MsgBox(Msg2)
                            Locked = True
                        End If
                    Finally
                        If Item IsNot Nothing Then
                            Item.Close()
                            Item = Nothing
                        End If
                    End Try

                    If Not Locked Then
                        Dim File As String = ReportEngine.GetLocalFileName(Portal, ReportID)
                        Dim DownloadedFile As String = ReportEngine.GetDownloadedFileName(Portal, ReportID)

                        ' BOIDs(lIndex) pairs with IDs(lIndex) as filled by GetSelectedIDs. Both
                        ' the local and the downloaded file are removed after the item is deleted,
                        ' and file errors are only logged.
                        Portal.DeleteItem(ReportID, BOIDs(lIndex))

                        Try
                            FileFunctions.DeleteFile(File)
                            FileFunctions.DeleteFile(DownloadedFile)
                        Catch ex As Exception
                            Portal.Trace.Log(ex, Me)
                        End Try
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Reads the grid's current row. An empty file name or any exception, such as a missing
        ''' Report_ID, yields False, which the context menu treats as having no local copy.
        ''' </summary>
        Private Function HasLocalCopy(TG As TreeGrid) As Boolean
            Dim Ret As Boolean = False
            Try
                Dim ReportID As Long = TG.InnerTable.GetValue("Report_ID")
                Dim File As String = ReportEngine.GetLocalFileName(Portal, ReportID)
                If File <> "" Then
                    Ret = IO.File.Exists(File)
                End If

            Catch
                Ret = False
            End Try

            Return Ret
        End Function

        ''' <summary>
        ''' DesignVersion is 1 when the local layout file exists and 0 otherwise. The RefreshingData
        ''' handler reads it for every row.
        ''' </summary>
        Private Sub SetDesignVersion(ReportID As Long, Table As Table, RowIndex As Integer)
            If System.IO.File.Exists(ReportEngine.GetLocalFileName(Portal, ReportID)) Then
                Table.SetValue(RowIndex, "DesignVersion", 1)
            Else
                Table.SetValue(RowIndex, "DesignVersion", 0)
            End If
        End Sub

        ''' <summary>
        ''' Writes to the grid's current row index, assuming the report just acted on is that row.
        ''' It then refreshes so the row shows the new state.
        ''' </summary>
        Private Sub UpdateDesignVersion(ReportID As Long, TG As TreeGrid)
            SetDesignVersion(ReportID, TG.InnerTable, TG.InnerTable.CurrentRowIndex)
            TG.Refresh()
        End Sub
    End Class
End Namespace
