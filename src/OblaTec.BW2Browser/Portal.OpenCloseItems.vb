Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.SystemSolution
Partial Public Class Portal
    Implements IDisposable

    ''' <summary>
    ''' Returns the first value of one statement. Each of up to three attempts uses a new DBScript.
    ''' A BW2IOException on attempts 1 and 2 is caught and followed by a sleep. On attempt 3 the
    ''' exception filter is False, so the exception reaches the caller.
    ''' </summary>
    Public Function GetSQLValue(Statement As String) As Object
        ' Whitespace-only statements are rejected before any database work. A Nothing statement
        ' fails on Trim instead.
        If Statement.Trim = "" Then Throw New Exception("statement is empty !")
        Dim TableDateTime As Date
        ' The start time is taken once, before all retries, so the logged duration includes failed
        ' attempts and their sleeps.
        If LogGetTables Then TableDateTime = Date.Now
        For i = 1 To 3
            Using dbs As DBScript = CreateDBScript()
                ' The timeout grows per retry. Example: with TimeoutPerGetValue 30,
                ' TimeoutPerGetValueTry 10 and TimeoutPerGetValueStatement 5, the attempts get 35,
                ' 45 and 55.
                dbs.Timeout = PortalSettings.TimeoutPerGetValue + (i - 1) * PortalSettings.TimeoutPerGetValueTry + PortalSettings.TimeoutPerGetValueStatement
                dbs.AutomaticCacheUpdate = False
                Dim query = Statement
                ' Without the marker, the statement runs under SNAPSHOT when GetTablesAsSnapShot
                ' is set. With it, only the local query has the marker stripped and no isolation
                ' level is added, so every retry decides the same way from the unchanged
                ' Statement.
                If Statement.IndexOf("/*ISOLATION:STANDARD*/") < 0 Then

                    If PortalSettings.GetTablesAsSnapShot Then
                        dbs.AddIsolationLevel("SNAPSHOT")
                    End If
                Else

                    query = Statement.Replace("/*ISOLATION:STANDARD*/", "")
                End If
                dbs.AddSelectFirstOf("query", query)
                Try
                    Dim value = dbs.Execute().GetValue("query")
                    If LogGetTables Then
                        Dim TableDateTime2 = Date.Now
                        Dim valueString As String
                        Try
                            ' Byte arrays are logged by type name only. Other values go through
                            ' CType to String, and a failed conversion logs the exception message
                            ' instead of failing the read.
                            If TypeOf (value) Is Byte() Then
                                valueString = "Byte()"
                            ElseIf value Is Nothing Then
                                valueString = "NULL"
                            Else
                                valueString = CType(value, String)
                            End If
                        Catch ex As Exception
                            valueString = "(" & ex.Message & ")"
                        End Try
                        ' The log entry holds the completion clock time and the milliseconds
                        ' elapsed since the first attempt began.
                        Trace.LogTiming(Format(TableDateTime2, "HH:mm:ss.ffff") & " GetSQLValue (" & valueString & ") " & Statement, TableDateTime2.Subtract(TableDateTime).TotalMilliseconds)
                    End If
                    Return value
                Catch ex As BW2Global.BW2IOException When i < 3
                    ' Sleeps a random 0 to 2000*i milliseconds, so up to 2 s after the first
                    ' failure and up to 4 s after the second.
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * i))
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' Same retry and logging scheme as GetSQLValue, but all statements go into one DBScript as
    ''' query_0, query_1 and so on. The result array is indexed like Statements.
    ''' </summary>
    Public Function GetSQLValues(ParamArray Statements As String()) As Object()
        If Statements.Length = 0 Then Throw New Exception("no statements available !")
        Dim TableDateTime As Date
        If LogGetTables Then TableDateTime = Date.Now
        For i = 1 To 3
            Using dbs As DBScript = CreateDBScript()
                ' The per-statement part is multiplied by the statement count. Example: three
                ' statements add 3 × TimeoutPerGetValueStatement to every attempt.
                dbs.Timeout = PortalSettings.TimeoutPerGetValue + (i - 1) * PortalSettings.TimeoutPerGetValueTry + Statements.Length * PortalSettings.TimeoutPerGetValueStatement
                dbs.AutomaticCacheUpdate = False
                ' ExtractIsolation rewrites the array it receives, so it gets a copy. The original
                ' statements then keep their markers for the next attempt and for the log.
                Dim stmts = CType(Statements.Clone(), String())
                ExtractIsolation(dbs, stmts)
                For j = 0 To stmts.GetUpperBound(0)
                    dbs.AddSelectFirstOf("query_" & j, stmts(j))
                Next
                Try
                    Dim rs As ResultSet = dbs.Execute()
                    ' Statements and stmts have the same length, so query_j always maps to
                    ' result(j).
                    Dim result(Statements.GetUpperBound(0)) As Object
                    For j = 0 To result.GetUpperBound(0)
                        result(j) = rs.GetValue("query_" & j)
                    Next
                    If LogGetTables Then
                        Dim TableDateTime2 = Date.Now
                        Dim valueString = ""

                        Try
                            For j = 0 To result.GetUpperBound(0)
                                ' Each value is formatted in its own Try. A value that cannot be
                                ' converted to String adds nothing after its separator, and the
                                ' other values still appear.
                                Try
                                    If j > 0 Then valueString &= ", "
                                    If result(j) Is Nothing Then
                                        valueString &= "NULL"
                                    Else
                                        If TypeOf result(j) Is Guid Then
                                            valueString &= CType(result(j), Guid).ToString
                                        Else
                                            valueString &= CType(result(j), String)
                                        End If
                                    End If
                                Catch
                                End Try
                            Next
                        Catch ex As Exception
                            valueString = "(" & ex.Message & ")"
                        End Try
                        ' The original statements, markers included, are joined with CRLF for the
                        ' log entry.
                        Trace.LogTiming(Format(TableDateTime2, "HH:mm:ss.ffff") & " GetSQLValues (" & valueString & ") " & Join(Statements, vbCrLf), TableDateTime2.Subtract(TableDateTime).TotalMilliseconds)
                    End If
                    Return result
                Catch ex As BW2Global.BW2IOException When i < 3
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * i))
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' Reads several tables in one DBScript with a caller-chosen number of tries and a fixed
    ''' timeout, not the PortalSettings-derived timeouts of the other readers. Empty statements get
    ''' no AddSelect, so their result slot is read by a name that was never added.
    ''' </summary>
    Public Function GetTablesNoCacheUpdateSnapshot(maxTries As Integer, timeout As Integer, ParamArray Statements As String()) As Table()
        Dim TableDateTime As Date
        If LogGetTables Then TableDateTime = Date.Now
        For i = 1 To maxTries
            Using dbs As New DBScript(Me)
                dbs.Timeout = timeout
                dbs.AutomaticCacheUpdate = False
                Dim stmts = CType(Statements.Clone(), String())
                ExtractIsolation(dbs, stmts)
                For j = 0 To stmts.GetUpperBound(0)
                    If stmts(j) <> "" Then dbs.AddSelect("query_" & j, stmts(j))
                Next
                Try
                    Dim rs As ResultSet = dbs.Execute()
                    Dim result(Statements.GetUpperBound(0)) As Table
                    Dim offset As Long
                    Dim logTime As String, logInfo As String
                    If LogGetTables Then
                        Dim TableDateTime2 = Date.Now
                        ' Only the first log line of a batch gets the elapsed time. After it,
                        ' offset is set to -1 for the remaining lines of the same batch.
                        offset = TableDateTime2.Subtract(TableDateTime).TotalMilliseconds
                        logTime = Format(TableDateTime2, "HH:mm:ss.ffff")
                        ' logInfo adds the batch size and, on a retry, the attempt number.
                        ' Example: the second of three statements on the second attempt logs as
                        ' GetTables[1/3#2].
                        If Statements.Length > 1 Then logInfo = "/" & Statements.Length Else logInfo = ""
                        If i > 1 Then logInfo &= "#" & i
                    End If
                    For j = 0 To Statements.GetUpperBound(0)
                        result(j) = rs.GetTable("query_" & j)
                        If LogGetTables Then
                            Dim s = ""
                            If result(j) Is Nothing Then
                                s = "null"
                            Else
                                ' RowCount is converted implicitly to the string logged in the
                                ' parentheses.
                                s = result(j).RowCount
                            End If
                            Trace.LogTiming(logTime & " GetTables[" & j & logInfo & "] (" & s & ") " & Statements(j), offset)
                            offset = -1
                        End If
                    Next
                    Return result
                Catch ex As BW2Global.BW2IOException When i < maxTries
                    Trace.Log("GetTable timeout. Try=" & i, Me)
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * i))
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' Strips the standard-isolation marker from each statement. It adds SNAPSHOT to dbs only when
    ''' the setting is on, at least one statement lacks the marker and no statement carried it, and
    ''' returns whether it added it. Example: with the setting on, statements A and B+marker lead to
    ''' B being stripped, no isolation level and False. A and B unmarked lead to SNAPSHOT and True.
    ''' An empty array returns False.
    ''' </summary>
    Private Function ExtractIsolation(dbs As DBScript, ByRef Statements() As String) As Boolean
        Dim GetTablesAsSnapShot = PortalSettings.GetTablesAsSnapShot
        Dim nondefaultSnapshotFound = False
        For i = 0 To Statements.GetUpperBound(0)
            If Statements(i).IndexOf("/*ISOLATION:STANDARD*/") < 0 Then
                nondefaultSnapshotFound = True
            Else
                ' Elements are rewritten in the caller's array, so callers pass a copy and keep
                ' the marker for a retry.
                Statements(i) = Statements(i).Replace("/*ISOLATION:STANDARD*/", "")
                GetTablesAsSnapShot = False
            End If
        Next
        If GetTablesAsSnapShot AndAlso nondefaultSnapshotFound Then
            dbs.AddIsolationLevel("SNAPSHOT")
        Else
            GetTablesAsSnapShot = False
        End If
        Return GetTablesAsSnapShot
    End Function

    ''' <summary>
    ''' Creates an email item under Parent, or through m_App when no parent is given, and fills in
    ''' its recipient. Returns Nothing when no email business object GUID is set, and also after
    ''' tracing an exception from creation or from the property assignment.
    ''' </summary>
    Public Function CreateEmail(EmailTo As String, Optional Parent As BusinessItem = Nothing) As BusinessItem
        Try
            If m_EmailBusinessObjectGUID = "" Then Return Nothing
            Dim item As BusinessItem
            If Parent Is Nothing Then
                item = m_App.CreateItem(m_EmailBusinessObjectGUID, False)
            Else
                item = Parent.CreateItem(m_EmailBusinessObjectGUID, False)
            End If
            item.Properties("BusinessWideWeb_Email_Required_ToEmail").Value = EmailTo
            Return item
        Catch ex As Exception
            Trace.BW2Trace(ex, Me)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates an item of a fixed business object GUID under Parent or through m_App and sets
    ''' Activity_To. If that throws, the exception is traced and the caller receives Nothing.
    ''' </summary>
    Public Function CreateSms(smsTo As String, Optional Parent As BusinessItem = Nothing) As BusinessItem
        Try
            Dim item As BusinessItem
            If Parent Is Nothing Then
                item = m_App.CreateItem("fd529cc4-4fe7-46d9-9ca0-84e4cac94d4d", False)
            Else
                item = Parent.CreateItem("fd529cc4-4fe7-46d9-9ca0-84e4cac94d4d", False)
            End If
            item.Properties("Activity_To").Value = smsTo
            Return item
        Catch ex As Exception
            Trace.BW2Trace(ex, Me)
        End Try
    End Function
    ''' <summary>
    ''' This overload creates the same kind of item through CreateItem and shows it instead of
    ''' returning it. Exceptions here are not caught.
    ''' </summary>
    Public Sub CreateSms(smsTo As String)
        Dim item = CreateItem("fd529cc4-4fe7-46d9-9ca0-84e4cac94d4d", False)
        item.Properties("Activity_To").Value = smsTo
        item.Show()
    End Sub
    Public Function ActiveSmsConnectorExists() As Boolean
        ' Reads the boolean registry entry stored under a fixed GUID key.
        Return RegistryEntryBoolean("d61fba26-76a8-490b-81d4-63fcf79b90e4")
    End Function

