' Runs SQL SELECT requests on one background thread and hands the resulting tables back to their
' consumers through the portal's application object. Callers queue requests with GetTable,
' GetTables or GetTableWithCacheUpdate, and these land in batches inside GetRequestsQueue. Run
' takes one batch at a time, executes it as a single DBScript, and then has InvokedLater deliver
' each table by index. Queue access is guarded by the monitor on the provider itself, taken after
' m_portal.Application. The batch in flight lives in the m_inReq arrays and m_tables, and m_Sync
' is used to wait until delivery has finished; ObjectDisposed drops queued and in-flight work of
' disposed consumers.
Imports OblaTec
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

#Region "AsyncGetTableProvider"
Public Class AsyncGetTableProvider
    ''' <summary>
    ''' One batch of requests held as four parallel lists: entry i of Sqls, Consumers, CustomObjs
    ''' and ResultSetAliases together describe one request, so every add and remove touches all four
    ''' at the same index.
    ''' </summary>
    Private Class Requests
        Public Sqls As New ArrayList
        Public Consumers As New ArrayList
        Public CustomObjs As New ArrayList
        Public ResultSetAliases As New ArrayList

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Single requests carry a Nothing alias, which AliasesCanBeAdded does not treat as a
        ''' collision.
        ''' </summary>
        Public Sub AddRequest(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object)
            AddRequest(consumer, sql, customObj, Nothing)
        End Sub

        Private Sub AddRequest(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object, ByVal queryAlias As String)
            Sqls.Add(sql)
            Consumers.Add(consumer)
            CustomObjs.Add(customObj)
            ResultSetAliases.Add(queryAlias)
        End Sub

        ''' <summary>
        ''' sql drives the loop, so customObj, and queryAliases when given, must have at least as
        ''' many elements as sql. The whole set is rejected before any entry is added if one of its
        ''' non-empty aliases already exists in this batch.
        ''' </summary>
        Public Sub AddRequests(ByVal consumer As IAsyncGetTableConsumer, ByVal sql() As String, ByVal customObj() As Object, ByVal queryAliases As String())
            If Not AliasesCanBeAdded(queryAliases) Then
                Throw New System.ArgumentException("Alias collision")
            End If

            If queryAliases IsNot Nothing Then
                For i As Integer = 0 To sql.GetUpperBound(0)
                    AddRequest(consumer, sql(i), customObj(i), queryAliases(i))
                Next
            Else
                For i As Integer = 0 To sql.GetUpperBound(0)
                    AddRequest(consumer, sql(i), customObj(i))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Repeats IndexOf until the consumer no longer appears, so every request from that
        ''' consumer is removed, not only the first.
        ''' </summary>
        Public Sub RemoveRequestsBySender(ByVal sender As Object)
            Dim i As Integer = Consumers.IndexOf(sender)
            While i >= 0
                Sqls.RemoveAt(i)
                Consumers.RemoveAt(i)
                CustomObjs.RemoveAt(i)
                ResultSetAliases.RemoveAt(i)
                i = Consumers.IndexOf(sender)
            End While
        End Sub

        ''' <summary>
        ''' Nothing or empty aliases do not collide; only a non-empty alias already present in this
        ''' batch blocks the set. Example: with 'orders' stored, {'', 'orders'} returns False while
        ''' {Nothing, 'items'} returns True.
        ''' </summary>
        Public Function AliasesCanBeAdded(ByVal queryAliases As String()) As Boolean
            If queryAliases Is Nothing Then
                Return True
            Else
                For Each additionalAlias As String In queryAliases

                    If (Not String.IsNullOrEmpty(additionalAlias)) AndAlso ResultSetAliases.Contains(additionalAlias) Then
                        Return False
                    End If
                Next
                Return True
            End If
        End Function

    End Class

    ''' <summary>
    ''' Ordered list of batches; the head batch is the one Run takes next.
    ''' </summary>
    Private Class GetRequestsQueue
        Private m_requests As New List(Of Requests)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Single requests always join the head batch, creating it when the queue is empty, so they
        ''' go out with whatever is sent next.
        ''' </summary>
        Public Sub AddRequest(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object)
            If m_requests.Count = 0 Then
                m_requests.Add(New Requests)
            End If
            m_requests(0).AddRequest(consumer, sql, customObj)
        End Sub

        ''' <summary>
        ''' Scans from the head for the first batch whose aliases do not collide and appends a new
        ''' batch at the end when none fits. Example: if two batches both hold alias 'x', a
        ''' GetTables call using 'x' ends with i = 2 and gets a new third batch.
        ''' </summary>
        Public Sub AddRequests(ByVal consumer As IAsyncGetTableConsumer, ByVal sql() As String, ByVal customObj() As Object, ByVal queryAliases As String())
            Dim i As Integer = 0
            While (m_requests.Count > i) AndAlso (Not m_requests(i).AliasesCanBeAdded(queryAliases))
                i += 1
            End While

            If m_requests.Count = i Then ' No suitable existing request set can be found for inserting the new requests
                m_requests.Add(New Requests)
            End If

            m_requests(i).AddRequests(consumer, sql, customObj, queryAliases)
        End Sub

        Public Function HasRequests() As Boolean
            Return m_requests.Count > 0
        End Function

        ''' <summary>
        ''' Returns Nothing when empty; otherwise removes the head batch from the queue before
        ''' returning it.
        ''' </summary>
        Public Function GetNextRequests() As Requests
            Dim rv As Requests = Nothing
            If m_requests.Count > 0 Then
                rv = m_requests(0)
                m_requests.RemoveAt(0)
            End If
            Return rv
        End Function

        Public Sub RemoveRequestsBySender(ByVal sender As Object)
            For Each rq As Requests In m_requests
                rq.RemoveRequestsBySender(sender)
            Next
        End Sub

    End Class

    Private m_requests As New GetRequestsQueue
    Private m_portal As Portal
    Private m_thread As System.Threading.Thread
    Private m_stop As Boolean = False
    ''' <summary>
    ''' Milliseconds Run keeps waiting after work arrives before taking a batch, letting further
    ''' requests join it; held in 0..10000 by ExtraWaitTime.
    ''' </summary>
    Private m_ExtraWaitTime As Integer

    ''' <summary>
    ''' Copy of the batch being executed, all indexed alike; ObjectDisposed sets entries to Nothing
    ''' so delivery and failure handling skip disposed consumers.
    ''' </summary>
    Private m_inReqSQLs() As String
    Private m_inReqConsumers() As Object
    Private m_inReqCustomObjects() As Object
    Private m_inReqResultSetAliases() As String
    ''' <summary>
    ''' Results of the current batch, index i answering request i; Nothing means no delivery is
    ''' pending, which WaitForInvokedLater waits for.
    ''' </summary>
    Private m_tables() As Table

    ''' <summary>
    ''' Guards m_tables and is the monitor WaitForInvokedLater sleeps on until InvokedLater clears
    ''' the results.
    ''' </summary>
    Private m_Sync As Object = New Object


    Public Sub New(ByVal portal As Portal)
        m_portal = portal
    End Sub

    ''' <summary>
    ''' Locks m_portal.Application before Me, the same order as the other methods taking both locks;
    ''' Pulse wakes Run if it is waiting for work. The Disposed handler stays attached until the
    ''' request is delivered, failed or reset.
    ''' </summary>
    Public Sub GetTable(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object)
        SyncLock m_portal.Application
            SyncLock Me
                AddHandler consumer.Disposed, AddressOf ObjectDisposed
                m_requests.AddRequest(consumer, sql, customObj)
                System.Threading.Monitor.Pulse(Me)
            End SyncLock
        End SyncLock
    End Sub

    '   Use this version to get several tables
    ' - m_inReqSQLs(i), m_inReqConsumers(i) and m_inReqCustomObjects(i) form the collection of original requests.
    '        m_inReqConsumers(i) may appear several times in the collection. In that case its sql and customObj differ.
    '        m_inReqSQLs(i) may appear several times in the collection. In that case it has different customObj values.
    '   m_tables is the collection of result.
    '        m_tables(i) contains the result for m_inReqSQLs(i)
    Public Sub GetTables(ByVal consumer As IAsyncGetTableConsumer, ByVal sql() As String, ByVal customObj() As Object, Optional ByVal resultSetAliases() As String = Nothing)
        ' Unlike GetTable, a set with aliases may be placed in a later batch when one of its
        ' aliases already exists in an earlier batch.
        SyncLock m_portal.Application
            SyncLock Me
                AddHandler consumer.Disposed, AddressOf ObjectDisposed
                m_requests.AddRequests(consumer, sql, customObj, resultSetAliases)
                System.Threading.Monitor.Pulse(Me)
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues a cache-update query ahead of the caller's query in the head batch, answered by a new
    ''' AsyncCacheUpdate with the version as its custom object, so its result is delivered before
    ''' the caller's. Example: MaxVersion 42 yields WHERE (CacheUpdate_ID&gt;42); a MaxVersion of -1
    ''' skips it.
    ''' </summary>
    Public Sub GetTableWithCacheUpdate(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object)
        SyncLock m_portal.Application
            SyncLock Me
                AddHandler consumer.Disposed, AddressOf ObjectDisposed
                Dim cacheVersion As Long = m_portal.Cache.MaxVersion
                If cacheVersion <> -1 Then
                    Dim sqlCacheUpdate As String = "SELECT CacheUpdate_Item_BOID FROM tbw2CacheUpdates"
                    sqlCacheUpdate = sqlCacheUpdate + " WHERE (CacheUpdate_ID>" + CStr(cacheVersion) + ")"
                    sqlCacheUpdate = sqlCacheUpdate + " GROUP BY CacheUpdate_Item_BOID"
                    m_requests.AddRequest(New AsyncCacheUpdate(m_portal), sqlCacheUpdate, cacheVersion)
                End If
                m_requests.AddRequest(consumer, sql, customObj)
                System.Threading.Monitor.Pulse(Me)
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing while a thread reference exists; Stop and the end of Run clear it, which lets a
    ''' later Start create a new thread.
    ''' </summary>
    Public Sub Start()
        If m_thread Is Nothing Then
            m_thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Run))
            m_thread.Name = "AsyncGetTableProvider"
            m_stop = False
            m_thread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Drains every queued batch, telling each consumer it was cancelled; the retry flag is ignored
    ''' and consumer exceptions are swallowed so all consumers are told. The batch already taken by
    ''' Run is not affected.
    ''' </summary>
    Public Sub Reset()
        SyncLock m_portal.Application
            SyncLock Me
                While m_requests.HasRequests
                    Dim rq As Requests = m_requests.GetNextRequests
                    For n As Integer = 0 To rq.Consumers.Count - 1
                        Try
                            Dim retry As Boolean = False
                            CType(rq.Consumers(n), IAsyncGetTableConsumer).DataRequestFailed(Me, rq.CustomObjs(n), New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("AsyncDataHandler reset", Nothing), retry)
                        Catch ex As Exception
                        End Try
                        RemoveHandler CType(rq.Consumers(n), IAsyncGetTableConsumer).Disposed, AddressOf ObjectDisposed
                    Next
                End While
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clearing m_thread lets Start create a new thread; the pulses wake any thread waiting on Me
    ''' or m_Sync so Run can see m_stop.
    ''' </summary>
    Public Sub [Stop]()
        m_stop = True
        m_thread = Nothing
        SyncLock m_portal.Application
            SyncLock Me
                System.Threading.Monitor.PulseAll(Me)
            End SyncLock
            SyncLock m_Sync
                System.Threading.Monitor.PulseAll(m_Sync)
            End SyncLock
        End SyncLock
    End Sub

    Public Property ExtraWaitTime() As Integer
        Get
            Return m_ExtraWaitTime
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 0..10000 milliseconds; for example 15000 becomes 10000 and -5 becomes 0.
            m_ExtraWaitTime = Math.Max(Math.Min(value, 10000), 0)
        End Set
    End Property

    ''' <summary>
    ''' Handler for a consumer's Disposed event: removes its queued requests and blanks its
    ''' in-flight entries, then detaches itself even if removal throws.
    ''' </summary>
    Private Sub ObjectDisposed(ByVal sender As Object, ByVal e As System.EventArgs)
        SyncLock m_portal.Application
            SyncLock Me
                Try
                    m_requests.RemoveRequestsBySender(sender)

                    If m_inReqConsumers IsNot Nothing Then
                        Dim i As Integer = Array.IndexOf(Of Object)(m_inReqConsumers, sender)
                        While i >= 0
                            m_inReqConsumers(i) = Nothing
                            m_inReqCustomObjects(i) = Nothing
                            m_inReqSQLs(i) = Nothing
                            m_inReqResultSetAliases(i) = Nothing
                            i = Array.IndexOf(Of Object)(m_inReqConsumers, sender)
                        End While
                    End If
                Finally
                    RemoveHandler CType(sender, IAsyncGetTableConsumer).Disposed, AddressOf ObjectDisposed
                End Try
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Thread loop; unless requests are already queued, each pass waits up to one second for a
    ''' pulse, so m_stop is rechecked about once a second while idle.
    ''' </summary>
    Private Sub Run()
        Try
            While Not m_stop
                If m_stop OrElse m_portal Is Nothing OrElse m_portal.Application Is Nothing Then
                    Exit While
                End If
                Try
                    Dim newInRequests As Boolean = False
                    SyncLock Me
                        ' Monitor.Wait returns False on the one-second timeout, in which case
                        ' nothing is taken this pass.
                        If m_requests.HasRequests OrElse System.Threading.Monitor.Wait(Me, 1000, True) Then
                            If m_stop Then
                                Return
                            ElseIf m_ExtraWaitTime > 0 Then
                                Dim t As DateTime = DateTime.Now
                                ' Converts milliseconds to DateTime ticks, 10000 per millisecond;
                                ' 250 ms becomes 2500000 ticks. Pulses from new requests end the
                                ' inner Wait early, but the loop keeps waiting out the remaining
                                ' time so those requests can join the batch.
                                Dim waitTime As Long = m_ExtraWaitTime * 10000L
                                Dim current As DateTime = t
                                While (current.Ticks - t.Ticks) < waitTime
                                    Try
                                        ' Remaining ticks back to milliseconds; with a
                                        ' 2500000-tick target and 1000000 elapsed this waits 150
                                        ' ms.
                                        System.Threading.Monitor.Wait(Me, CInt((t.Ticks + waitTime - current.Ticks) \ 10000L), True)
                                        If m_stop Then
                                            Return
                                        End If
                                    Catch
                                    End Try
                                    current = DateTime.Now
                                End While
                            End If

                            If m_stop Then
                                Return
                            ElseIf m_requests.HasRequests Then
                                Dim rq As Requests = m_requests.GetNextRequests()
                                ' The batch is copied while Me is held; ObjectDisposed may later
                                ' blank entries but not reorder them, so indices keep matching
                                ' m_tables.
                                m_inReqSQLs = rq.Sqls.ToArray(GetType(String))
                                m_inReqConsumers = rq.Consumers.ToArray
                                m_inReqCustomObjects = rq.CustomObjs.ToArray
                                m_inReqResultSetAliases = rq.ResultSetAliases.ToArray(GetType(String))
                                newInRequests = True
                            End If
                        End If
                    End SyncLock
                    ' The query runs without the lock on Me, so new requests can be queued
                    ' meanwhile.
                    If newInRequests AndAlso (m_portal IsNot Nothing) Then
                        Try
                            SyncLock m_Sync
                                ' Timeout grows with batch size, 5000 per statement: three
                                ' statements get 15000.
                                m_tables = GetTablesWithAliases(5000 * m_inReqSQLs.Length, m_inReqSQLs, m_inReqResultSetAliases)
                            End SyncLock
                            WaitForInvokedLater()
                        Catch ex As Exception
                            ' A failed query or delivery fails the whole batch. Consumers asking
                            ' for retry are requeued as single requests through GetTable, which
                            ' re-adds the Disposed handler just removed and drops any alias they
                            ' had.
                            m_portal.Trace.Log(ex, "AsyncGetTables", Me)
                            For n As Integer = 0 To m_inReqConsumers.GetUpperBound(0)
                                Dim retry As Boolean = False
                                If m_inReqConsumers(n) IsNot Nothing Then
                                    CType(m_inReqConsumers(n), IAsyncGetTableConsumer).DataRequestFailed(Me, m_inReqCustomObjects(n), ex, retry)
                                    If retry Then
                                        RemoveHandler CType(m_inReqConsumers(n), IAsyncGetTableConsumer).Disposed, AddressOf ObjectDisposed
                                        GetTable(CType(m_inReqConsumers(n), IAsyncGetTableConsumer), m_inReqSQLs(n), m_inReqCustomObjects(n))
                                    End If
                                End If
                            Next
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End While
        Finally
            ' Clearing the reference lets Start launch a new thread after Run exits for any
            ' reason.
            m_thread = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Hands delivery to InvokedLater through m_portal.Application.Invoke, then blocks on m_Sync
    ''' until m_tables is Nothing, which InvokedLater ensures in its Finally. On any failure the
    ''' results are dropped and the exception goes back to Run's failure handling.
    ''' </summary>
    Private Sub WaitForInvokedLater()
        Try
            m_portal.Application.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf InvokedLater), Nothing)
            SyncLock m_Sync
                While m_tables IsNot Nothing
                    System.Threading.Monitor.Wait(m_Sync, 1000, True)
                End While
            End SyncLock
        Catch
            SyncLock m_Sync
                m_tables = Nothing
            End SyncLock
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Delivers each table of the current batch to the consumer at the same index, skipping entries
    ''' blanked by ObjectDisposed. One consumer's exception does not stop the others, and each
    ''' delivered consumer's Disposed handler is detached. Even on a stop mid-loop, Finally clears
    ''' m_tables and pulses m_Sync to release WaitForInvokedLater.
    ''' </summary>
    Public Sub InvokedLater()
        Dim t1 As DateTime = Nothing
        Dim tnum As Integer = 0
        If Portal.LogGetTables Then
            t1 = DateTime.Now
        End If
        SyncLock m_portal.Application
            SyncLock Me
                Try
                    Dim tables() As Table = m_tables
                    ' Nothing here means the results were already dropped; leaving through Exit
                    ' Sub still runs the Finally, so the pulse still happens.
                    If tables Is Nothing Then
                        Exit Sub
                    Else
                        tnum = tables.Length
                    End If
                    For n As Integer = 0 To tables.GetUpperBound(0)
                        If m_stop Then
                            Exit Sub
                        End If
                        Dim consumer As Object = m_inReqConsumers(n)
                        If consumer IsNot Nothing Then
                            Try
                                CType(consumer, IAsyncGetTableConsumer).DataAvailable(Me, m_inReqCustomObjects(n), tables(n))
                            Catch ex As Exception
                            End Try
                            RemoveHandler CType(consumer, IAsyncGetTableConsumer).Disposed, AddressOf ObjectDisposed
                        End If
                    Next
                Catch ex As Exception
                    m_portal.Trace.Log(ex, Me)
                Finally
                    SyncLock m_Sync
                        m_tables = Nothing
                        System.Threading.Monitor.PulseAll(m_Sync)
                    End SyncLock
                    If Portal.LogGetTables Then
                        Dim t2 As DateTime = DateTime.Now
                        ' Logs the milliseconds elapsed since t1 together with the number of
                        ' tables in the batch.
                        m_portal.Trace.LogTiming(Format(t2, "HH:mm:ss.ffff") + " AsyncGetTableProvider Sync (" + CStr(tnum) + ")", CInt(t2.Subtract(t1).TotalMilliseconds))
                    End If
                End Try
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs all statements in one DBScript at SNAPSHOT isolation with automatic cache update off.
    ''' Each non-empty statement gets its given alias or 'query_' plus its index; empty ones are
    ''' left out and yield Nothing. Example: {A, '', B} without aliases become query_0 and query_2,
    ''' giving {tableA, Nothing, tableB}.
    ''' </summary>
    Public Function GetTablesWithAliases(ByVal timeout As Integer, ByVal Statements() As String, ByVal Aliases() As String) As OblaTec.BW2Browser.Tools.Table()
        Dim ResultSetAliases(Statements.Length - 1) As String
        Using script As DBScript = m_portal.CreateDBScript
            script.Timeout = timeout
            script.AutomaticCacheUpdate = False
            script.AddIsolationLevel("SNAPSHOT")
            For i As Integer = 0 To Statements.GetUpperBound(0)
                If Not String.IsNullOrEmpty(Statements(i)) Then
                    If Aliases IsNot Nothing AndAlso Not String.IsNullOrEmpty(Aliases(i)) Then
                        ResultSetAliases(i) = Aliases(i)
                    Else
                        ResultSetAliases(i) = "query_" + CStr(i)
                    End If
                    script.AddSelect(ResultSetAliases(i), Statements(i))
                Else
                    ResultSetAliases(i) = String.Empty
                End If
            Next

            'execute the dbscript
            Dim results As ResultSet = script.Execute()

            'put the retrieved tables into the Rows array
            Dim rv(Statements.GetUpperBound(0)) As Table
            For i As Integer = 0 To ResultSetAliases.GetUpperBound(0)
                If Not String.IsNullOrEmpty(ResultSetAliases(i)) Then
                    rv(i) = results.GetTable(ResultSetAliases(i))
                End If
            Next
            Return rv
        End Using
    End Function

