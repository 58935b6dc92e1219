' A background thread polls the tpelriVexEvents table every m_Interval milliseconds. It appends
' new rows to an in-memory queue in the order they are read, trims entries that the database purge
' has removed, and raises each newly queued event inside the portal. Client polls block in
' GetEvents on a monitor over the queue until the reader pulses or a timeout passes. They then
' serialize, column by column, the events addressed to the caller's session or user. m_Lock guards
' the queue, with the writer lock taken by the poll thread and reader locks by clients, while
' Monitor.Wait and PulseAll on m_EventTable carry the wake-up signal; Dispose clears
' m_eventsThread and wakes every waiter so both sides stop.
Imports OblaTec.BW2Global

Imports OblaTec.PelriVex.Transactions
Imports System.IO

''' <summary>
''' Keeps an in-memory queue of server events. A background thread fills it from
''' tpelriVexEvents, and GetEvents hands the queued events to long-polling client sessions.
''' m_Lock guards the queue, and Monitor on m_EventTable wakes the waiting callers.
''' </summary>
Friend Class ServerEvents
    Implements IDisposable

    ''' <summary>
    ''' Upper bound, in seconds, for one GetEvents call; it is multiplied by 10,000,000 ticks per
    ''' second, so 60 gives a one-minute long poll.
    ''' </summary>
    Public Shared MAXWAITTIME As Integer = 60

    ''' <summary>
    ''' Parallel to fieldType: index i names the column read into field i of a ServerEvent, the
    ''' value written by ev(i), and the name sent in the stream header, so both arrays must keep the
    ''' same order and length.
    ''' </summary>
    Dim fieldName() As String = New String() {"ServerEvent_ID",
                                              "ServerEvent_Item_ID", "ServerEvent_Item_BOID", "ServerEvent_Source_ID", "ServerEvent_Destination_ID", "ServerEvent_Type_ID", "ServerEvent_Date",
                                            "ServerEvent_Filter_Text", "ServerEvent_Session_ID", "ServerEvent_Data"}
    Dim fieldType() As DataTypeEnum = New DataTypeEnum() {DataTypeEnum.tLong,
                                              DataTypeEnum.tLong, DataTypeEnum.tLong, DataTypeEnum.tLong, DataTypeEnum.tLong, DataTypeEnum.tInteger, DataTypeEnum.tDate,
                                            DataTypeEnum.tString, DataTypeEnum.tLong, DataTypeEnum.tString}

    Private m_eventsThread As System.Threading.Thread
    ''' <summary>
    ''' Time of the last purge of old rows; ReadServerEvents runs the DELETE only when more than 60
    ''' seconds (600,000,000 ticks) have passed since this value.
    ''' </summary>
    Dim m_lastticks As Long = Date.Now.Ticks

    ''' <summary>
    ''' Milliseconds used for the poll sleep, every lock timeout, and, times ten, the client wait on
    ''' the monitor; it is refreshed from the application after each poll.
    ''' </summary>
    Friend m_Interval As Integer = 500
    Private m_Portal As Portal
    Private m_Application As Application
    Private m_EventTable As New ArrayList
    ''' <summary>
    ''' ID of the last row read from the table; Long.MinValue means no row has been read yet, which
    ''' GetEvents treats as "no events".
    ''' </summary>
    Private m_LastEventID As Long = Long.MinValue
    Private m_Lock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Message of the last logged error, compared so that an error repeating on every poll is
    ''' logged only once until a different one occurs.
    ''' </summary>
    Private m_lastException As String = ""

    Friend m_Count_ServerEvents_Sent As Long
    Friend m_Count_ServerEvents_Generated As Long

    Friend Sub New(ByVal portal As Portal)
        m_Portal = portal
        m_Application = m_Portal.Application
        ' Runs before the thread starts so the first poll already sees m_LastEventID reset.
        Init()
        m_eventsThread = New Threading.Thread(AddressOf Run)
        m_eventsThread.Name = "ServerEvents Polling"
        m_eventsThread.IsBackground = True
        m_eventsThread.Start()
    End Sub

    Private Sub Run()
        System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' Dispose sets m_eventsThread to Nothing, which ends this loop; the second check after the
        ' sleep keeps a disposed instance from polling once more.
        Do While m_eventsThread Is System.Threading.Thread.CurrentThread
            System.Threading.Thread.Sleep(m_Interval)
            If m_eventsThread Is System.Threading.Thread.CurrentThread Then
                ReadServerEvents()
            End If
        Loop
    End Sub


    ''' <summary>
    ''' Long poll: waits up to MAXWAITTIME seconds for events newer than lasteventid that are meant
    ''' for this session or its user. On success WriteTableToStream fills bw; otherwise an empty
    ''' record carrying the caller's updated cursor is written. An unknown session raises a security
    ''' exception before anything is written.
    ''' </summary>
    Friend Sub GetEvents(ByVal lasteventid As Long, ByVal bw As BinaryWriter, ByVal session_id As Long, ByVal ioh As PelriVex.IOHandler)

        Dim starttick As Long = Date.Now.Ticks
        Dim hadEvents As Boolean = False
        Dim host_id As Long = m_Application.SessionUserID(session_id)
        If host_id = 0 Then
            Throw New BW2SecurityException("Unknown User. Session is not valid.")
        End If

        Dim written As Integer = 0

        ' AcquireReaderLock throws ApplicationException on timeout; the Catch at the bottom
        ' swallows it, so this loop simply retries until the time limit passes or the handler is
        ' aborted.
        Do While Not ioh.m_abort AndAlso (Date.Now.Ticks - starttick < (10000000L * MAXWAITTIME))
            Try
                m_Lock.AcquireReaderLock(m_Interval)
                If m_Lock.IsReaderLockHeld Then
                    Try
                        ' No newer events: the reader lock is dropped before waiting so the poll
                        ' thread can take the writer lock and add rows.
                        If lasteventid >= m_LastEventID OrElse m_LastEventID = Long.MinValue Then
                            '"no new events" -> wait for new events

                            hadEvents = True
                            m_Lock.ReleaseReaderLock()

                            SyncLock m_EventTable
                                ' Woken early by PulseAll from ReadServerEvents or Dispose,
                                ' otherwise returns after ten poll intervals (5000 ms at the
                                ' default 500).
                                Threading.Monitor.Wait(m_EventTable, m_Interval * 10, True)
                            End SyncLock
                            ' m_eventsThread is Nothing only after Dispose, so a disposed
                            ' instance, an aborted handler or an expired session ends the poll
                            ' without writing events.
                            If m_eventsThread Is Nothing OrElse ioh.m_abort OrElse Not m_Application.IsSessionValid(session_id) Then
                                Application.log("Polling aborted...")
                                Exit Do
                            End If
                            Try
                                m_Lock.AcquireReaderLock(m_Interval)
                            Catch ex2 As ApplicationException
                            End Try
                        End If
                        If m_Lock.IsReaderLockHeld AndAlso lasteventid < m_LastEventID Then
                            ' A client that starts with Long.MinValue and finds events already
                            ' queued is moved to the current last ID, so it receives only events
                            ' that arrive later. If it first had to wait, hadEvents stays True and
                            ' everything queued during the wait is sent.
                            If Not hadEvents AndAlso lasteventid = Long.MinValue AndAlso m_LastEventID <> Long.MinValue Then lasteventid = m_LastEventID

                            ' Finds the first event newer than the cursor; WriteTableToStream
                            ' examines that event and every later one, so one successful call
                            ' covers the rest of the queue.
                            For i As Integer = 0 To m_EventTable.Count - 1
                                Dim ev As ServerEvent = CType(m_EventTable(i), ServerEvent)
                                If ev.ServerEvent_ID > lasteventid Then
                                    written = WriteTableToStream(i, bw, session_id, host_id)
                                    If written > 0 Then Exit For
                                End If
                            Next
                            If written > 0 Then
                                Exit Do
                            Else
                                ' Nothing in the queue was addressed to this caller, so the cursor
                                ' jumps past those events. Example: cursor 100 with queued 101 to
                                ' 105 for other users becomes 105, and a timeout then reports 105
                                ' back to the client.
                                lasteventid = m_LastEventID
                            End If
                        End If
                    Finally
                        ' The reader lock may already be released here if the re-acquire after the
                        ' wait failed, hence the check.
                        If m_Lock.IsReaderLockHeld Then m_Lock.ReleaseReaderLock()
                    End Try
                End If
            Catch ex As ApplicationException
                '"Applications are not allowed to acquire the writer lock from this method. "
                'ignore -> the sleep in Monitor.Wait will anyway allow other Threads to slip in
            End Try

        Loop
        If written > 0 Then
            ' Only logs how long the caller waited; the events themselves are already in bw.
            Dim waitTime As Integer = IOHandler.ExtendedMessageHandler.WaitServerEvents()
            If m_Application.Verbose Then Application.log(String.Format("Server events sent to user {0} after waiting for {1} ms", host_id, waitTime))
        Else
            ' Empty reply: the cursor, zero events, zero fields, then the end marker, matching the
            ' header layout WriteTableToStream uses.
            bw.Write(lasteventid)
            bw.Write(0)
            bw.Write(0)    'no fields
            bw.Write(DataTypeEnum.EndOfStream)
        End If
    End Sub


    ''' <summary>
    ''' writes the events as a stream. Locked on m_Lock
    ''' </summary>
    ''' <param name="index">start index in the table. e</param>
    Private Function WriteTableToStream(ByVal index As Integer, ByVal bw As BinaryWriter, ByVal session_id As Long, ByVal user_id As Long) As Integer

        ' Must be called with the reader lock held. The first pass decides per event whether to
        ' send it. The second writes a header with m_LastEventID, the event count and each field's
        ' name and type byte, followed by the data field by field. Example: three sent events give
        ' the ten ServerEvent_ID values first, then three Item_ID values, and so on.
        Dim writtenCount As Integer = 0
        ' One flag per queued event from index to the end; slot k belongs to m_EventTable(index +
        ' k).
        Dim doWrite(0 To m_EventTable.Count - 1 - index) As Boolean
        For index1 = index To m_EventTable.Count - 1
            Dim ev As ServerEvent = CType(m_EventTable(index1), ServerEvent)
            If m_Application.Verbose Then
                Application.log("      Check ServerEvent: " & user_id & ": " & ev.ServerEvent_ID & ", " & ev.ServerEvent_Type_ID & ", " & ev.ServerEvent_Item_ID & ", " & ev.ServerEvent_Item_BOID & ", " & ev.ServerEvent_Source_ID & ", " & ev.ServerEvent_Session_ID & ", " & ev.ServerEvent_Destination_ID)
            End If
            ' Long.MaxValue is also what GetInt64 returns for a NULL destination, so such events
            ' go to every caller; otherwise the destination must equal this session ID or user ID.
            If ev.ServerEvent_Destination_ID = Long.MaxValue OrElse ev.ServerEvent_Destination_ID = session_id OrElse ev.ServerEvent_Destination_ID = user_id Then
                Dim send As Boolean = True
                ' Events of the listed types raised by this same user in this same session are not
                ' echoed back to it.
                If ev.ServerEvent_Source_ID = user_id AndAlso ev.ServerEvent_Session_ID = session_id Then
                    Select Case ev.ServerEvent_Type_ID
                        Case 1, 2, 10, 11, 12, 13, 14, 15, 1024 To 8191
                            send = False
                    End Select
                End If
                doWrite(index1 - index) = send
                If send Then
                    writtenCount += 1
                    If m_Application.Verbose Then
                        Application.log(String.Format("Sending ServerEvent to user {0}: {1}, {2}, item {3}, {4}, source {5}, session {6}", user_id, ev.ServerEvent_ID, ev.ServerEvent_Type_ID, ev.ServerEvent_Item_ID, ev.ServerEvent_Item_BOID, ev.ServerEvent_Source_ID, ev.ServerEvent_Session_ID))
                    End If
                End If
            End If
        Next

        ' Nothing is written when no event qualifies, so GetEvents can go on waiting with the
        ' stream untouched.
        If writtenCount = 0 Then
            Return 0
        End If

        bw.Write(m_LastEventID)
        bw.Write(writtenCount)
        bw.Write(fieldName.Length)
        For i As Integer = 0 To fieldName.GetUpperBound(0)
            bw.Write(fieldName(i))
            bw.Write(CByte(fieldType(i)))
        Next

        If writtenCount > 0 Then
            Dim hasSessionEvent As Boolean = False
            For index1 = 0 To fieldName.GetUpperBound(0)
                For index2 = index To m_EventTable.Count - 1
                    Dim ev As ServerEvent = CType(m_EventTable(index2), ServerEvent)
                    ' Skipped events are still visited, so the logout and shutdown check below
                    ' also sees events whose echo was suppressed.
                    If doWrite(index2 - index) Then Database.WriteTypeSpecific(fieldType(index1), ev(index1), bw)
                    If ev.ServerEvent_Destination_ID = Long.MaxValue OrElse ev.ServerEvent_Destination_ID = user_id OrElse ev.ServerEvent_Destination_ID = session_id Then
                        If ev.ServerEvent_Type_ID = ServerEventEnum.LogoutEvent Then
                            hasSessionEvent = True
                        ElseIf ev.ServerEvent_Type_ID = ServerEventEnum.ImmediateShutdownEvent AndAlso ev.ServerEvent_Destination_ID <> Long.MaxValue Then
                            hasSessionEvent = True
                        End If
                    End If
                Next
            Next

            ' Interlocked because several client threads can run this method concurrently under
            ' the shared reader lock.
            Threading.Interlocked.Add(m_Count_ServerEvents_Sent, writtenCount)
            If hasSessionEvent Then
                For index1 = index To m_EventTable.Count - 1
                    Dim ev As ServerEvent = CType(m_EventTable(index1), ServerEvent)
                    If ev.ServerEvent_Destination_ID = Long.MaxValue OrElse ev.ServerEvent_Destination_ID = user_id OrElse ev.ServerEvent_Destination_ID = session_id Then
                        If ev.ServerEvent_Type_ID = ServerEventEnum.LogoutEvent Then
                            ' A logout ends the session recorded in the event, while the immediate
                            ' shutdown below ends the session or user given as the destination; a
                            ' broadcast shutdown removes nothing here.
                            m_Application.RemoveSession(ev.ServerEvent_Session_ID)
                        ElseIf ev.ServerEvent_Type_ID = ServerEventEnum.ImmediateShutdownEvent AndAlso ev.ServerEvent_Destination_ID <> Long.MaxValue Then
                            m_Application.RemoveSession(ev.ServerEvent_Destination_ID)
                        End If
                    End If
                Next
            End If
        End If
        bw.Write(DataTypeEnum.EndOfStream)
        Return writtenCount
    End Function


    ''' <summary>
    ''' Maps a NULL column to Long.MaxValue, the value the rest of the class treats as "broadcast"
    ''' or "no item".
    ''' </summary>
    Private Function GetInt64(ByVal r As IDataReader, ByVal index As Integer) As Long
        If r.IsDBNull(index) Then
            Return Long.MaxValue
        Else
            Return CType(r.GetValue(index), Long)
        End If
    End Function

    Private Sub Init()
        m_LastEventID = Long.MinValue
    End Sub

    ''' <summary>
    ''' True for types 1, 2, 10 to 15 and 1024 to 4095, and False for every other type;
    ''' ReadServerEvents drops events of these types when both item IDs are NULL.
    ''' </summary>
    Private Function IsDefaultEvent(ByVal ev As ServerEvent) As Boolean
        Select Case ev.ServerEvent_Type_ID
            Case 1, 2, 10, 11, 12, 13, 14, 15, 1024 To 4095

                Return True

        End Select
    End Function

    ''' <summary>
    ''' One poll, run on the background thread: reads rows newer than m_LastEventID and queues those
    ''' that pass the filters. About once a minute it also purges rows older than ten minutes, then
    ''' trims queue entries older than the oldest remaining row. Afterwards it wakes waiting clients
    ''' and raises each newly queued event inside the portal.
    ''' </summary>
    Private Sub ReadServerEvents()
        Try
            Dim isMaster As Boolean = m_Portal.IsMaster
            Dim nrRead As Integer = 0

            Dim removeCount As Integer = 0
            ' Queue length before this poll; entries from this index on are new and are raised
            ' after the lock is released.
            Dim lockedCount As Integer = m_EventTable.Count
            Dim oldest As Long
            Try
                Dim sgi As Transactions.StorageGroupInfo = m_Portal.StorageGroupInfo
                oldest = Long.MinValue
                ' By default the trim keeps everything, since nothing in the queue is older than
                ' its first entry; only the purge below can move this boundary.
                If m_EventTable.Count > 0 Then oldest = (CType(m_EventTable(0), ServerEvent)).ServerEvent_ID

                Dim sgr As PelriVex.Transactions.StorageGroup = sgi.Create(True)
                Try
                    sgr.CommandTimeout = 5
                    Try
                        If TypeOf (sgr) Is Transactions.IIsolationLevelSupport Then
                            ' Snapshot isolation, where the storage group supports it, keeps this
                            ' read from blocking on or being blocked by writers; any failure to
                            ' set it is ignored.
                            CType(sgr, Transactions.IIsolationLevelSupport).IsolationLevel = "SNAPSHOT"
                        End If
                    Catch
                        '\\ pass if not supported
                    End Try
                    Dim rd As IDataReader = sgr.GetDataReader("SELECT * FROM tpelriVexEvents WHERE ServerEvent_ID > @1", m_LastEventID)

                    Dim indizes(fieldName.GetUpperBound(0)) As Integer
                    For index As Integer = 0 To indizes.GetUpperBound(0)
                        indizes(index) = rd.GetOrdinal(fieldName(index))
                    Next

                    Do While rd.Read
                        ' The writer lock is taken only once a row arrives and is held until
                        ' the Finally, so empty polls block readers only to trim the queue.
                        If Not m_Lock.IsWriterLockHeld Then m_Lock.AcquireWriterLock(m_Interval)
                        m_Count_ServerEvents_Generated += 1
                        Dim identicalEvent As Boolean = True
                        Dim newEvent As ServerEvent = Nothing
                        newEvent.ServerEvent_ID = rd.GetInt64(indizes(0))
                        newEvent.ServerEvent_Item_ID = GetInt64(rd, indizes(1))
                        newEvent.ServerEvent_Item_BOID = GetInt64(rd, indizes(2))
                        newEvent.ServerEvent_Source_ID = GetInt64(rd, indizes(3))
                        newEvent.ServerEvent_Destination_ID = GetInt64(rd, indizes(4))
                        newEvent.ServerEvent_Type_ID = rd.GetInt32(indizes(5))
                        newEvent.ServerEvent_Date = rd.GetDateTime(indizes(6))
                        If rd.IsDBNull(indizes(7)) Then  '"ServerEvent_Filter_Text
                            newEvent.ServerEvent_Filter_Text = ""
                        Else
                            newEvent.ServerEvent_Filter_Text = rd.GetString(indizes(7))
                        End If
                        newEvent.ServerEvent_Session_ID = GetInt64(rd, indizes(8))
                        If rd.IsDBNull(indizes(9)) Then  'ServerEvent_Data
                            newEvent.ServerEvent_Data = ""
                        Else
                            newEvent.ServerEvent_Data = rd.GetString(indizes(9))
                        End If

                        ' A start-up event makes the portal upload browser files; a failure is
                        ' logged once per distinct message and the event is still queued.
                        If newEvent.ServerEvent_Type_ID = ServerEventEnum.StartingUpEvent Then
                            Try
                                m_Portal.UploadBrowserFiles()
                            Catch ex As Exception
                                If ex.Message <> m_lastException Then
                                    m_Portal.ServerLog("Error while starting up: " & ex.Message, ServerLogType.Error)
                                    m_lastException = ex.Message
                                    Application.log("Error while polling: " & m_lastException)
                                    Application.log(ex.StackTrace)
                                End If
                            End Try
                        ElseIf newEvent.ServerEvent_Type_ID >= ServerEventEnum.ServiceNotificationOut AndAlso newEvent.ServerEvent_Type_ID <= ServerEventEnum.LastServiceNotificationOut Then
                            ' Outgoing service notifications in this type range are not queued for
                            ' clients.
                            identicalEvent = False
                        End If

                        If identicalEvent AndAlso newEvent.ServerEvent_Item_ID = Long.MaxValue AndAlso newEvent.ServerEvent_Item_BOID = Long.MaxValue AndAlso IsDefaultEvent(newEvent) Then
                            identicalEvent = False
                        End If

                        If identicalEvent Then
                            m_EventTable.Add(newEvent)
                            If m_Application.Verbose Then Application.log("Read ServerEvent: " & newEvent.ServerEvent_ID & ", " & newEvent.ServerEvent_Type_ID & ", " & newEvent.ServerEvent_Item_ID & ", " & newEvent.ServerEvent_Item_BOID & ", " & newEvent.ServerEvent_Source_ID & ", " & newEvent.ServerEvent_Session_ID)
                            nrRead += 1
                        End If

                        ' Advanced for skipped rows too, so they are not read again on the next
                        ' poll.
                        m_LastEventID = newEvent.ServerEvent_ID

                    Loop
                    sgr.CloseDataReader()

                    If Date.Now.Ticks - m_lastticks > 600000000L Then
                        m_lastticks = Date.Now.Ticks
                        sgr.Begin()
                        ' Runs in a transaction together with the MIN query, so the new oldest ID
                        ' reflects exactly what the delete left. If the table is now empty, MIN is
                        ' NULL, GetInt64 turns it into Long.MaxValue, and the whole queue is
                        ' trimmed.
                        sgr.Execute("DELETE FROM tpelriVexEvents WHERE ServerEvent_Date < DATEADD(minute, -10, GETDATE())")
                        If sgr.AffectedRowCount > 0 Then
                            Dim affectedRows = sgr.AffectedRowCount
                            rd = sgr.GetDataReader("SELECT MIN(ServerEvent_ID) FROM tpelriVexEvents")
                            If rd.Read Then
                                oldest = GetInt64(rd, 0)
                            End If
                            sgr.CloseDataReader()
                        End If
                        sgr.Commit()
                    End If

                Catch ex As Exception
                    If ex.Message <> m_lastException Then
                        m_lastException = ex.Message
                        If TypeOf ex Is Data.SqlClient.SqlException Then
                            ' Error 4060 means the database could not be opened; it is logged with
                            ' a short message instead of the raw text.
                            If CType(ex, Data.SqlClient.SqlException).Number = 4060 Then
                                Application.logError("Database currently not available (Offline, Mirror or Recovering)")
                            Else
                                Application.logError("Error while polling for ServerEvents: " & m_lastException)
                            End If

                        Else
                            Application.logError("Error while polling for ServerEvents: " & m_lastException)
                        End If
                    End If
                Finally
                    sgr.Close()
                End Try

                ' Counts the leading entries older than the oldest database row. Example: queue
                ' 40, 41, 42, 50 with oldest 42 gives removeCount 2.
                For index = 0 To m_EventTable.Count - 1
                    If CType(m_EventTable(index), ServerEvent).ServerEvent_ID >= oldest Then
                        Exit For
                    End If
                    removeCount = index + 1
                Next

                If removeCount > 0 Then
                    If Not m_Lock.IsWriterLockHeld Then m_Lock.AcquireWriterLock(m_Interval)
                    ' Keeps lockedCount pointing at the first new entry after the front is
                    ' removed. Example: three old entries with two removed leave the new ones
                    ' starting at index 1.
                    If lockedCount < removeCount Then lockedCount = 0 Else lockedCount -= removeCount

                    m_EventTable.RemoveRange(0, removeCount)

                    If m_Application.Verbose Then Application.log("ServerEvents in queue: " & m_EventTable.Count & " removed: " & removeCount)
                End If
            Finally
                ' The writer lock is released before PulseAll so woken clients can take their
                ' reader locks at once.
                If m_Lock.IsWriterLockHeld Then m_Lock.ReleaseWriterLock()

                If nrRead > 0 Then
                    SyncLock m_EventTable
                        Threading.Monitor.PulseAll(m_EventTable) 'Wake up all threads waiting in Monitor.Wait(m_EventTable)
                    End SyncLock
                End If
            End Try

            ' Internal events are raised outside the lock, and a failing handler is logged without
            ' stopping the others.
            For index = lockedCount To m_EventTable.Count - 1
                Try
                    m_Portal.RaiseInternalServerEvent(CType(m_EventTable(index), ServerEvent))
                Catch ex As Exception
                    Application.logError("RaiseInternalServerEvent: " & ex.Message & vbCrLf & ex.StackTrace)
                End Try
            Next

        Catch ex2 As ApplicationException
            Application.logError("ApplicationException: " & ex2.Message & vbCrLf & ex2.StackTrace)
        Catch ex As Exception
            Application.logError(ex.Message & vbCrLf & ex.StackTrace)
        Finally
            Try
                ' Applies a changed poll interval to the next sleep and to all timeouts; errors
                ' are ignored so the loop keeps running.
                If m_Application IsNot Nothing Then m_Interval = m_Application.ServerEventsPollInterval
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' On Error Resume Next also absorbs the timeout exception from AcquireWriterLock, so the
        ' loop below keeps retrying in 200 ms steps until the lock is held.
        On Error Resume Next
        ' Ends Run's loop and makes woken GetEvents calls leave through their "Polling aborted"
        ' branch.
        m_eventsThread = Nothing
        Do
            m_Lock.AcquireWriterLock(200)
        Loop Until m_Lock.IsWriterLockHeld

        SyncLock m_EventTable
            Application.log("Disposing ServerEvents: " & m_EventTable.Count)
            m_EventTable.Clear()
            m_LastEventID = Long.MinValue
            ' Wakes every client blocked in GetEvents; with the queue cleared and m_LastEventID
            ' reset they find no events and exit.
            Threading.Monitor.PulseAll(m_EventTable) 'Wake up all threads waiting in Monitor.Wait(m_EventTable)
        End SyncLock

        m_Lock.ReleaseWriterLock()
        System.Threading.Thread.Sleep(100)
        m_Application = Nothing
        m_Portal = Nothing
    End Sub

    ''' <summary>
    ''' Zeroes the generated and sent counters used for statistics.
    ''' </summary>
    Friend Sub ResetCounts()
        m_Count_ServerEvents_Generated = 0
        m_Count_ServerEvents_Sent = 0
    End Sub
End Class