#Region "Item factory functions"
    Public Function CreateItem(BOGUID As String, Optional SuppressSubrequests As Boolean = False) As BusinessItem
        Return Application.CreateItem(BOGUID, SuppressSubrequests)
    End Function
    Public Function CreateTypedItem(Of T As BusinessItem)(BOGUID As String, Optional SuppressSubrequests As Boolean = False) As T
        Return Application.CreateTypedItem(Of T)(BOGUID, SuppressSubrequests)
    End Function

    ''' <summary>
    ''' Creates an item with a caller-chosen item GUID. The numeric business object ID is resolved
    ''' through ConfigurationInfo, and StartItem.CreateItem receives it with its other arguments
    ''' fixed.
    ''' </summary>
    Public Function CreateItem(BOGUID As String, ItemGuid As String, Optional SuppressSubrequests As Boolean = False) As BusinessItem
        Dim boid As Long = ConfigurationInfo.BusinessObjectInfos(BOGUID).ID
        Return Application.StartItem.CreateItem(boid, Nothing, False, Nothing, Nothing, SuppressSubrequests, ItemGuid, Nothing)
    End Function

    Public Function CreateProgressItem() As ProgressItem
        ' CType throws InvalidCastException if the created item is not a ProgressItem.
        Return CType(CreateItem("0b42ac6a-8277-4ea3-ab0e-5b06f3e67bfa", False), ProgressItem)
    End Function
#End Region

#Region "Open or close items"
    ''' <summary>
    ''' Only reorders the arguments so the parent item comes first for callers.
    ''' </summary>
    Public Function OpenItems(parentItem As BusinessItem, ByVal IDs() As Long, ByVal BOIDs() As Long, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal,
                            Optional ByVal pi As IProgressBarProvider = Nothing) As BusinessItem()
        Return OpenItems(IDs, BOIDs, OpenStyle, pi, parentItem)
    End Function

    'Optimized OpenItems function: 'IDs' needs not to be presorted nor presusmmed in the BOIDs-Order.
    Public Function OpenItems(ByVal IDs() As Long, ByVal BOIDs() As Long, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal,
                            Optional ByVal pi As IProgressBarProvider = Nothing,
                            Optional parentItem As BusinessItem = Nothing
                            ) As BusinessItem()

        If pi IsNot Nothing Then
            pi.ProgressBarPercent = 0
            pi.ProgressBarText = m_App.m_StartItem.GetCaptionByKey("Preparing...")
        End If
        ' IDs and BOIDs are parallel arrays of equal length. posBys remembers each ID's original
        ' index so results return in the caller's order after sorting. A duplicate ID keeps only
        ' its last index, so only that slot is filled.
        Dim posBys As New Hashtable          'Stores the original positions of the BO-Sorted IDs
        For i As Integer = 0 To BOIDs.GetUpperBound(0)
            posBys(IDs(i)) = i
        Next
        ' Array.Sort reorders IDs together with BOIDs so each business object's IDs sit together.
        ' The arrays are references, so the caller's arrays end up sorted too.
        Array.Sort(BOIDs, IDs)       'IDs are now completely sorted in the BOIDs-Order
        Dim boPositions As New Hashtable    'Hashtable of BOID->position in BOIDs
        Dim lastBoid As Long = 0
        For i As Integer = 0 To BOIDs.GetUpperBound(0)
            ' Gives each distinct BOID a consecutive group index in sorted order. Example: BOIDs
            ' 7,3,7 sort to 3,7,7, giving 3→0 and 7→1.
            If lastBoid <> BOIDs(i) AndAlso Not boPositions.ContainsKey(BOIDs(i)) Then
                boPositions(BOIDs(i)) = boPositions.Count       'Because of the sorting no BOID can equal to a previous one
            End If
            lastBoid = BOIDs(i)
        Next
        Dim sbs(boPositions.Count - 1) As Text.StringBuilder            'For each BO the IDs between Brackets
        Dim infos(boPositions.Count - 1) As BusinessObjectInfo      'BOInfo's for each BO
        For i As Integer = 0 To boPositions.Count - 1
            sbs(i) = New Text.StringBuilder
        Next
        Dim doLock = False
        ' Hashtable order does not matter because each entry writes its own index. Locking is
        ' needed when the style is Normal and any group uses pessimistic locking.
        For Each dict As DictionaryEntry In boPositions
            infos(dict.Value) = Me.ConfigurationInfo.BusinessObjectInfos(CLng(dict.Key))
            If OpenStyle = BusinessItem.OpenStyle.Normal AndAlso infos(dict.Value).LockMethod = BusinessObjectInfo.ItemLockMethod.Pessimistic Then
                doLock = True
            End If
        Next
        ' Each group's StringBuilder gets a comma-separated ID list for the IN clause, e.g.
        ' "12,40".
        For i As Integer = 0 To IDs.GetUpperBound(0)
            Dim p = CInt(boPositions(BOIDs(i)))
            If sbs(p).Length > 0 Then sbs(p).Append(",")
            sbs(p).Append(IDs(i))
        Next
        ' Locks are taken in their own transaction, committed before any data is loaded. A
        ' PelriVexException from that script is rethrown as BW2SecurityException, which aborts the
        ' call before any item is opened.
        If OpenStyle = BusinessItem.OpenStyle.OpenForWrite OrElse doLock Then
            If pi IsNot Nothing Then pi.ProgressBarText = m_App.m_StartItem.GetCaptionByKey("Locking items...")
            Using dbs_lock As DBScript = CreateDBScript()
                dbs_lock.AddBeginTransaction()
                dbs_lock.AddCommitAllTransactionsOnExecute()

                lastBoid = 0
                For i As Integer = 0 To IDs.GetUpperBound(0)
                    dbs_lock.AddLockItem(IDs(i), BOIDs(i))
                Next

                Try
                    dbs_lock.Execute()
                Catch ex As BW2Global.PelriVexException
                    Throw New BW2Global.BW2SecurityException("Some items are locked")
                End Try

                If pi IsNot Nothing Then pi.ProgressBarPercent = 10
            End Using
        End If
        Dim rs As ResultSet
        Using dbs_open As DBScript = CreateDBScript()
            dbs_open.AddBeginTransaction()
            dbs_open.AddCommitAllTransactionsOnExecute()
            For i As Integer = 0 To infos.GetUpperBound(0)
                ' For each group, one SELECT joins tbw2Items to every table listed in the business
                ' object info (semicolon-separated, lowercased), each on that table's ID column.
                ' Example: Tables "A;B" yields tbw2Items LEFT OUTER JOIN a ON Item_ID=<a ID
                ' column> LEFT OUTER JOIN b ON Item_ID=<b ID column>, restricted to IN (12,40).
                Dim tables = Split(infos(i).Tables.ToLower(Globalization.CultureInfo.InvariantCulture), ";")
                Dim s = "SELECT * FROM tbw2Items"
                For tn As Integer = 0 To tables.GetUpperBound(0)
                    s &= " LEFT OUTER JOIN " & tables(tn) & " ON Item_ID=" & ConfigurationInfo.GetTableInfo(tables(tn)).IDColumn
                Next
                s &= " WHERE Item_ID IN (" & sbs(i).ToString & ")"
                dbs_open.AddSelect("?query_" & i, s)
                Try
                    ' Before execution, each ID of the group gets OnOpenItemInternal hooks: a
                    ' reflected call on the item type, the item-extender shared method and a
                    ' global event. All of them receive dbs_open and can add commands to the same
                    ' script. Failures of the reflected call and of the event are swallowed. An
                    ' extender failure reaches the outer Catch and skips the rest of that group's
                    ' hooks. Groups without an object type get no hooks.
                    Dim tt As Type = Application.BusinessItems().GetObjectType(infos(i).ID)
                    If Not tt Is Nothing Then
                        Dim args() As Object = New Object() {0L, infos(i), dbs_open}
                        For j As Integer = 0 To IDs.GetUpperBound(0)
                            If BOIDs(j) = infos(i).ID Then
                                args(0) = IDs(j)
                                Try
                                    Dim ri As ReflectionInfo = New ReflectionInfo(tt, Me, "OnOpenItemInternal", args)
                                    ri.CallRecursive()
                                Catch : End Try
                                BusinessItem.InvokeItemExtenderSharedMethod(infos(i), "OnOpenItemInternal", New Object() {IDs(j), infos(i), dbs_open})

                                Try
                                    Dim e As New BW2GlobalEvent("OnOpenItemInternal", Me)
                                    e("ItemID") = IDs(j)
                                    e("BusinessObjectInfo") = infos(i)
                                    e("DBScript") = dbs_open
                                    e.Raise()
                                Catch : End Try
                            End If
                        Next
                    End If
                Catch : End Try
            Next
            If pi IsNot Nothing Then pi.ProgressBarText = m_App.m_StartItem.GetCaptionByKey("Requesting data...")
            ' All group queries, plus whatever the hooks added, run in one committed transaction,
            ' and the results are read back by their "?query_i" names.
            rs = dbs_open.Execute()
        End Using
        Dim tables_all(infos.GetUpperBound(0)) As Table
        For i As Integer = 0 To infos.GetUpperBound(0)
            tables_all(i) = rs.GetTable("?query_" & i)
        Next
        If pi IsNot Nothing Then
            pi.ProgressBarPercent = 40
            pi.ProgressBarText = m_App.m_StartItem.GetCaptionByKey("Processing...")
        End If
        ' The row total drives the 40–70 % progress range. Example: with 20 rows, each processed
        ' row adds 1.5 %.
        Dim total_rows As Integer = 0
        For i As Integer = 0 To tables_all.GetUpperBound(0)
            total_rows += tables_all(i).RowCount
        Next
        Dim result(IDs.GetUpperBound(0)) As BusinessItem
        Dim someItemsLocked = False
        'Open all Business items
        Using dbs_unlock As DBScript = CreateTransactionalDBScript()
            Dim itemCount = 0
            For i As Integer = 0 To infos.GetUpperBound(0)
                Dim businessObjectInfo As BusinessObjectInfo = infos(i)
                Dim table As Table = tables_all(i)
                ' Items are built from returned rows, so an ID with no row leaves Nothing in its
                ' result slot.
                For j As Integer = 0 To table.RowCount - 1
                    Dim ID As Long = CLng(table.GetValue(j, "Item_ID"))
                    Try
                        If parentItem IsNot Nothing Then
                            ' Items open under parentItem when one is given, else under the start
                            ' item. The last argument is True whenever locks were taken above.
                            result(posBys(ID)) = parentItem.OpenItemInternalMulti(businessObjectInfo, ID, table, OpenStyle, Nothing, True, If(OpenStyle = BusinessItem.OpenStyle.OpenForWrite, True, doLock))
                        Else
                            result(posBys(ID)) = m_App.m_StartItem.OpenItemInternalMulti(businessObjectInfo, ID, table, OpenStyle, Nothing, True, If(OpenStyle = BusinessItem.OpenStyle.OpenForWrite, True, doLock))
                        End If
                        result(posBys(ID)).RaiseOnAfterOpen(rs)
                    Catch ex As BW2Global.BW2SecurityException
                        If OpenStyle = BusinessItem.OpenStyle.OpenForWrite OrElse doLock Then
                            someItemsLocked = True
                            dbs_unlock.AddUnlockItem(ID, businessObjectInfo.ID)
                        End If

                    End Try
                    If pi IsNot Nothing Then
                        itemCount += 1
                        pi.ProgressBarPercent = 40 + 30 * itemCount / total_rows
                    End If
                Next
            Next
            If pi IsNot Nothing Then pi.ProgressBarText = ""
            If someItemsLocked Then
                dbs_unlock.Execute()
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' All items add their commands to one transactional script, which executes once after every
    ''' item has been handled.
    ''' </summary>
    Public Sub SaveAndCloseItems(items() As BusinessItem, Optional pi As IProgressBarProvider = Nothing)
        Using dbs As DBScript = CreateTransactionalDBScript()
            SaveAndCloseItems(items, dbs, pi)
            dbs.Execute()
        End Using

    End Sub

    Public Sub SaveAndCloseItems(items() As BusinessItem, dbs As DBScript, Optional pi As IProgressBarProvider = Nothing)

        Dim itemIDs(items.GetUpperBound(0)) As Long
        Dim businessObjectInfos(items.GetUpperBound(0)) As BusinessObjectInfo
        For i As Integer = 0 To items.GetUpperBound(0)
            If items(i) IsNot Nothing Then
                itemIDs(i) = items(i).ID
                businessObjectInfos(i) = items(i).BusinessObject
            Else
                itemIDs(i) = 0
            End If
        Next
        Try
            ' Each saved item is set to Nothing in the caller's array. After a failure, the array
            ' holds only the items not yet saved.
            For i As Integer = 0 To items.GetUpperBound(0)
                ' Progress moves from 80 % toward 90 %. Example: the third of four items (i = 2)
                ' sets 80 + 10·2/4 = 85 %.
                If pi IsNot Nothing Then pi.ProgressBarPercent = 80 + 10 * i / items.Length
                If items(i) IsNot Nothing Then
                    items(i).SaveAndCloseToDBScript(dbs, False)
                    items(i) = Nothing
                End If
            Next

        Catch ex As Exception
            ' On failure, the remaining items are closed in a separate committed script and any
            ' error there is swallowed. Throw then rethrows the original exception with its stack
            ' trace, and dbs is left with the commands already added.
            Try
                Using dbs_err As DBScript = CreateDBScript()
                    dbs_err.AddBeginTransaction()
                    dbs_err.AddCommitAllTransactionsOnExecute()
                    CloseItems(items, dbs_err, pi)
                    dbs_err.Execute()
                End Using
            Catch : End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Executes only if CloseItems added something, which means at least one entry was not Nothing.
    ''' </summary>
    Public Sub CloseItems(items() As BusinessItem, Optional pi As IProgressBarProvider = Nothing)
        Using dbs As DBScript = CreateTransactionalDBScript()
            If CloseItems(items, dbs, pi) Then dbs.Execute()
        End Using
    End Sub

    ''' <summary>
    ''' Adds close commands for each non-Nothing item to dbs, clears its array slot and returns True
    ''' if any item was handled. An empty or all-Nothing array returns False and adds nothing.
    ''' </summary>
    Public Function CloseItems(items() As BusinessItem, dbs As DBScript, Optional pi As IProgressBarProvider = Nothing) As Boolean
        Dim result = False
        For i As Integer = 0 To items.GetUpperBound(0)
            If pi IsNot Nothing Then pi.ProgressBarPercent = 80 + 10 * i / items.Length
            If items(i) IsNot Nothing Then
                result = True
                items(i).CloseToDBScript(dbs)
                items(i) = Nothing
            End If
        Next
        Return result
    End Function

    Public Function OpenTypedItem(Of T As BusinessItem)(ByVal ID As Long, ByVal BOID As Long, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal) As T
        ' The business object info is looked up by BOID, and the open is passed on to Application.
        Return Application.OpenTypedItem(Of T)(ID, OpenStyle, ConfigurationInfo.BusinessObjectInfos(BOID))
    End Function

    Public Function OpenTypedItem(Of T As BusinessItem)(uniqueId As Nortavex.ObjectModel.ItemUniqueId, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal) As T
        ' An empty ItemUniqueId is rejected. Otherwise a non-zero numeric id is used directly, or
        ' else the GUID is turned into an ID by GetItemIDbyGUID. boid selects the business object
        ' info in both cases.
        If uniqueId.IsEmpty Then
            Throw New ArgumentException("Cannot open an item by an empty uniqueId")
        End If
        If uniqueId.id <> 0 Then
            Return Application.OpenTypedItem(Of T)(uniqueId.id, OpenStyle, ConfigurationInfo.BusinessObjectInfos(uniqueId.boid))
        End If
        Return Application.OpenTypedItem(Of T)(GetItemIDbyGUID(uniqueId.guid), OpenStyle, ConfigurationInfo.BusinessObjectInfos(uniqueId.boid))
    End Function

#End Region

End Class
