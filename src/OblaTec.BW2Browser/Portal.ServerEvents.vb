' Turns server events into portal behaviour, in both directions. InvokeServerEvents takes a table
' of incoming event rows, drops lock/unlock pairs that cancel out, and hands the table through
' Application.Invoke to ServerPushCallback. ServerPushCallback turns each row into a ServerEvent,
' skips echoes of this session's own changes, and passes the rest to HandleServerEvent, which
' updates caches, raises application events or shuts the client down. ServerPushClientLoop keeps
' requesting messages while m_serverpushThread is set. The PostServerEvent overloads send events
' out through the lazily created IServerEventService, first enriching delete events with data from
' the item's business object type.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Messages
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Web
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Diagnostics
Imports System.ServiceProcess


Partial Public Class Portal
    Implements IDisposable

#Region " DB OBJECTS "

#Region " APPLICATION "
#End Region

#End Region

#Region " SERVICES "
#End Region

#Region " INVOKE SERVER EVENTS "

    ''' <summary>
    ''' Only type IDs below 8192 take part in the pruning. Row indexes are recorded while scanning,
    ''' so no row is deleted until the scan ends.
    ''' </summary>
    Friend Sub [InvokeServerEvents](t As OblaTec.BW2Browser.Tools.Table)

        ' An empty table returns here, so neither the pruning nor the callback runs.
        If t.RowCount = 0 Then
            Exit Sub
        End If

        ' first remove unwanted lock/unlock events
        Dim lockList As Hashtable
        Dim deleteList As ArrayList
        ' lockList maps an item ID to the row index of its most recent lock. A later unlock for
        ' that item adds both indexes to deleteList and removes the entry. An unlock with no
        ' earlier lock in this table stays, and so does any lock that is never unlocked.
        For i As Integer = 0 To t.RowCount - 1
            Dim NEventType As Integer = CInt(t.GetValue(i, "ServerEvent_Type_ID"))

            If NEventType < 8192 Then
                Dim Type As ServerEventEnum = CType(NEventType, ServerEventEnum)
                Select Case Type
                    Case ServerEventEnum.LockEvent
                        If lockList Is Nothing Then
                            lockList = New Hashtable
                        End If
                        lockList.Item(CType(t.GetValue(i, "ServerEvent_Item_ID"), Long)) = i
                    Case ServerEventEnum.UnlockEvent
                        If Not lockList Is Nothing Then
                            Dim itemID As Long = CType(t.GetValue(i, "ServerEvent_Item_ID"), Long)
                            If lockList.ContainsKey(itemID) Then
                                If deleteList Is Nothing Then
                                    deleteList = New ArrayList
                                End If
                                deleteList.Add(lockList.Item(itemID))
                                deleteList.Add(i)
                                lockList.Remove(itemID)
                            End If
                        End If

                End Select

            End If
        Next

        ' Pairs can interleave, so the indexes must be sorted and then deleted from the highest
        ' down, which keeps the lower indexes valid. Example: lock A at 0, lock B at 1, unlock B
        ' at 2, unlock A at 3 gives [1,2,0,3], sorted to [0,1,2,3], and rows 3, 2, 1, 0 are
        ' deleted in that order.
        If Not deleteList Is Nothing Then
            deleteList.Sort()
            For i As Integer = deleteList.Count - 1 To 0 Step -1
                t.DeleteRow(CType(deleteList.Item(i), Integer))
            Next
        End If


        ' now create the callback. Get a callback for the "current" Portal. All invokations go
        ' to the last callback. Therefore delegates (MulticastDelegates) are NOT a good idea.
        Try
            ' A Static local in an instance method is kept per Portal instance, so the delegate is
            ' built once and reused. It points at this instance's ServerPushCallback.
            Static gi As ServerPushClientCB = New ServerPushClientCB(AddressOf ServerPushCallback)

            ' and invoke
            Application.Invoke(gi, New Object() {t})
        Catch exc2 As System.Threading.ThreadAbortException
            ' ignore this one...
        Catch exc3 As Exception
            ' ignore this one too... unless
            Try
                ' Errors are swallowed so a failed dispatch never stops the caller. Even a failure
                ' while logging is ignored by the inner Try.
                If Not Trace Is Nothing Then
                    Trace.Log(exc3, "InvokeServerEvents", Me)
                End If
            Catch
            End Try

        End Try
    End Sub

