' Queues SQL for mutation tracking and item locks onto a caller-supplied Database.DBScript, and
' runs read queries through short-lived scripts. The write helpers only add statements; nothing
' reaches the database until the caller executes the script, so the order in which statements are
' added is the order that matters. WriteMutation adds a select named "BW2Mutations" before the
' item update whose [{ResultSet.BW2Mutations.Mutation_ID}] placeholder refers to that name. Each
' read helper builds a new script per attempt, sets its timeouts and isolation, adds named
' selects, executes, and retries on BW2IOException after a random pause that grows with the
' attempt number.
Imports OblaTec.BW2Global

Partial Public Class Portal
    Implements IDisposable

    '#############################################################################################################
    '!caching!
    Friend Sub WriteMutation(dbs As Database.DBScript, itemID As String, boid As Long)
        ' cmd stays Nothing when no Case below assigns it, as for a new item with TrackMutations
        ' below 3; VB compares Nothing as equal to "", so the guard at the end then adds no
        ' statement.
        Dim cmd As String
        Dim boi = ConfigurationInfo.BusinessObjectInfos(boid)
        ' A non-numeric itemID marks a new item; either way the text is pasted into every
        ' statement as is, so it must be valid SQL where an ID value stands.
        Dim ItemIsNew As Boolean = Not IsNumeric(itemID)
        Dim CachedPropertiesUsed = boi.CachedProperties.Length > 0
        ' With TrackMutations at 0 or below, no tbw2Mutations or tbw2CacheUpdates row is queued;
        ' only the item update further down can still apply.
        If boi.TrackMutations > 0 Then
            Dim mutationType As DBMutationType
            If ItemIsNew Then
                mutationType = DBMutationType.Create
            Else
                mutationType = DBMutationType.Change
            End If
            ' Only a Case Else exists, so every tracking level above zero queues the same insert.
            Select Case boi.TrackMutations
                Case Else
                    ' Math.Abs(CInt(flag)) turns a Boolean into 1 or 0, because CInt(True) is -1
                    ' in VB; the mutation type goes in as its byte value.
                    dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID) VALUES (" & itemID & "," & boid & "," & SessionID & "," & Math.Abs(CInt(CachedPropertiesUsed)) & "," & CByte(mutationType) & "," & User.ID & ")")
                    ' Reads back the new Mutation_ID under the result-set name "BW2Mutations"; the
                    ' Item_Version updates below refer to that name, so this select must be queued
                    ' before them.
                    dbs.AddSelect("BW2Mutations", DBHelper.SelectLastIdentity("tbw2Mutations", "Mutation_ID", "Mutation_DateTime"))
            End Select

            If CachedPropertiesUsed Then
                ' A cache-update row is queued only when the business object has cached
                ' properties, with the same item, BOID and mutation type as the mutation row.
                dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & itemID & ", " & boid & ", " & CByte(mutationType) & ")")
            End If

        End If
        ' For a new item, only level 3 and above stamps Item_Version with the mutation ID; levels
        ' 1 and 2 leave cmd unset, so no update is added.
        If ItemIsNew Then
            Select Case boi.TrackMutations
                Case Is >= 3
                    cmd = "UPDATE tbw2Items SET Item_Version = [{ResultSet.BW2Mutations.Mutation_ID}] WHERE Item_ID = " & itemID
            End Select
        Else
            ' For an existing item, levels 0 and 1 only increment the counter, level 2 also stores
            ' the date and session, and higher levels also set Item_Version from the BW2Mutations
            ' result.
            Select Case boi.TrackMutations
                Case 0, 1
                    cmd = "UPDATE tbw2Items SET Item_Mutations = Item_Mutations + 1"
                Case 2
                    cmd = "UPDATE tbw2Items SET Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & SessionID & ", Item_Mutations = Item_Mutations + 1"
                Case Else
                    cmd = "UPDATE tbw2Items SET Item_Version = [{ResultSet.BW2Mutations.Mutation_ID}], Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & SessionID & ", Item_Mutations = Item_Mutations + 1"
            End Select
            ' The WHERE clause is appended to whichever statement was chosen, so each branch above
            ' must leave out its own filter.
            cmd &= " WHERE Item_ID = " & itemID
        End If
        If cmd <> "" Then dbs.AddSQL(cmd)
    End Sub
    ''' <summary>
    ''' Same flow as WriteMutation, but for every item matched by ForEachExpr, always counted as a
    ''' Change; no ID is read back, so Item_Version is taken from a subquery instead.
    ''' </summary>
    Friend Sub WriteForEachMutation(dbs As Database.DBScript, ForEachExpr As String, boid As Long)
        Dim boi = ConfigurationInfo.BusinessObjectInfos(boid)
        Dim CachedPropertiesUsed = boi.CachedProperties.Length > 0
        If boi.TrackMutations > 0 Then
            Dim mutationType As DBMutationType
            mutationType = DBMutationType.Change
            Select Case boi.TrackMutations
                Case Else
                    dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID) VALUES (" & ForEachExpr & "," & boid & "," & SessionID & "," & Math.Abs(CInt(CachedPropertiesUsed)) & "," & CByte(mutationType) & "," & User.ID & ")")
            End Select
            If CachedPropertiesUsed Then
                dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & ForEachExpr & ", " & boid & ", " & CByte(mutationType) & ")")
            End If
        End If
        Dim cmd As String
        Select Case boi.TrackMutations
            Case 0, 1
                cmd = "UPDATE tbw2Items SET Item_Mutations = Item_Mutations + 1"
            Case 2
                cmd = "UPDATE tbw2Items SET Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & SessionID & ", Item_Mutations = Item_Mutations + 1"
            Case Else
                ' The correlated subquery picks the highest Mutation_ID recorded for each item,
                ' which includes the rows inserted above when those run first in the script.
                cmd = "UPDATE tbw2Items SET Item_Version = (SELECT MAX(Mutation_ID) FROM tbw2Mutations Mut WHERE Mutation_Item_ID = Item_ID), Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & SessionID & ", Item_Mutations = Item_Mutations + 1"
        End Select
        ' ForEachExpr follows "Item_ID = " directly, so it must form a valid equality comparison
        ' in SQL; every Case assigns cmd, so the guard below always passes.
        cmd &= " WHERE Item_ID = " & ForEachExpr
        If cmd <> "" Then dbs.AddSQL(cmd)
    End Sub

    ''' <summary>
    ''' Queues a lock row keyed by lockGuid, with single quotes doubled for the SQL literal, and
    ''' tagged with the current session's GUID, then queues a LockEvent in the same script.
    ''' </summary>
    Friend Sub LockItem(dbs As Database.DBScript, itemID As Long, boid As Long, lockGuid As String)
        Dim boi = Me.ConfigurationInfo.BusinessObjectInfos(boid)
        dbs.AddSQL("INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid) VALUES ('" & Replace(lockGuid, "'", "''") & "', " & itemID & "," & boid & ",'" & SessionGuid & "')")
        ' The business object's AllowServerEventsLockUnlock setting decides whether the event goes
        ' through PostServerEvent or PostLocalServerEvent; the arguments are identical in both
        ' paths.
        If boi.AllowServerEventsLockUnlock Then
            PostServerEvent(dbs, ServerEventEnum.LockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        Else
            PostLocalServerEvent(dbs, ServerEventEnum.LockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Same as the overload above, but it also stores SurviveSessionClose as 1 or 0 through the
    ''' same Math.Abs(CInt(...)) conversion.
    ''' </summary>
    Friend Sub LockItem(dbs As Database.DBScript, itemID As Long, boid As Long, lockGuid As String, SurviveSessionClose As Boolean)
        Dim boi = Me.ConfigurationInfo.BusinessObjectInfos(boid)
        dbs.AddSQL("INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid, ItemLock_SurviveSessionClose) VALUES ('" & Replace(lockGuid, "'", "''") & "', " & itemID & "," & boid & ",'" & SessionGuid & "'," & Math.Abs(CInt(SurviveSessionClose)) & ")")
        If boi.AllowServerEventsLockUnlock Then
            PostServerEvent(dbs, ServerEventEnum.LockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        Else
            PostLocalServerEvent(dbs, ServerEventEnum.LockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        End If
    End Sub
    ''' <summary>
    ''' Deletes only the lock row for this lockGuid; itemID and boid are used only for the
    ''' UnlockEvent.
    ''' </summary>
    Friend Sub UnlockItem(dbs As Database.DBScript, itemID As Long, boid As Long, lockGuid As String)
        Dim boi = Me.ConfigurationInfo.BusinessObjectInfos(boid)
        dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_InstanceGuid = '" & Replace(lockGuid, "'", "''") & "'")
        If boi.AllowServerEventsLockUnlock Then
            PostServerEvent(dbs, ServerEventEnum.UnlockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        Else
            PostLocalServerEvent(dbs, ServerEventEnum.UnlockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        End If
    End Sub
    ''' <summary>
    ''' Deletes every lock row on the item, whatever its instance GUID or session; boid is not part
    ''' of the delete and only selects how the event is posted.
    ''' </summary>
    Friend Sub UnlockItem(dbs As Database.DBScript, itemID As Long, boid As Long)
        Dim boi = Me.ConfigurationInfo.BusinessObjectInfos(boid)
        dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & itemID)
        If boi.AllowServerEventsLockUnlock Then
            PostServerEvent(dbs, ServerEventEnum.UnlockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        Else
            PostLocalServerEvent(dbs, ServerEventEnum.UnlockEvent, itemID, boi.ID, User.ID, Long.MaxValue, "", "")
        End If
    End Sub

    Public Function CreateDBScript() As Database.DBScript
        Return New Database.DBScript(Me)
    End Function

    ''' <summary>
    ''' Begin-transaction goes in first and commit-on-execute is set, so the statements the caller
    ''' adds afterwards run inside that transaction; the caller still has to call Execute.
    ''' </summary>
    Public Function CreateTransactionalDBScript() As Database.DBScript
        Dim res = CreateDBScript()
        res.AddBeginTransaction()
        res.AddCommitAllTransactionsOnExecute()
        Return res
    End Function

    ''' <summary>
    ''' retrieve the result of that sql command as a table
    ''' </summary>
    Public Function GetTable(ByVal Statement As String) As Tools.Table
        ' TimeCount is set only when logging is on, so elapsed times are measured from entry and
        ' cover every retry.
        Dim TimeCount As Date = Nothing
        If LogGetTables Then TimeCount = Date.Now

        ' Up to three attempts, each with a new script that the Using block disposes of.
        For p_count = 1 To 3
            Using dbs As New Database.DBScript(Me)
                ' The timeout grows with each try; with TimeoutPerTable 10000, TimeoutPerTableTry
                ' 5000 and TimeoutPerTableStatement 2000, the attempts get 12000, 17000 and 22000.
                dbs.Timeout = PortalSettings.TimeoutPerTable + PortalSettings.TimeoutPerTableTry * (p_count - 1) + PortalSettings.TimeoutPerTableStatement
                ' Command timeout is the script timeout minus 2000, at least 5000 and at most
                ' TimeoutPerDBCommand; for a 6000 timeout this gives max(4000, 5000) = 5000.
                dbs.AddCommandTimeout(Math.Min(PortalSettings.TimeoutPerDBCommand, Math.Max(dbs.Timeout - 2000, 5000)))
                Dim query = Statement
                If Statement.IndexOf("/*ISOLATION:STANDARD*/") < 0 Then
                    If PortalSettings.GetTablesAsSnapShot Then
                        dbs.AddIsolationLevel("SNAPSHOT")
                    End If
                Else
                    query = Statement.Replace("/*ISOLATION:STANDARD*/", "")
                End If
                dbs.AddSelect("query", query)
                ' Only a BW2IOException whose message contains "timeout" (in any case) on attempts
                ' 1 and 2 is caught; any other error, or any failure on attempt 3, escapes to the
                ' caller.
                Try
                    Dim TempTable = dbs.Execute.GetTable("query")
                    ' A missing result table is turned into an exception that carries the original
                    ' statement text.
                    If TempTable Is Nothing Then
                        Throw New BW2Exception("Query failed: " & Statement)
                    Else
                        If LogGetTables Then
                            Dim timerNow = Date.Now
                            Trace.LogTiming(Format(timerNow, "HH:mm:ss.ffff") & " GetTable (" & TempTable.RowCount & ") " & Statement, CInt(timerNow.Subtract(TimeCount).TotalMilliseconds))
                        End If
                        Return TempTable
                    End If

                Catch timeoutEx As BW2IOException When p_count < 3 AndAlso timeoutEx.Message.IndexOf("timeout", StringComparison.InvariantCultureIgnoreCase) >= 0
                    Trace.Log("GetTable timeout. Try=" & p_count, Me)
                    ' The pause is random within 0 to 2000 × attempt milliseconds, for example up
                    ' to 4000 ms before the third try.
                    System.Threading.Thread.Sleep(CInt(Rnd() * 2000 * p_count))
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' retrieve the result of those sql commands as tables
    ''' </summary>
    ''' <param name="Statements">An array of sql commands</param>
    ''' <returns>An array of tables, synchronized with the sql commands</returns>
    Public Function GetTables(ByVal ParamArray Statements() As String) As Tools.Table()
        Dim TimeCount As Date = Nothing
        If LogGetTables Then TimeCount = Date.Now

        For rr = 1 To 3
            Using dbs As New Database.DBScript(Me)
                ' The timeout scales with the number of statements; with three statements,
                ' per-statement 2000, base 10000 and per-try 5000, the second attempt gets 6000 +
                ' 10000 + 5000 = 21000.
                dbs.Timeout = Statements.Length * PortalSettings.TimeoutPerTableStatement + PortalSettings.TimeoutPerTable + PortalSettings.TimeoutPerTableTry * (rr - 1)
                ' The copy is what gets isolation-processed and executed, while Statements(i)
                ' keeps the caller's text for the log lines.
                Dim stmts = CType(Statements.Clone(), String())
                ExtractIsolation(dbs, stmts)
                For i = 0 To Statements.GetUpperBound(0)
                    ' Empty statements are not sent, but their slot is still filled from the
                    ' result lookup, and logging reports a Nothing result as "null".
                    If stmts(i) <> "" Then dbs.AddSelect("query_" & i, stmts(i))
                Next
                ' Unlike GetTable, any BW2IOException on attempts 1 and 2 is retried, whether or
                ' not its message mentions a timeout.
                Try
                    Dim DBSRes = dbs.Execute()
                    ' The result array has one slot per input statement, in the same order as the
                    ' "query_" names.
                    Dim result(Statements.GetUpperBound(0)) As Tools.Table

                    Dim timerNow As Date
                    Dim TimeDelta As Integer = -1
                    Dim timeFormat As String = ""
                    Dim NumberFormat As String = ""
                    If LogGetTables Then
                        timerNow = Date.Now
                        TimeDelta = CInt(timerNow.Subtract(TimeCount).TotalMilliseconds)
                        timeFormat = Format(timerNow, "HH:mm:ss.ffff")
                        ' The log tag shows the batch size and the retry; three statements on the
                        ' second try give "GetTables[0/3#2]".
                        If Statements.Length > 1 Then NumberFormat = "/" & Statements.Length Else NumberFormat = ""
                        If rr > 1 Then NumberFormat = NumberFormat & "#" & rr
                    End If

                    For i = 0 To Statements.GetUpperBound(0)
                        result(i) = DBSRes.GetTable("query_" & i)
                        If LogGetTables Then
                            Dim rowCount = ""
                            If result(i) Is Nothing Then rowCount = "null" Else rowCount = CStr(result(i).RowCount)
                            Trace.LogTiming(timeFormat & " GetTables[" & i & NumberFormat & "] (" & rowCount & ") " & Statements(i), TimeDelta)
                            ' The elapsed time is attached only to the first log line, and the
                            ' lines after it get -1, so the batch is not counted more than once.
                            TimeDelta = -1
                        End If
                    Next
                    Return result

                Catch timeoutEx As BW2IOException When rr < 3
                    Trace.Log("GetTable timeout. Try=" & rr, Me)
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * rr))
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' retrieve the result of those sql commands as tables without triggering automatic cache update events
    ''' </summary>
    ''' <param name="Statements">An array of sql commands</param>
    ''' <returns>An array of tables, synchronized with the sql commands</returns>
    Public Function GetTablesNoCacheUpdate(ByVal ParamArray Statements() As String) As Tools.Table()
        Dim TimeCount As Date = Nothing
        If LogGetTables Then TimeCount = Date.Now

        For rr = 1 To 3
            Using dbs As New Database.DBScript(Me)
                dbs.Timeout = Statements.Length * PortalSettings.TimeoutPerTableStatement + PortalSettings.TimeoutPerTable + PortalSettings.TimeoutPerTableTry * (rr - 1)
                ' Turning automatic cache updates off is the only difference from GetTables.
                dbs.AutomaticCacheUpdate = False
                Dim stmts = CType(Statements.Clone(), String())
                ExtractIsolation(dbs, stmts)
                For i = 0 To Statements.GetUpperBound(0)
                    If stmts(i) <> "" Then dbs.AddSelect("query_" & i, stmts(i))
                Next
                Try
                    Dim DBSRes = dbs.Execute()
                    Dim result(Statements.GetUpperBound(0)) As Tools.Table

                    Dim timerNow As Date
                    Dim TimeDelta As Integer = -1
                    Dim timeFormat As String = ""
                    Dim NumberFormat As String = ""
                    If LogGetTables Then
                        timerNow = Date.Now
                        TimeDelta = CInt(timerNow.Subtract(TimeCount).TotalMilliseconds)
                        timeFormat = Format(timerNow, "HH:mm:ss.ffff")
                        If Statements.Length > 1 Then NumberFormat = "/" & Statements.Length Else NumberFormat = ""
                        If rr > 1 Then NumberFormat = NumberFormat & "#" & rr
                    End If

                    For i = 0 To Statements.GetUpperBound(0)
                        result(i) = DBSRes.GetTable("query_" & i)
                        If LogGetTables Then
                            Dim rowCount = ""
                            If result(i) Is Nothing Then rowCount = "null" Else rowCount = CStr(result(i).RowCount)
                            Trace.LogTiming(timeFormat & " GetTables[" & i & NumberFormat & "] (" & rowCount & ") " & Statements(i), TimeDelta)
                            TimeDelta = -1
                        End If
                    Next
                    Return result
                Catch timeoutEx As BW2IOException When rr < 3
                    Trace.Log("GetTable timeout. Try=" & rr, Me)
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * rr))
                End Try
            End Using
        Next
    End Function


    ''' <summary>
    ''' retrieve the result of those sql commands as tables without triggering automatic cache update events
    ''' </summary>
    ''' <param name="Statements">An array of sql commands</param>
    ''' <returns>An array of tables, synchronized with the sql commands</returns>
    Public Function GetTablesNoCacheUpdate(maxTries As Integer, timeout As Integer, ParamArray Statements() As String) As Tools.Table()
        Dim TimeCount As Date = Nothing
        If LogGetTables Then TimeCount = Date.Now

        ' maxTries below 1 skips the loop, and the function returns Nothing without running a
        ' query.
        For rt = 1 To maxTries
            Using dbs As New Database.DBScript(Me)
                ' The timeout is fixed across tries, and the command timeout (timeout minus 2000,
                ' at least 5000) has no TimeoutPerDBCommand cap, unlike the other readers.
                dbs.Timeout = timeout
                dbs.AddCommandTimeout(Math.Max(dbs.Timeout - 2000, 5000))
                dbs.AutomaticCacheUpdate = False
                Dim stmts = CType(Statements.Clone(), String())
                ExtractIsolation(dbs, stmts)
                For i = 0 To Statements.GetUpperBound(0)
                    If stmts(i) <> "" Then dbs.AddSelect("query_" & i, stmts(i))
                Next
                ' Any BW2IOException is retried until the last allowed attempt, which lets it
                ' escape.
                Try
                    Dim DBSRes = dbs.Execute()
                    Dim result(Statements.GetUpperBound(0)) As Tools.Table

                    Dim timerNow As Date
                    Dim TimeDelta As Integer = -1
                    Dim timeFormat As String = ""
                    Dim NumberFormat As String = ""
                    If LogGetTables Then
                        timerNow = Date.Now
                        TimeDelta = CInt(timerNow.Subtract(TimeCount).TotalMilliseconds)
                        timeFormat = Format(timerNow, "HH:mm:ss.ffff")
                        If Statements.Length > 1 Then NumberFormat = "/" & Statements.Length Else NumberFormat = ""
                        If rt > 1 Then NumberFormat = NumberFormat & "#" & rt
                    End If

                    For i = 0 To Statements.GetUpperBound(0)
                        result(i) = DBSRes.GetTable("query_" & i)
                        If LogGetTables Then
                            Dim rowCount = ""
                            If result(i) Is Nothing Then rowCount = "null" Else rowCount = CStr(result(i).RowCount)
                            Trace.LogTiming(timeFormat & " GetTables[" & i & NumberFormat & "] (" & rowCount & ") " & Statements(i), TimeDelta)
                            TimeDelta = -1
                        End If
                    Next
                    Return result
                Catch timeoutEx As BW2IOException When rt < maxTries
                    Trace.Log("GetTable timeout. Try=" & rt, Me)
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * rt))
                End Try
            End Using
        Next
    End Function

    Public Function GetTableNoCacheUpdate(ByVal Statement As String) As Tools.Table
        Dim TimeCount As Date = Nothing
        If LogGetTables Then TimeCount = Date.Now

        'allow repeat if command fail on timeout first time
        For p_count = 1 To 3
            Using dbs As New Database.DBScript(Me)
                ' Works like GetTable but with automatic cache updates off; the timeouts,
                ' isolation marker and timeout-message retry filter are the same.
                dbs.AutomaticCacheUpdate = False
                dbs.Timeout = PortalSettings.TimeoutPerTable + PortalSettings.TimeoutPerTableTry * (p_count - 1) + PortalSettings.TimeoutPerTableStatement
                dbs.AddCommandTimeout(Math.Min(PortalSettings.TimeoutPerDBCommand, Math.Max(dbs.Timeout - 2000, 5000)))
                Dim query = Statement
                If Statement.IndexOf("/*ISOLATION:STANDARD*/") < 0 Then
                    If PortalSettings.GetTablesAsSnapShot Then
                        dbs.AddIsolationLevel("SNAPSHOT")
                    End If
                Else
                    query = Statement.Replace("/*ISOLATION:STANDARD*/", "")
                End If
                dbs.AddSelect("query", query)
                Try
                    Dim res = dbs.Execute.GetTable("query")
                    If res Is Nothing Then
                        Throw New BW2Exception("Query failed: " & Statement)
                    Else
                        If LogGetTables Then
                            Dim timerNow = Date.Now
                            Trace.LogTiming(Format(timerNow, "HH:mm:ss.ffff") & " GetTableNoCacheUpdate (" & res.RowCount & ") " & Statement, CInt(timerNow.Subtract(TimeCount).TotalMilliseconds))
                        End If
                        Return res
                    End If
                Catch timeoutEx As BW2IOException When p_count < 3 AndAlso timeoutEx.Message.IndexOf("timeout", StringComparison.InvariantCultureIgnoreCase) >= 0
                    Trace.Log("GetTable timeout. Try=" & p_count, Me)
                    System.Threading.Thread.Sleep(CInt(Rnd() * 2000 * p_count))
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' Flattens the whole result row by row into one array; 2 rows × 3 columns give 6 values, with
    ''' row 1 column 2 at index 1 × 3 + 2 = 5.
    ''' </summary>
    Public Function GetSQLTableRow(ByVal Statement As String) As Object()
        ' A blank or whitespace-only statement is rejected before any script is built.
        If Statement.Trim = "" Then Throw New Exception("statement is empty !")
        Dim TimeCount As Date = Nothing
        If LogGetTables Then TimeCount = Date.Now

        'allow repeat if command fail on timeout first time
        For p_count = 1 To 3
            Using dbs = CreateDBScript()
                dbs.AutomaticCacheUpdate = False
                ' Uses the GetValue timeout settings and adds no command timeout; as elsewhere,
                ' the budget grows with each attempt.
                dbs.Timeout = PortalSettings.TimeoutPerGetValue + (p_count - 1) * PortalSettings.TimeoutPerGetValueTry + PortalSettings.TimeoutPerGetValueStatement
                Dim query = Statement
                If Statement.IndexOf("/*ISOLATION:STANDARD*/") < 0 Then
                    If PortalSettings.GetTablesAsSnapShot Then
                        dbs.AddIsolationLevel("SNAPSHOT")
                    End If
                Else
                    query = Statement.Replace("/*ISOLATION:STANDARD*/", "")
                End If
                dbs.AddSelect("query", query)
                ' Any BW2IOException on attempts 1 and 2 is retried after a random pause, without
                ' the trace log the other readers write.
                Try
                    Dim tmpTable = dbs.Execute.GetTable("query")
                    ' A missing table returns Nothing rather than throwing, unlike GetTable.
                    If tmpTable Is Nothing Then Return Nothing
                    ' With zero rows the upper bound is -1, which gives an empty array rather than
                    ' Nothing.
                    Dim result(tmpTable.RowCount * tmpTable.Columns.Count - 1) As Object
                    For r = 0 To tmpTable.RowCount - 1
                        For c = 0 To tmpTable.Columns.Count - 1
                            result(r * tmpTable.Columns.Count + c) = tmpTable.GetValue(r, c)
                        Next
                    Next
                    If LogGetTables Then
                        Dim timerNow = Date.Now
                        Trace.LogTiming(Format(timerNow, "HH:mm:ss.ffff") & " GetSQLTableRow (" & result.Length & ") " & Statement, CInt(timerNow.Subtract(TimeCount).TotalMilliseconds))
                    End If
                    Return result
                Catch timeoutEx As BW2IOException When p_count < 3
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * p_count))
                End Try
            End Using
        Next

    End Function

End Class