End Class

''' <summary>
''' Consumer for the cache-update query queued by GetTableWithCacheUpdate: it passes any returned
''' rows and the cache version from the custom object to m_portal.DoAsyncCacheUpdate via the
''' application's Invoke. It drops its portal reference in every callback, so each instance serves
''' one request.
''' </summary>
Friend Class AsyncCacheUpdate
    Implements IAsyncGetTableConsumer

    Private m_portal As Portal

    Friend Sub New(ByVal portal As Portal)
        m_portal = portal
    End Sub

    Friend Delegate Sub AsyncCacheUpdateCB(ByVal t As Table, ByVal cacheVersion As Long)

    Public Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Table) Implements IAsyncGetTableConsumer.DataAvailable
        ' An empty result means no update rows came back, so nothing is invoked; exceptions from
        ' the invoke are swallowed.
        If t.RowCount > 0 Then
            Try
                m_portal.Application.Invoke(New AsyncCacheUpdateCB(AddressOf m_portal.DoAsyncCacheUpdate), New Object() {t, CLng(customObject)})
            Catch ex As Exception
            End Try

        End If
        m_portal = Nothing
    End Sub

    Public Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As System.Exception, ByRef retry As Boolean) Implements IAsyncGetTableConsumer.DataRequestFailed
        m_portal = Nothing
    End Sub

    Public Event Disposed As IAsyncGetTableConsumer.DisposedEventHandler Implements IAsyncGetTableConsumer.Disposed

    Public Sub Dispose() Implements IDisposable.Dispose
        m_portal = Nothing
    End Sub
End Class
#End Region