#End Region

#Region " SERVER PUSH CLIENT THREAD "

    ''' <summary>
    ''' Runs on a dedicated thread and requests one message per pass until m_serverpushThread is
    ''' cleared. Catch order matters here.
    ''' </summary>
    Private Sub ServerPushClientLoop()

        Thread.CurrentThread.Name = "ServerEvent Client Thread"

        ' A SessionException starts a logout and the loop keeps going. Any exception whose base
        ' exception is a ThreadAbortException ends the loop, even one that would otherwise match
        ' the BW2IOException clause. I/O errors back off for 10 seconds, and any other error
        ' retries after 500 ms.
        While Not Me.m_serverpushThread Is Nothing

            ' A new ServerEventMessage is created on every pass, so no request state carries over
            ' from a failed attempt.
            Dim sem As New ServerEventMessage(Me)

            Try
                ' take Request, because it doesn't loop
                sem.Request()

            Catch se As SessionException
                ' we're done..
                Application.StartItem.ExecuteAsInteractive(Of IInteractive)(AddressOf InvokeLogout, Nothing)

            Catch exc1 As Exception When TypeOf exc1.GetBaseException Is Threading.ThreadAbortException
                ' Normal termination during Application.Logout
                Exit While

            Catch bw2ioe As BW2IOException
                '  wait a little
                Thread.Sleep(10000)

            Catch exc3 As Threading.ThreadAbortException
                ' Normal termination during Application.Logout
                Exit While

            Catch exc2 As Exception
                '  wait just almost no time, maybe a more recent message has arrived after processing the last one
                Thread.Sleep(500)

            End Try

        End While

    End Sub

#End Region

#Region " POST "

    ''' <summary>
    ''' Same as the PostServerEvent overload with these parameters, except the event is targeted at
    ''' the server only (TargetType.OnlyServer) instead of all targets.
    ''' </summary>
    Public Sub PostServerEventEx(dbs As DBScript, eventtype As ServerEventEnum, Item_ID As String, Item_BOID As String, Optional Source_ID As Long = Long.MaxValue, Optional Destination_ID As Long = Long.MaxValue, Optional filter As String = "", Optional data As String = "")

        Dim se As New ServerEventInfo(eventtype, Item_ID, Item_BOID, Source_ID, Destination_ID, filter, data)

        PostServerEvent(dbs, se, ServerEventContext.TargetType.OnlyServer)

    End Sub

    ''' <summary>
    ''' Wraps the arguments in a ServerEventInfo and posts it to TargetType.All. Long.MaxValue is
    ''' the default when no source or destination ID is given.
    ''' </summary>
    Public Sub PostServerEvent(dbs As DBScript, eventtype As ServerEventEnum, Item_ID As String, Item_BOID As String, Optional Source_ID As Long = Long.MaxValue, Optional Destination_ID As Long = Long.MaxValue, Optional filter As String = "", Optional eventData As String = "")
        Dim se As New ServerEventInfo(eventtype, Item_ID, Item_BOID, Source_ID, Destination_ID, filter, eventData)
        PostServerEvent(dbs, se, ServerEventContext.TargetType.All)

    End Sub

    ''' <summary>
    ''' Central posting path that the other overloads feed into. The event is queued on the given
    ''' DBScript through the service; this method does not execute the script.
    ''' </summary>
    Public Sub PostServerEvent(dbs As DBScript, eventInfo As ServerEventInfo, targetType As ServerEventContext.TargetType)

        ' A suppressed script returns before the delete hook runs, so suppressed deletes never
        ' query their business object type.
        If dbs.SuppressServerEvents Then
            Return
        End If

        ' The delete hook must run before PostEvent, because it fills eventInfo.DataDictionary,
        ' which then travels with the event.
        If eventInfo.EventType = ServerEventEnum.DeleteEvent Then
            OnPostServerDeleteEvent(dbs, eventInfo)
        End If

        ' The service instance is created on first use through the Lazy wrapper and shared by
        ' later posts.
        Dim service As IServerEventService = serverEventServiceLazy.Value
        Dim context As New ServerEventContext(dbs, targetType)
        service.PostEvent(context, eventInfo)
    End Sub

    ''' <summary>
    ''' Lets the deleted item's business object type add data to a delete event before it is posted.
    ''' </summary>
    Private Sub OnPostServerDeleteEvent(dbs As DBScript, eventInfo As ServerEventInfo)
        ' Runs only when ItemBoid holds a boxed Long that is not 0. A BOID passed as a string, or
        ' a zero BOID, skips the hook.
        If eventInfo.ItemBoid.GetType() Is GetType(Long) AndAlso CLng(eventInfo.ItemBoid) <> 0 Then
            Using pses As New BusinessObjects.BusinessItem.PostServerEventStructure(dbs, eventInfo)
                Dim args As Object() = New Object() {pses}
                ' Resolves the object type registered for the BOID. ReflectionInfo then calls the
                ' method named OnPostServerDeleteEvent with the structure as its only argument.
                Dim ri As New ReflectionInfo(Application.BusinessItems().GetObjectType(CLng(eventInfo.ItemBoid)), Me, "OnPostServerDeleteEvent", args)
                ri.CallRecursive()
                ' The dictionary is taken from the structure before Using disposes it.
                eventInfo.DataDictionary = pses.DataDictionary
            End Using
        End If
    End Sub

#End Region

#Region " Obsolete "

    ''' <summary>
    ''' Self-contained variant. It opens its own DBScript, wraps the post in a transaction that
    ''' commits on Execute, and runs it immediately, broadcasting to all targets with no source,
    ''' destination or filter.
    ''' </summary>
    Public Sub PostServerEvent(eventtype As Global.OblaTec.BW2Global.ServerEventEnum, Item_ID As Long, Item_BOID As Long, Optional serverEventData As String = "")
        Using dbs As DBScript = CreateDBScript()
            ' The transaction is started and the commit is registered before the event is queued,
            ' so the queued post runs inside the transaction that Execute commits.
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            Dim eventInfo As New ServerEventInfo(eventtype, Item_ID, Item_BOID, Long.MaxValue, Long.MaxValue, "", serverEventData)
            PostServerEvent(dbs, eventInfo, ServerEventContext.TargetType.All)
            dbs.Execute()
        End Using
    End Sub
#End Region

#Region " SERVEREVENT HANDLING "
    ' Handle incoming local server events.

    Private Sub HandleServerEvent(se As ServerEvent)

        ' Dispatches one event that ServerPushCallback has already decided to process. Types
        ' handled here do not reach the generic ServerEvent, except where they raise it
        ' themselves; unmatched types fall through to Case Else.
        Select Case se.ServerEvent_Type_ID
            Case ServerEventEnum.ItemReadEvent
                User.UpdateItemReadCache(se.ServerEvent_Item_ID, True)
                RaiseItemReadChanged(se.ServerEvent_Item_ID)

            Case ServerEventEnum.ItemUnreadEvent
                User.UpdateItemReadCache(se.ServerEvent_Item_ID, False)
                RaiseItemReadChanged(se.ServerEvent_Item_ID)

            Case ServerEventEnum.LockEvent
                Dim itemID As Long = se.ServerEvent_Item_ID
                Dim BOID As Long = se.ServerEvent_Item_BOID
                ' Lock and unlock notifications are raised only for BOIDs known to the
                ' configuration; events for unknown types are dropped silently.
                If ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
                    Dim objectInfo As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(BOID)
                    Application.RaiseItemLocked(itemID, objectInfo)
                End If


            Case ServerEventEnum.UnlockEvent
                Dim itemID As Long = se.ServerEvent_Item_ID
                Dim BOID As Long = se.ServerEvent_Item_BOID
                If ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
                    Dim objectInfo As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(BOID)
                    Application.RaiseItemUnlocked(itemID, objectInfo)
                End If


            Case ServerEventEnum.UpdateEvent
                Application.RaiseItemUpdated(se)

            Case ServerEventEnum.DeleteEvent
                Application.RaiseItemDeleted(se)

            Case ServerEventEnum.CreateEvent
                Application.RaiseItemCreated(se)

            Case ServerEventEnum.ShuttingDownEvent
                ' Usually, only the central maintanance session terminates the portal
                If se.ServerEvent_Session_ID = Me.SessionID Then
                    ' Our own session asking for server termination
                    Trace.Log("ShuttingDownEvent ignored by source session...", Me)

                Else
                    ' Another session asking the server to terminate
                    Try
                        ' Listeners are told first, and their exceptions are swallowed so the
                        ' shutdown handling below still runs.
                        RaiseEvent ServerEvent(se)
                    Catch
                    End Try

                    ' Do updates etc now!
                    If Application.Interactive Then
                        ' Trace
                        Trace.Log("ShuttingDownEvent informs User...", Me)

                        ' Inform interested parties
                        RaiseEvent ServerEvent(se)

                        Dim title As String = Translation.GetFieldCurrentCaptionOrKey("PortalShuttingDown", "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                        Dim message As String = Translation.GetFieldCurrentCaptionOrKey("PleaseCloseAllOpenItems", "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                        ' Concatenating "" turns a Nothing filter text into an empty string before
                        ' it is used as a translation key.
                        Dim notice As String = Translation.GetFieldCurrentCaptionOrKey(se.ServerEvent_Filter_Text & "", "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")

                        ' With business items still open, the user is only asked to close them and
                        ' the session stays alive. With none open, the client logs out and exits
                        ' with code 3.
                        If Application.BusinessItems().Count > 0 Then
                            Application.InfoBox(Application.StartItem, title & ControlChars.NewLine & notice & ControlChars.NewLine & message, "Information", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing)
                        Else
                            ' The info box is hidden and then shown with ShowDialog, because
                            ' WinForms refuses to show an already visible form modally. The modal
                            ' call blocks until the user closes the box, and only then does
                            ' Environment.Exit run.
                            Dim mb As System.Windows.Forms.Form = Application.InfoBox(Application.StartItem, title & ControlChars.NewLine & notice, "Information", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing)
                            Application.Logout()
                            mb.Hide()
                            mb.ShowDialog()
                            Environment.Exit(3)
                        End If

                    Else
                        ' Inform interested parties
                        If Application.BusinessItems().Count > 0 Then
                            ' A non-interactive client with open items stays logged in. Raising
                            ' the event lets listeners suppress the automatic logout.
                            Trace.Log("ShuttingDownEvent ignored by Client...", Me)
                            ' Just suppress 'automatic logout'
                            RaiseEvent ServerEvent(se)

                        Else
                            ' Terminate immediately
                            Application.Logout()

                        End If

                    End If

                End If

            ' Unlike ShuttingDownEvent, this case does not check for open business items. Any
            ' other session's request ends this client.
            Case ServerEventEnum.ImmediateShutdownEvent
                ' This one will really shut everything down...

                ' just only, if someone else has generated this event.
                If se.ServerEvent_Session_ID = SessionID Then
                    ' our own client demands this event, why??
                    Trace.Log("ImmediateShutdownEvent ignored by source session...", Me)

                Else
                    ' Listener errors are swallowed so the termination below always proceeds.
                    Try
                        RaiseEvent ServerEvent(se)
                    Catch
                    End Try
                    Trace.Log("ImmediateShutdownEvent terminates Client...", Me)

                    If Application.Interactive Then
                        Dim title As String = "BrowserClosing"
                        Dim message As String = se.ServerEvent_Filter_Text
                        ' An empty filter text falls back to the PortalShuttingDown key. If
                        ' translation fails, the untranslated keys are shown.
                        If message = "" Then message = "PortalShuttingDown"
                        Try
                            title = Translation.GetFieldCurrentCaptionOrKey(title, "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                            message = Translation.GetFieldCurrentCaptionOrKey(message, "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                        Catch
                        End Try

                        Dim mb As System.Windows.Forms.Form = Application.InfoBox(Application.StartItem, message, title, Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing)
                        ' Hide and then ShowDialog make the message modal. Logout and exit with
                        ' code 3 happen only after the user closes it.
                        mb.Hide()
                        mb.ShowDialog()
                        ' logout and then exit the application
                        Application.Logout()
                        Environment.Exit(3)
                    Else
                        Application.Logout()
                    End If
                End If

            Case ServerEventEnum.LogoutEvent
                ' A logout counts as a server-side kill of this client only when it targets this
                ' session, has source ID 0 and carries a reason in the filter text. Every other
                ' logout event is passed on to listeners.
                If se.ServerEvent_Session_ID = SessionID AndAlso se.ServerEvent_Source_ID = 0 AndAlso se.ServerEvent_Filter_Text <> "" Then
                    ' this session is terminated by the server
                    Trace.Log("LogoutEvent terminates Client...: " & se.ServerEvent_Filter_Text, Me)
                    If Application.Interactive Then
                        ' now to kill the client because its session is killed on the server
                        ' and let user know
                        Dim title As String = "BrowserClosing"
                        Dim message As String = se.ServerEvent_Filter_Text
                        If message = "" Then message = "SessionKilled"
                        Try
                            title = Translation.GetFieldCurrentCaptionOrKey(title, "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                            message = Translation.GetFieldCurrentCaptionOrKey(message, "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                        Catch
                        End Try
                        Try
                            Dim mb As System.Windows.Forms.Form = Application.InfoBox(Application.StartItem, message, title, Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing)
                            mb.Hide()
                            mb.ShowDialog()
                        Catch
                        End Try
                        ' Exit code 4 is used for a killed session whether or not the dialog could
                        ' be shown.
                        Environment.Exit(4)
                    Else
                        Environment.Exit(4)
                    End If

                Else
                    ' Inform interested parties
                    RaiseEvent ServerEvent(se)
                End If

            Case ServerEventEnum.TracingConfigurationRequest
                ' The request is handled only when its destination ID equals this SessionID;
                ' requests for other sessions are ignored without raising anything.
                If se.ServerEvent_Destination_ID = SessionID Then
                    Dim e As New ItemEventArgs(se)
                    Dim data As String = e.Data
                    Try
                        ' Parse failures, unsupported commands and upload errors all land in the
                        ' Catch below, so a bad request is only logged.
                        Dim command As TracingConfigurationCommand = TracingConfigurationCommandFactory.Parse(data)
                        If command.CommandName = "setTraceSwitch" Then
                            Dim traceSwitchCommand As TracingConfigurationSetSwitchCommand = CType(command, TracingConfigurationSetSwitchCommand)
                            TraceManager.SetSwitch(traceSwitchCommand.SwitchName, traceSwitchCommand.SwitchLevel)
                        ElseIf command.CommandName = "getLogs" Then
                            Dim getLogsCommand As TracingConfigurationGetCommand = CType(command, TracingConfigurationGetCommand)
                            Using zipStream As Stream = TraceManager.GetCompressedLogs(getLogsCommand.StartTime, getLogsCommand.EndTime)
                                ' Builds the file name from the machine name, the requested range
                                ' and the current time. For example, machine PC01 gives a name
                                ' starting with TraceLogs(PC01)_ and ending with the .logzip
                                ' extension.
                                Dim fileName = $"TraceLogs({Environment.MachineName})_({getLogsCommand.StartTime:yyyy-MM-dd_HH-ss}--{getLogsCommand.EndTime:yyyy-MM-dd_HH-ss})_at_{DateTime.Now:yyyy-MM-dd_HH-ss}.logzip"
                                ' The compressed logs are sent back to the requesting source ID
                                ' under the command's ID. The stream is disposed only after
                                ' PutData returns.
                                DataExchange.PutData(Me, zipStream, 1048576, command.CommandId.ToString(), fileName, se.ServerEvent_Source_ID)
                            End Using
                        ElseIf command.CommandName = "getLogList" Then
                            Dim getLogsListCommand As TracingConfigurationGetLogListCommand = CType(command, TracingConfigurationGetLogListCommand)
                            Dim logsInfo As String = TraceManager.GetExtendedLogsInfo(getLogsListCommand.StartTime, getLogsListCommand.EndTime)
                            ' Same naming scheme as the log archive, but with a .txt extension.
                            ' The list text is sent as UTF-8 bytes.
                            Dim fileName = $"TraceLogs({Environment.MachineName})_({getLogsListCommand.StartTime:yyyy-MM-dd_HH-ss}--{getLogsListCommand.EndTime:yyyy-MM-dd_HH-ss})_at_{DateTime.Now:yyyy-MM-dd_HH-ss}.txt"
                            Using listStream As New MemoryStream(Text.Encoding.UTF8.GetBytes(logsInfo))
                                DataExchange.PutData(Me, listStream, 1048576, command.CommandId.ToString(), fileName, se.ServerEvent_Source_ID)
                            End Using
                        Else
                            ' Thrown on purpose so that an unknown command goes through the same
                            ' logging path as other failures.
                            Throw New NotImplementedException($"Tracing configuration command [{command.CommandName}] is not supported")
                        End If
                    Catch ex As Exception
                        Trace.Log(ex, "Failed to process tracing configuration request", Nothing)
                    End Try
                End If

            ' Event types without their own case go straight to listeners.
            Case Else
                ' Inform interested parties
                RaiseEvent ServerEvent(se)

        End Select

    End Sub

    ''' <summary>
    ''' Processes a pushed table while holding the Application lock, so callbacks never overlap each
    ''' other or other code that locks Application. The busy cursor is suppressed for the whole
    ''' batch.
    ''' </summary>
    Private Sub ServerPushCallback(t As OblaTec.BW2Browser.Tools.Table)
        Dim start As Date
        SyncLock Application
            Dim rowCount As Integer = t.RowCount
            Try
                ' NoHourglassInc is balanced by NoHourglassDec in Finally, even if processing
                ' throws.
                Application.NoHourglassInc()
                If LogGetTables Then
                    start = Date.Now
                End If

                Dim updatedItems As New Hashtable
                Dim handledCount As Integer = 0
                For i As Integer = 0 To t.RowCount - 1
                    ' GetValue with only a column name reads the current row, so the index must be
                    ' set before any field is read.
                    t.CurrentRowIndex = i
                    Try
                        Dim eventTypeID As Integer = CInt(t.GetValue("ServerEvent_Type_ID"))
                        If eventTypeID < 8192 Then
                            Dim eventType As ServerEventEnum = CType(eventTypeID, ServerEventEnum)
                            Dim se As New ServerEvent()
                            se.ServerEvent_ID = CLng(t.GetValue("ServerEvent_ID"))
                            se.ServerEvent_Item_ID = CLng(t.GetValue("ServerEvent_Item_ID"))
                            se.ServerEvent_Item_BOID = CLng(t.GetValue("ServerEvent_Item_BOID"))
                            se.ServerEvent_Type_ID = CInt(t.GetValue("ServerEvent_Type_ID"))
                            se.ServerEvent_Source_ID = CLng(t.GetValue("ServerEvent_Source_ID"))
                            se.ServerEvent_Destination_ID = CLng(t.GetValue("ServerEvent_Destination_ID"))
                            se.ServerEvent_Date = CDate(t.GetValue("ServerEvent_Date"))
                            se.ServerEvent_Filter_Text = CStr(t.GetValue("ServerEvent_Filter_Text"))
                            se.ServerEvent_Session_ID = CLng(t.GetValue("ServerEvent_Session_ID"))
                            ' ServerEvent_Data is optional in the table. Without the column, the
                            ' property keeps its default.
                            If t.Columns("ServerEvent_Data") Then
                                se.ServerEvent_Data = CStr(t.GetValue("ServerEvent_Data"))
                            End If

                            ' Events caused by this session itself are not handled again
                            Dim process As Boolean = True
                            ' An event counts as an echo of this client's own action only if both
                            ' the user ID and the session ID match. Read/unread, shutdown, logout
                            ' and tracing events are still handled even when they are echoes.
                            If se.ServerEvent_Source_ID = m_User.ID AndAlso se.ServerEvent_Session_ID = SessionID Then
                                Select Case eventType
                                    Case ServerEventEnum.CreateEvent, ServerEventEnum.DeleteEvent, ServerEventEnum.UpdateEvent,
                                         ServerEventEnum.LockEvent, ServerEventEnum.ParentPropertyChangedEvent, ServerEventEnum.RefreshRelatedItemEvent,
                                         ServerEventEnum.UnlockEvent, ServerEventEnum.UpdateEvent,
                                         CType(1024, ServerEventEnum) To CType(8191, ServerEventEnum)
                                        process = False
                                End Select
                            End If

                            ' Writes one console line per event, including whether it was
                            ' processed, with item texts resolved through Cache.
                            If LogServerEvents Then
                                Dim logTime As Date = Date.Now
                                Console.Out.WriteLine(Format(logTime, "HH:mm:ss.ffff") & " ServerEvent: " & CType(se.ServerEvent_Type_ID, ServerEventEnum).ToString() & " " & CStr(se.ServerEvent_Item_ID) & " " & CStr(process) & " BOID=" & Cache.GetItemTextMedium(se.ServerEvent_Item_BOID) & " Source=" & Cache.GetItemTextMedium(se.ServerEvent_Source_ID) & " Item=" & Cache.GetItemTextMedium(se.ServerEvent_Item_ID))
                                Console.Out.Flush()
                            End If

                            If process Then
                                handledCount += 1
                                HandleServerEvent(se)
                                ' Updates and types 1024 to 4095 are collected by item ID, so an
                                ' item touched several times is refreshed once after the loop.
                                ' Example: an UpdateEvent and a type 2000 event for item 5 leave
                                ' one entry, 5 mapped to its BOID, and HandleItemUpdated runs once
                                ' for it.
                                If eventType = ServerEventEnum.UpdateEvent OrElse (CInt(eventType) >= 1024 AndAlso CInt(eventType) <= 4095) Then
                                    updatedItems(se.ServerEvent_Item_ID) = se.ServerEvent_Item_BOID
                                End If
                            End If
                        Else
                            ' Types of 8192 and above skip the echo filter and HandleServerEvent.
                            ' They are raised directly to listeners and do not count toward
                            ' handledCount.
                            Dim se As New ServerEvent()
                            se.ServerEvent_ID = CLng(t.GetValue("ServerEvent_ID"))
                            se.ServerEvent_Item_ID = CLng(t.GetValue("ServerEvent_Item_ID"))
                            se.ServerEvent_Item_BOID = CLng(t.GetValue("ServerEvent_Item_BOID"))
                            se.ServerEvent_Type_ID = CInt(t.GetValue("ServerEvent_Type_ID"))
                            se.ServerEvent_Source_ID = CLng(t.GetValue("ServerEvent_Source_ID"))
                            se.ServerEvent_Destination_ID = CLng(t.GetValue("ServerEvent_Destination_ID"))
                            se.ServerEvent_Date = CDate(t.GetValue("ServerEvent_Date"))
                            se.ServerEvent_Filter_Text = CStr(t.GetValue("ServerEvent_Filter_Text"))
                            se.ServerEvent_Session_ID = CLng(t.GetValue("ServerEvent_Session_ID"))
                            If t.Columns("ServerEvent_Data") Then
                                se.ServerEvent_Data = CStr(t.GetValue("ServerEvent_Data"))
                            End If
                            RaiseEvent ServerEvent(se)
                        End If
                    Catch ex As Exception
                        ' A bad row is traced and skipped; the remaining rows are still processed.
                        Trace.BW2Trace(ex, Me)
                    End Try
                Next

                ' The update pass and ServerEventUpdateComplete run only if at least one event
                ' went through HandleServerEvent. A batch made only of echoes or of types 8192 and
                ' above raises neither.
                If handledCount > 0 Then
                    For Each entry As DictionaryEntry In updatedItems
                        Try
                            Dim boid As Long = CLng(entry.Value)
                            ' A BOID of Long.MaxValue, the value the post overloads use for an
                            ' unset ID, or one unknown to the configuration, skips the refresh.
                            If boid < Long.MaxValue AndAlso ConfigurationInfo.BusinessObjectInfos.Exists(boid) Then
                                Dim objectInfo As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(boid)
                                HandleItemUpdated(CLng(entry.Key), objectInfo)
                            End If
                        Catch ex As Exception
                            Trace.BW2Trace(ex, Me)
                        End Try
                    Next

                    Try
                        ' Listeners get one completion signal per batch, after all item refreshes.
                        ' Their errors are traced, not rethrown.
                        RaiseEvent ServerEventUpdateComplete()
                    Catch ex As Exception
                        Trace.BW2Trace(ex, Me)
                    End Try
                End If
            Finally
                ' The check guards the Dec call in Finally against Application being Nothing when
                ' cleanup runs.
                If Application IsNot Nothing Then
                    Application.NoHourglassDec()
                End If
                If LogGetTables Then
                    Dim endTime As Date = Date.Now
                    ' The timing covers the whole synchronous batch. rowCount was taken before
                    ' processing began.
                    Trace.LogTiming(Format(endTime, "HH:mm:ss.ffff") & " ServerPushCallback Sync (" & CStr(rowCount) & ")", CInt(endTime.Subtract(start).TotalMilliseconds))
                End If
            End Try
        End SyncLock
    End Sub

#End Region

#Region " CONFIGURATION "

#End Region

End Class
