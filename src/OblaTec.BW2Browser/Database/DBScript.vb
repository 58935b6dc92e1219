' Builds a batch of database commands on the client and sends them to the server as one binary
' message, returning the server's ResultSet. Each Add method wraps SQL text, a select, a procedure
' call or a control marker (IF, BEGIN, M and others) in a Command object and appends it to an
' ordered history through AddCommand. While commands are added, the class tracks open IF blocks,
' nested transaction counts, marks used to label server errors, queued server events whose item
' ids are known only after the server answers, and items whose locks must be released. Execute and
' ExecuteAsync close pending transactions, add cache, log and statistics commands, serialize the
' history and send it. They then resolve pending event ids, raise the events locally, clear the
' history and fire Executed. With ExecuteOnServer set, full blocks are forwarded ahead of time and
' stored on the server, and a final ExecDBS command asks the server to run them.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.Diagnostics
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Database
    Public Class DBScript
        Implements IDisposable
#Region " Script history recording "

        ''' <summary>
        ''' Raised at the end of HandleResponseFromServer, after the history and event lists have
        ''' been reset, with the ResultSet just received; any exception thrown by a handler is
        ''' caught and discarded, so a failing handler cannot make Execute fail.
        ''' </summary>
        Public Event Executed(ByVal dbs As DBScript, ByVal rs As ResultSet)

        Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti
        Private m_SuppressServerEvents As Boolean       ' se true, Viene sospeso il tracciamento dei server events
        Private m_SuppressLocks As Boolean              ' se true indica che il dbscript non prevede token di lock. Il server non deve gestire timeout
        Private m_SuppressFTNotifications As Boolean    ' se true, vengono sospese le notifiche di full text
        Private m_CompressReponse As Boolean            ' se true richiede al server che la risposta sia compressa prima di essere trasmessa al browser
        ''' <summary>
        ''' The lookup table on the next line maps a placeholder key such as
        ''' [{ResultSet.table.column}] to a list of integer indexes into this list;
        ''' HandleResponseFromServer uses those indexes to write the resolved item id into each
        ''' event, so AddScript must shift the indexes when it appends another script's events.
        ''' </summary>
        Friend m_ServerEvents As New ArrayList          ' posizione della azione con relative server events. Per le cancellazioni eseguite sul server è lo stesso server ad inserire
        ' i rispettivi server events
        Friend m_ServerEventsIDsToResolve As New Hashtable
        ''' <summary>
        ''' Once true, AddCommand may forward finished blocks to the server before Execute; the
        ''' ExecuteOnServer setter refuses to switch it back to false.
        ''' </summary>
        Private m_ExecOnServer As Boolean = False
        Private m_IgnoreResults As Boolean = False     ' se true i risultati delle query non vengono processate e non sono quindi disponibile per la post elaborazoine
        ''' <summary>
        ''' Groups every block forwarded by this script under one guid; Forward creates it on first
        ''' use, AddExecuteFromDB names it in the final ExecDBS command, and a successful request
        ''' clears it.
        ''' </summary>
        Private m_ExecOnServerGuid As String = ""
        ''' <summary>
        ''' Number of commands in the history at which MustForward asks for a block to be forwarded;
        ''' exposed through BlockSize.
        ''' </summary>
        Private m_ExecOnServerBlockSize As Integer = 10000
        Private m_portal As Portal
        ''' <summary>
        ''' Cache version taken from the portal at construction and again after each successful
        ''' execution; it is sent with the request, and CacheUpdate selects only cache updates newer
        ''' than it. The value -1 turns that select off.
        ''' </summary>
        Private maxCacheVersion As Long = -1
        ''' <summary>
        ''' Exposed as Executable; only the Friend constructor can create a script with this set to
        ''' False.
        ''' </summary>
        Private isExecutable As Boolean

        ''' <summary>
        ''' Reads the portal from the item, so item and item.Portal must not be Nothing; the cache
        ''' version is captured now, not at execution.
        ''' </summary>
        Friend Sub New(item As BusinessItem, Optional ByVal executable As Boolean = True)
            MyBase.New()
            Me.m_portal = item.Portal
            isExecutable = executable
            maxCacheVersion = item.Portal.Cache.MaxVersion
        End Sub

        ''' <summary>
        ''' Public construction always yields an executable script bound to the given portal.
        ''' </summary>
        Public Sub New(portal As Portal)
            MyBase.New()
            isExecutable = True
            Me.m_portal = portal
            maxCacheVersion = portal.Cache.MaxVersion
        End Sub

        ''' <summary>
        ''' Restituisce il riferimento al portale.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Portal() As Portal
            Get
                Return Me.m_portal
            End Get
        End Property

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' disposedValue makes repeated calls do nothing; it is set even when disposing is
            ' False, in which case no managed state is touched.
            If Not Me.disposedValue Then
                If disposing Then
                    ' With On Error Resume Next a failure in one clearing step moves on to the
                    ' next, so the lock release and the reset of the portal reference still
                    ' happen.
                    On Error Resume Next
                    openTransactions.Clear()
                    openTransactions = Nothing
                    Me.m_ServerEvents.Clear()
                    Me.m_ServerEvents = Nothing
                    Me.m_ServerEventsIDsToResolve.Clear()
                    Me.m_ServerEventsIDsToResolve = Nothing
                    Me.scriptHistory.Clear()
                    Me.scriptHistory = Nothing
                    Me.conditions.Clear()
                    Me.conditions = Nothing
                    ' Must run before m_portal is set to Nothing, because UnlockClosedItems builds
                    ' and sends its own request through the portal when registered closed items
                    ' remain.
                    UnlockClosedItems()
                    Me.m_portal = Nothing
                    ' m_items is created only when an item is first stored, so it may still be
                    ' Nothing here.
                    If (Not Me.m_items Is Nothing) Then
                        Me.m_items.Clear()
                        Me.m_items = Nothing
                    End If

                End If
            End If
            Me.disposedValue = True
        End Sub
#Region " IDisposable "
#Region " IDisposable Support "
        ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region

        ''' <summary>
        ''' Passed unchanged as ScriptTimeout of the request message built in RequestToServer,
        ''' RequestToServerAsync and UnlockClosedItems; the default is 30000, and Forward's helper
        ''' script adds 300000 to it.
        ''' </summary>
        Public Property Timeout() As Integer
            Get
                Return Me.m_timeout
            End Get

            Set(ByVal value As Integer)
                Me.m_timeout = value
            End Set
        End Property
#Region " Marks "
        ''' <summary>
        ''' Holds the caller's mark objects; the position of each entry is the number written into
        ''' its M command, and a server error that reports that number gets the stored object back
        ''' as its Mark.
        ''' </summary>
        Private marks As New ArrayList

        ''' <summary>
        ''' Ogni chiave programmata possiede associato un marco. Il valore restituito da scriptke in caso di errore, genera una eccezione che ingloba lo stesso valore del marco associato alla chiave.
        ''' </summary>
        ''' <param name="mark"></param>
        ''' <remarks></remarks>
        Public Sub AddMark(Optional ByVal mark As Object = Nothing)
            ' The command carries the count before the mark is added, so marks are numbered from
            ' 0. Example: two calls emit M 0 and M 1; if the server then fails with Mark "1",
            ' RequestToServer replaces it with the second mark object.
            AddCommand(New StringCommand("M", marks.Count))
            marks.Add(mark)
        End Sub

#End Region

#Region " Condiftions "

        ''' <summary>
        ''' Stack with one entry per open IF block: 1 while in the IF branch, 2 after an ELSEIF, 3
        ''' after an ELSE. A non-empty stack stops MustForward from splitting the script into
        ''' blocks.
        ''' </summary>
        Private conditions As New ArrayList
        ''' <summary>
        ''' The condition is sent as its numeric byte value in text form and key as the second
        ''' argument; AddSingleActionHistoryEntry passes a SELECT statement as key with
        ''' DBCondition.Empty. Every AddIf needs a matching AddEndIf.
        ''' </summary>
        Public Sub AddIf(Optional ByVal condition As DBCondition = DBCondition.NonEmpty, Optional ByVal key As String = "")
            conditions.Add(1)
            AddCommand(New StringCommand("IF", CByte(condition).ToString, key))
        End Sub
        Public Sub AddElseIf(ByVal condition As DBCondition, ByVal key As String)
            ' An ELSEIF is accepted only when the innermost block has not yet had an ELSE (state 1
            ' or 2); with no open block, or after an ELSE, a BW2Exception is thrown and nothing is
            ' added.
            If (conditions.Count > 0) AndAlso (CInt(conditions(conditions.Count - 1)) <= 2) Then
                conditions(conditions.Count - 1) = 2
                AddCommand(New StringCommand("ELSEIF", CByte(condition).ToString, key))
            Else
                Throw New BW2Exception("DBScript: ElseIf not allowed here")
            End If
        End Sub
        Public Sub AddElse()
            ' Moves the innermost block to state 3, so a second AddElse or a later AddElseIf in
            ' the same block throws.
            If (conditions.Count > 0) AndAlso (CInt(conditions(conditions.Count - 1)) <= 2) Then
                conditions(conditions.Count - 1) = 3
                AddCommand(New StringCommand("ELSE"))
            Else
                Throw New BW2Exception("DBScript: Else not allowed here")
            End If
        End Sub
        Public Sub AddEndIf()
            ' Closes only the innermost block, whatever its state; with no open block it throws
            ' before adding ENDIF.
            If conditions.Count > 0 Then
                conditions.RemoveAt(conditions.Count - 1)
                AddCommand(New StringCommand("ENDIF"))
            Else
                Throw New BW2Exception("DBScript: EndIf not allowed here")
            End If
        End Sub
#End Region

#Region " Open Transaction / Commit Transaction "

        ''' <summary>
        ''' Nesting counter per storage group. Only the outermost begin emits BEGIN and only the
        ''' last matching commit emits COMMIT; inner levels change the counter only.
        ''' </summary>
        Private openTransactions As New Hashtable
        ''' <summary>
        ''' Not reassigned in the shown code, so every transaction uses the same counter key.
        ''' </summary>
        Private currentStorageGroup As String = ""
        ''' <summary>
        ''' Ordered list of Command objects still to be sent. Execute(bw) empties it while writing,
        ''' Forward clears it after serializing a block, and HandleResponseFromServer clears it
        ''' after a reply.
        ''' </summary>
        Private scriptHistory As New ArrayList
        Private shouldCommitAtEnd As Boolean = False
        ''' <summary>
        ''' Example: Begin, Begin, Commit, Commit emits one BEGIN and one COMMIT; the counter goes
        ''' 1, 2, 1 and then the key is removed.
        ''' </summary>
        Public Sub AddBeginTransaction()
            Dim open As Object = openTransactions(currentStorageGroup)
            Dim count As Integer = 0
            If Not open Is Nothing Then
                count = CInt(open)
            Else
                AddCommand(New StringCommand("BEGIN"))
            End If
            openTransactions(currentStorageGroup) = count + 1
        End Sub
        ''' <summary>
        ''' A commit with no open transaction throws a plain Exception; when the counter is above 1
        ''' only the counter is lowered and no command is emitted.
        ''' </summary>
        Public Sub AddCommitTransaction()
            Dim open As Object = openTransactions(currentStorageGroup)
            If Not open Is Nothing Then
                Dim count As Integer = CInt(open)
                If count = 1 Then
                    openTransactions.Remove(currentStorageGroup)
                    AddCommand(New StringCommand("COMMIT"))
                Else
                    openTransactions(currentStorageGroup) = count - 1
                End If
            Else
                Throw New Exception("no transaction to commit")
            End If
        End Sub
        ''' <summary>
        ''' One COMMITALL closes every nested level at once, so all counters are dropped together;
        ''' CheckOpenTransaction calls this only when AddCommitAllTransactionsOnExecute was
        ''' requested.
        ''' </summary>
        Protected Sub AddCommitAllTransactions()
            AddCommand(New StringCommand("COMMITALL"))
            openTransactions.Clear()
        End Sub
        ''' <summary>
        ''' Changes what happens at execution when transactions are still open: COMMITALL is
        ''' appended instead of throwing pending open transactions.
        ''' </summary>
        Public Sub AddCommitAllTransactionsOnExecute()
            shouldCommitAtEnd = True
        End Sub
#End Region

#Region " SQL "
        ''' <summary>
        ''' A single-argument call binds here rather than to the ParamArray overload and always
        ''' produces a plain SQL command.
        ''' </summary>
        Public Sub AddSQL(ByVal sql As String)
            AddCommand(New StringCommand("SQL", Me.SubstituteProperties(sql)))
        End Sub

        ''' <summary>
        ''' The result is stored under resultKey, which later statements can reference as
        ''' [{ResultSet.resultKey.column}], as AddDeleteItemUnchecked does with ___ItemGuid.
        ''' IgnoreResult is read at call time, so changing it later does not alter commands already
        ''' added.
        ''' </summary>
        Public Sub AddSelect(ByVal resultKey As String, ByVal sqlSelect As String)
            Dim name As String = "SELECT"
            If IgnoreResult Then
                name = "SELECTNORES"
            End If
            AddCommand(New StringCommand(name, resultKey, Me.SubstituteProperties(sqlSelect)))
        End Sub

        ''' <summary>
        ''' Always uses SELECTNORES, whatever IgnoreResult is set to.
        ''' </summary>
        Public Sub AddSelectOnServerOnly(ByVal resultKey As String, ByVal sqlSelect As String)
            AddCommand(New StringCommand("SELECTNORES", resultKey, Me.SubstituteProperties(sqlSelect)))
        End Sub

        ''' <summary>
        ''' The table travels as the single extra argument of an extended string command, with the
        ''' second string argument left empty.
        ''' </summary>
        Public Sub AddUploadResultSet(ByVal resultKey As String, ByVal t As OblaTec.BW2Browser.Tools.Table)
            AddCommand(New XStringCommand("UPLOADRESULTSET", resultKey, "", t))
        End Sub

        ''' <summary>
        ''' Uses the SQLIGN command name, the same one UnlockClosedItems uses for its lock-release
        ''' statements.
        ''' </summary>
        Public Sub AddSQLIgnoreException(ByVal sql As String)
            AddCommand(New StringCommand("SQLIGN", Me.SubstituteProperties(sql)))
        End Sub

        ''' <summary>
        ''' Like AddSelect, but with the IGN names; IgnoreResult switches to SELECTIGNNORES.
        ''' </summary>
        Public Sub AddSelectIgnoreException(ByVal resultKey As String, ByVal sqlSelect As String)
            Dim name As String = "SELECTIGN"
            If Me.IgnoreResult Then
                name = "SELECTIGNNORES"
            End If
            Me.AddCommand(New StringCommand(name, resultKey, Me.SubstituteProperties(sqlSelect)))
        End Sub
        ''' <summary>
        ''' Stores the result under resultKey with the FIRSTOF command name instead of SELECT.
        ''' </summary>
        Public Sub AddSelectFirstOf(ByVal resultKey As String, ByVal sqlSelect As String)
            AddCommand(New StringCommand("FIRSTOF", resultKey, Me.SubstituteProperties(sqlSelect)))
        End Sub

        ''' <summary>
        ''' For an Empty check against a server version below 4 the caller's text is wrapped as a
        ''' SELECT. Example: ServerVersion 3 and sqlSelect "EXISTS (SELECT 1 FROM T)" give "SELECT 1
        ''' AS res WHERE EXISTS (SELECT 1 FROM T)". For version 4 and up, or any other check type,
        ''' the text is sent unchanged.
        ''' </summary>
        Public Sub AddCheck(ByVal checktype As CheckType, ByVal sqlSelect As String)
            If checktype = BW2Global.CheckType.Empty AndAlso m_portal.ServerVersion < 4 Then
                AddCommand(New StringCommand("CHECK", CByte(checktype).ToString, "SELECT 1 AS res WHERE " & Me.SubstituteProperties(sqlSelect)))
            Else
                AddCommand(New StringCommand("CHECK", CByte(checktype).ToString, Me.SubstituteProperties(sqlSelect)))
            End If
        End Sub

        ''' <summary>
        ''' ProcedureCommand copies the parameter pairs into its own list, so changing the caller's
        ''' list afterwards does not affect the queued call.
        ''' </summary>
        Public Sub AddProcedureCall(ByVal resultKey As String, ByVal procName As String, ByVal params As List(Of KeyValuePair(Of String, Object)))
            AddCommand(New ProcedureCommand(resultKey, procName, params))
        End Sub

        ''' <summary>
        ''' Converts milliseconds to whole seconds by integer division: 2500 gives "2", and anything
        ''' below 1000 gives "0".
        ''' </summary>
        Public Sub AddCommandTimeout(ByVal timeoutMS As Integer)
            AddCommand(New StringCommand("CMDTOUT", CStr(timeoutMS \ 1000)))
        End Sub

        ''' <summary>
        ''' The portal builds the mutation statements and adds them to this script, which is why the
        ''' script itself is passed.
        ''' </summary>
        Public Sub AddWriteMutation(ByVal itemID As String, ByVal boid As Long)
            Me.m_portal.WriteMutation(Me, itemID, boid)
        End Sub

        Public Sub AddWriteMutationsForEach(ByVal ForEachExpr As String, ByVal boid As Long)
            Me.m_portal.WriteForEachMutation(Me, ForEachExpr, boid)
        End Sub

        ''' <summary>
        ''' Each lock call gets a fresh instance guid, so two locks requested in one script never
        ''' share one.
        ''' </summary>
        Public Sub AddLockItem(ByVal itemID As Long, ByVal boid As Long)
            Dim instanceGuid As String = System.Guid.NewGuid.ToString()
            Me.m_portal.LockItem(Me, itemID, boid, instanceGuid)
        End Sub

        ''' <summary>
        ''' An empty id throws before anything is added. A non-zero numeric id is written directly;
        ''' otherwise the id is resolved from the guid through ResolveID. Example: Id 42 and userId
        ''' 0 with current user 7 give "... VALUES (42, 7)". Added with SQLIGN.
        ''' </summary>
        Public Sub AddItemRead(ByVal uniqueId As Nortavex.ObjectModel.ItemUniqueId, Optional ByVal userId As Long = 0)
            If uniqueId.IsEmpty Then Throw New ArgumentException("uniqueId")
            Dim sql As String = "INSERT INTO tbw2ItemsReads (ItemRead_Item_ID, ItemRead_User_ID) VALUES ("
            If uniqueId.Id <> 0 Then
                sql = sql & uniqueId.Id
            Else
                sql = sql & BusinessObjects.ResolveID.GetResolverString(Me, uniqueId.Guid)
            End If
            sql = sql & ", "
            If userId <> 0 Then
                sql = sql & userId
            Else
                sql = sql & Me.Portal.User.ID
            End If
            sql = sql & ")"
            Me.AddSQLIgnoreException(sql)
        End Sub

        ''' <summary>
        ''' Delegates to the portal, which adds its own unlock statements to this script.
        ''' </summary>
        Public Sub AddUnlockItem(ByVal itemID As Long, ByVal boid As Long)
            Me.m_portal.UnlockItem(Me, itemID, boid)
        End Sub

        ''' <summary>
        ''' Deletes the lock row inside the script and also remembers the item. If the script is
        ''' disposed before a successful request clears the list, UnlockClosedItems releases the
        ''' lock with a separate request.
        ''' </summary>
        Friend Sub AddAndRegisterUnlockItem(ByVal itemId As Long, ByVal itemBoid As Long)
            Me.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & itemId)
            If m_ClosedItemIds Is Nothing Then m_ClosedItemIds = New List(Of Nortavex.ObjectModel.ItemUniqueId)
            m_ClosedItemIds.Add(New Nortavex.ObjectModel.ItemUniqueId(itemId, itemBoid))
        End Sub

        ''' <summary>
        ''' Created on first registration, taken over from other scripts by AddScript, and set to
        ''' Nothing after a successful request or once UnlockClosedItems has built its batch.
        ''' </summary>
        Private m_ClosedItemIds As List(Of Nortavex.ObjectModel.ItemUniqueId)

#End Region

#Region " AddScript "
        ''' <summary>
        ''' Aggiunge i comandi rappresentati da uno script, trasferendo i server events.
        ''' Nota che lo script da aggiungere a this viene svuotato
        ''' ed eliminato attraverso il metodo Dispose.
        ''' </summary>
        Public Sub AddScript(ByVal dbScript As DBScript)
            ' sposta i comandi
            Me.scriptHistory.AddRange(dbScript.scriptHistory)
            ' sposta eventuali item id da sbloccare
            If dbScript.m_ClosedItemIds IsNot Nothing Then
                ' The source's list is moved, not copied, and its reference cleared, so disposing
                ' the source script afterwards does not release these locks a second time.
                If m_ClosedItemIds Is Nothing Then m_ClosedItemIds = New List(Of Nortavex.ObjectModel.ItemUniqueId)
                m_ClosedItemIds.AddRange(dbScript.m_ClosedItemIds)
                dbScript.m_ClosedItemIds = Nothing
            End If
            ' Sposta i server events con shift
            Dim shift As Integer = Me.m_ServerEvents.Count
            ' The source script's open IF blocks and transaction counters are not carried over;
            ' only commands, closed items and server events move.
            Me.m_ServerEvents.AddRange(dbScript.m_ServerEvents)
            For Each entry As DictionaryEntry In dbScript.m_ServerEventsIDsToResolve
                Dim arr1 As ArrayList = CType(Me.m_ServerEventsIDsToResolve(entry.Key), ArrayList)
                Dim arr2 As ArrayList = CType(entry.Value, ArrayList)
                If arr1 Is Nothing Then
                    arr1 = New ArrayList
                    Me.m_ServerEventsIDsToResolve(entry.Key) = arr1
                End If
                For i As Integer = 0 To arr2.Count - 1
                    ' Example: this script has 3 events and the source maps key K to indexes 0 and
                    ' 1; K here then gets 3 and 4, added after any indexes K already had.
                    arr1.Add(CInt(arr2(i)) + shift)
                Next
            Next
        End Sub
#End Region

#Region " Delete Item Unchecked "

        Public Sub AddDeleteItemUnchecked(ByVal itemID As Long, ByVal itemBOID As Long)
            ' An item id of 0 is ignored; otherwise the business object info is looked up by the
            ' given BOID.
            If itemID <> 0 Then
                AddDeleteItemUnchecked(itemID, Me.m_portal.ConfigurationInfo.BusinessObjectInfos(itemBOID))
            End If
        End Sub

        ''' <summary>
        ''' Steps, in order: insert a lock row tagged with a new guid and the session guid; delete
        ''' the item from each of its data tables; remove or record the item's mutation and cache
        ''' rows; post a delete event; then clear related rows, including the lock row inserted
        ''' first. Nothing checks beforehand that the item exists or is locked by someone else.
        ''' </summary>
        Public Sub AddDeleteItemUnchecked(ByVal itemID As Long, ByVal boi As BusinessObjectInfo)
            Dim instanceGuid As String = System.Guid.NewGuid.ToString
            AddSQL("INSERT INTO tbw2ItemsLocks ( ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid ) VALUES ( '" _
                    & instanceGuid & "', " _
                    & itemID & ", " _
                    & boi.ID & ", '" _
                    & m_portal.m_SessionGuid & "' )")
            ' boi.Tables is a semicolon-separated list. Example: "tA;tB" gives two deletes, each
            ' using the ID column of its own table.
            Dim ss() As String = Split(boi.Tables, ";")
            For i As Integer = 0 To ss.GetUpperBound(0)
                Dim idcolumnName As String = Me.m_portal.ConfigurationInfo.GetTableInfo(ss(i)).IDColumn
                AddSQL("DELETE FROM " & ss(i) & " WHERE " & idcolumnName & "=" & itemID)
            Next
            ' With mutation tracking off, every trace of the item is removed from tbw2Items,
            ' tbw2Mutations and tbw2CacheUpdates.
            If boi.TrackMutations = TrackMutationType.None Then
                AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " & itemID)
                AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID = " & itemID)
                AddSQL("DELAYED DELETE FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID = " & itemID)
            Else
                ' The guid must be selected before the tbw2Items row is deleted, because the
                ' mutation insert two statements below reads it through
                ' [{ResultSet.___ItemGuid.Item_Guid}], and the row is gone after the delete.
                AddSelect("___ItemGuid", "SELECT Item_Guid FROM tbw2Items WHERE Item_ID=" & itemID)
                AddSQL("DELETE FROM tbw2Items WHERE Item_ID = " & itemID)
                AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid, Mutation_User_ID) VALUES (" _
                        & itemID & "," _
                        & boi.ID & "," _
                        & Me.m_portal.SessionID & ",1,2,'[{ResultSet.___ItemGuid.Item_Guid}]'," _
                        & Me.m_portal.User.ID & ")")
                ' Objects with cached properties get a delete entry in tbw2CacheUpdates.
                ' Otherwise, for LastMutationOnly tracking, existing cache update rows for the
                ' item are removed; other tracking types leave them as they are.
                If boi.CachedProperties <> "" Then
                    AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" _
                                & itemID & ", " _
                                & boi.ID & ", " _
                                & CInt(DBMutationType.Delete) & ")")
                Else
                    If boi.TrackMutations = TrackMutationType.LastMutationOnly Then
                        AddSQL("DELAYED DELETE FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID = " & itemID)
                    End If
                End If
            End If
            ' Chooses the shared server event when the object type allows create, update and
            ' delete events, and a local-only event otherwise; both go through the portal with
            ' this script.
            If boi.AllowServerEventsCreateUpdateDelete Then
                Me.m_portal.PostServerEvent(Me, ServerEventEnum.DeleteEvent, itemID, boi.ID, Me.m_portal.User.ID, Long.MaxValue, "", "")
            Else
                Me.m_portal.PostLocalServerEvent(Me, ServerEventEnum.DeleteEvent, itemID, boi.ID, Me.m_portal.User.ID, Long.MaxValue, "", "")
            End If


            ' Built as "=" plus the id, so the statements below have the same form as in the bulk
            ' version, which uses " IN (...)".
            Dim sRef As String = "=" & itemID
            ' vecchie istruzioni 
            AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID " & sRef)
            AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID " & sRef)
            AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID " & sRef)
            ' Removes the lock row inserted at the start of this method, together with any other
            ' lock row for the item.
            AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID " & sRef)
            AddSQL("UPDATE tbw2ItemsActions SET ItemAction_Open_Item_ID=NULL WHERE ItemAction_Open_Item_ID " & sRef)
            AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID " & sRef)
        End Sub

        ''' <summary>
        ''' Resolves the business object info by BOID and delegates to the overload taking it.
        ''' </summary>
        Public Sub AddDeleteItemsUnchecked(ByVal itemSubQuery As String, ByVal itemBOID As Long)
            Me.AddDeleteItemsUnchecked(itemSubQuery, Me.m_portal.ConfigurationInfo.BusinessObjectInfos(itemBOID))
        End Sub

        Public Sub AddDeleteItemsUnchecked(ByVal itemSubQuery As String, ByVal boi As BusinessObjectInfo)
            ' The caller's subquery runs once into the DIU result; every later statement uses the
            ' placeholder on the next line instead of the subquery, so the set of items stays
            ' fixed by this select while rows are being deleted.
            Me.AddSelect("DIU", itemSubQuery)
            itemSubQuery = "[{ForEach.ResultSet.DIU.0}]"
            ' newid() makes the server create a lock guid for each row, because a single guid
            ' generated here could not serve several items.
            Me.AddSQL("INSERT INTO tbw2ItemsLocks ( ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid ) VALUES ( newid(), " _
                    & itemSubQuery & ", " _
                    & boi.ID & ", '" _
                    & Me.m_portal.m_SessionGuid & "' )")
            ' Same per-table deletes as the single-item version, with the placeholder inside an IN
            ' list.
            Dim ss() As String = Split(boi.Tables, ";")
            For i As Integer = 0 To ss.GetUpperBound(0)
                Dim idcolumnName As String = Me.m_portal.ConfigurationInfo.GetTableInfo(ss(i)).IDColumn
                Me.AddSQL("DELETE FROM " & ss(i) & " WHERE " & idcolumnName & " IN (" & itemSubQuery & ")")
            Next
            If boi.TrackMutations = TrackMutationType.None Then
                Me.AddSQL("DELETE FROM tbw2Items WHERE Item_ID IN (" & itemSubQuery & ")")
                Me.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID IN (" & itemSubQuery & ")")
                Me.AddSQL("DELAYED DELETE FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID IN (" & itemSubQuery & ")")
            Else
                ' Selects id, BOID and guid together, so the mutation insert can take all three
                ' from the same row: [{ForEach.ResultSet.___ItemGuid.Item_ID}] names the result
                ' and the [{ForEachOther...}] placeholders read further columns of that row.
                Me.AddSelect("___ItemGuid", "SELECT Item_ID,Item_BOID,Item_Guid FROM tbw2Items WHERE Item_ID IN (" & itemSubQuery & ")")
                Me.AddSQL("DELETE FROM tbw2Items WHERE Item_ID IN (" & itemSubQuery & ")")
                Me.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid, Mutation_User_ID) VALUES ([{ForEach.ResultSet.___ItemGuid.Item_ID}],[{ForEachOther.Item_BOID}]," _
                        & Me.m_portal.SessionID & ",1,2,'[{ForEachOther.Item_Guid}]'," _
                        & Me.Portal.User.ID & ")")
                ' Same choice as the single-item version: a delete cache update for objects with
                ' cached properties, otherwise removal of cache rows only under LastMutationOnly
                ' tracking.
                If boi.CachedProperties <> "" Then
                    Me.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" _
                                & itemSubQuery & ", " _
                                & boi.ID & ", " _
                                & CInt(DBMutationType.Delete) & ")")
                Else
                    If boi.TrackMutations = TrackMutationType.LastMutationOnly Then
                        Me.AddSQL("DELAYED DELETE FROM tbw2CacheUpdates WHERE CacheUpdate_Item_ID IN (" & itemSubQuery & ")")
                    End If
                End If
            End If
            ' Only the shared server event is posted here, with the placeholder as item text and
            ' the BOID as a string; when shared events are not allowed, no local event is posted,
            ' unlike the single-item overload.
            If boi.AllowServerEventsCreateUpdateDelete Then
                Me.m_portal.PostServerEvent(Me, ServerEventEnum.DeleteEvent, itemSubQuery, CStr(boi.ID), Me.m_portal.User.ID, Long.MaxValue, "", "")
            End If

            ' Ends the method with the same cleanup as the single-item version, each statement
            ' applied to the whole selected set.
            Dim sRef As String = " IN (" & itemSubQuery & ")"
            ' vecchie istruzioni 
            Me.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID " & sRef)
            Me.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID " & sRef)
            Me.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID " & sRef)
            Me.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID " & sRef)
            Me.AddSQL("UPDATE tbw2ItemsActions SET ItemAction_Open_Item_ID=NULL WHERE ItemAction_Open_Item_ID " & sRef)
            Me.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID " & sRef)
        End Sub

#End Region

#Region "Action History"

        Public Sub DeleteActionHistoryEntry(itemId As Long, captionKey As String)
            ' Matches the action with LIKE on the value quoted by CDBStr, so wildcard characters
            ' in captionKey act as patterns.
            Me.AddSQL($"DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID = {itemId} AND ItemAction_ActionGuid LIKE {CDBStr(captionKey)}")
        End Sub

        ''' <summary>
        ''' Aggiunge record ad ItemsActions con guid parametro e specificato da itemId.
        ''' </summary>
        ''' <param name="itemId">Id dell'elemento per cui si desidera registrare l'azione.</param>
        ''' <param name="captionKey">Nome dell'azione da memorizzare in DB.</param>
        ''' <param name="openId">Id dell'elemento aperto (se presente).</param>
        Public Sub AddActionHistoryEntry(ByVal itemId As Long, ByVal captionKey As String, Optional ByVal openId As Long? = Nothing)
            ' The numeric id is passed as text because the shared inner method also accepts a
            ' subquery in its place.
            AddActionHistoryEntryInner(itemId.ToString(), captionKey, openId)
        End Sub

        ''' <summary>
        ''' Aggiunge record ad ItemsActions con guid parametro e specificato da itemId (solo se non esiste già record con stesso guid.
        ''' </summary>
        ''' <param name="itemId">Id dell'elemento per cui si desidera registrare l'azione.</param>
        ''' <param name="captionKey">Nome dell'azione da memorizzare in DB.</param>
        ''' <param name="openId">Id dell'elemento aperto (se presente).</param>
        Public Sub AddSingleActionHistoryEntry(ByVal itemId As Long, ByVal captionKey As String, Optional ByVal openId As Long? = Nothing)
            ' The insert runs only when no row for this item and action exists yet, because the IF
            ' is wrapped around it and closed right after; this IF block also keeps MustForward
            ' from splitting it.
            Me.AddIf(DBCondition.Empty, $"SELECT 1 FROM tbw2ItemsActions WHERE ItemAction_Item_ID = {itemId} AND ItemAction_ActionGuid LIKE {CDBStr(captionKey)}")
            AddActionHistoryEntryInner(itemId.ToString(), captionKey, openId)
            Me.AddEndIf()
        End Sub

        ''' <summary>
        ''' Aggiunge record ad ItemsActions con guid parametro e specificato da un itemGuid.
        ''' <paramref name="itemGuid">Guid dell'elemento per cui si desidera registrare l'azione.</paramref>
        ''' <paramref name="captionKey">Guid dell'azione da regsitrare.</paramref>
        ''' </summary>
        Public Sub AddActionHistoryEntry(ByVal itemGuid As String, ByVal captionKey As String, Optional ByVal openId As Long? = Nothing)
            ' The item id is supplied as a subquery that finds the item by guid, so the item need
            ' not be known by number on the client.
            Dim itemCondition As String = "(SELECT Item_ID FROM tbw2Items WHERE Item_GUID LIKE " & CDBStr(itemGuid) & ")"
            AddActionHistoryEntryInner(itemCondition, captionKey, openId)
        End Sub

        ''' <summary>
        ''' Aggiunge record ad ItemsActions con guid parametro e item ID.
        ''' <paramref name="itemId">Guid dell'elemento per cui si desidera registrare l'azione.</paramref>
        ''' <paramref name="captionKey">Guid dell'azione da regsitrare.</paramref>
        ''' </summary>
        Private Sub AddActionHistoryEntryInner(itemId As String, captionKey As String, openId As Long?)
            ' itemId is inserted as raw SQL text, either a number or a subquery; the session id
            ' comes from the portal at the time the command is added.
            Dim sql As String = "INSERT INTO tbw2ItemsActions (ItemAction_Item_ID, ItemAction_Session_ID, ItemAction_ActionGuid, ItemAction_Open_Item_ID ) "
            If openId.HasValue Then
                ' openId is written as a number when present and as NULL otherwise, which is the
                ' value the delete methods also set when they clear ItemAction_Open_Item_ID.
                sql = sql & "VALUES ( " & itemId & ", " & Me.Portal.SessionID & ", " & CDBStr(captionKey) & ", " & openId.Value & " )"
            Else
                sql = sql & "VALUES ( " & itemId & ", " & Me.Portal.SessionID & ", " & CDBStr(captionKey) & ", NULL )"
            End If
            Me.AddSQL(sql)
        End Sub

#End Region

#Region " IntDocPrint "

#Region " Wrapper per il supporto alla sostituzione "
#Region " Script History "

        Public Sub AddSQL(ByVal sql As String, ByVal ParamArray args As Object())
            If args Is Nothing OrElse args.Length = 0 Then
                AddCommand(New StringCommand("SQL", Me.SubstituteProperties(sql)))
            Else
                AddCommand(New XStringCommand("SQL", Me.SubstituteProperties(sql), "", args))
            End If
        End Sub

        ''' <summary>
        ''' Same argument handling as the ParamArray AddSQL, using the SQLIGN command name.
        ''' </summary>
        Public Sub AddSQLIgnoreException(ByVal sql As String, ByVal ParamArray args As Object())
            If args Is Nothing OrElse args.Length = 0 Then
                AddCommand(New StringCommand("SQLIGN", Me.SubstituteProperties(sql)))
            Else
                AddCommand(New XStringCommand("SQLIGN", Me.SubstituteProperties(sql), "", args))
            End If
        End Sub

        ''' <summary>
        ''' With arguments, resultKey and the statement become the two string arguments of an
        ''' extended command, and the values follow them.
        ''' </summary>
        Public Sub AddSelect(ByVal resultKey As String, ByVal sqlSelect As String, ByVal ParamArray args As Object())
            Dim name As String = "SELECT"
            If IgnoreResult Then
                name = "SELECTNORES"
            End If
            If args Is Nothing OrElse args.Length = 0 Then
                AddCommand(New StringCommand(name, resultKey, Me.SubstituteProperties(sqlSelect)))
            Else
                AddCommand(New XStringCommand(name, resultKey, Me.SubstituteProperties(sqlSelect), args))
            End If
        End Sub

#End Region
#End Region

#End Region

        Public Sub AddConvertTo(ByVal itemID As Long, ByVal boiFrom As BusinessObjectInfo, ByVal boiTo As BusinessObjectInfo)
            ' Uses the strict default: different table lists are refused and no lock is taken.
            AddConvertTo(itemID, boiFrom, boiTo, False, False)
        End Sub

        Public Sub AddConvertTo(ByVal itemID As Long, ByVal boiFrom As BusinessObjectInfo, ByVal boiTo As BusinessObjectInfo, ByVal allowDifferentTables As Boolean, ByVal lockItem As Boolean)
            ' Item id 0 and conversion to the same BOID are rejected before any command is added.
            If itemID = 0 Then
                Throw New ArgumentException("Conversion between objects is allowed only for valid item id. Value 0 for is invalid.")
            End If
            If boiFrom.ID = boiTo.ID Then
                Throw New ArgumentException("Conversion between objects requires diffent object types. Both input and output objects have id " & boiFrom.ID)
            End If
            ' The two table lists are compared as whole strings, ignoring case. Example: "tA;tB"
            ' and "TA;TB" count as the same, while "tA;tB" and "tB;tA" count as different and then
            ' need allowDifferentTables.
            Dim sameTables As Boolean = String.Compare(boiFrom.Tables, boiTo.Tables, True) = 0
            If Not sameTables Then
                If Not allowDifferentTables Then
                    Throw New InvalidOperationException(String.Format("The method has been invoked with parameters that prohibit conversion of different table lists. From object {0}, {1}; to object {2}, {3}", boiFrom.ID, boiFrom.Tables, boiTo.ID, boiTo.Tables))
                End If
                ' Different lists are allowed only if at least one table name appears in both;
                ' this lookup is case-sensitive, unlike the comparison above.
                Dim hasCommonTable As Boolean = False
                Dim fromTables() As String = Split(boiFrom.Tables, ";")
                Dim toTables() As String = Split(boiTo.Tables, ";")
                For Each tableName As String In toTables
                    If Array.IndexOf(fromTables, tableName) >= 0 Then
                        hasCommonTable = True
                        Exit For
                    End If
                Next
                If Not hasCommonTable Then
                    Throw New InvalidOperationException(String.Format("It is not allowed to convert objects, which habe no common tables. From object {0}, {1}; to object {2}, {3}", boiFrom.ID, boiFrom.Tables, boiTo.ID, boiTo.Tables))
                End If
            End If
            ' The lock is taken under the source BOID before any update, and released at the end
            ' under the target BOID.
            If lockItem Then
                AddLockItem(itemID, boiFrom.ID)
            End If
            ' Changes the type recorded for the item before any data table is touched.
            AddSQL("UPDATE tbw2Items SET Item_BOID=" & boiTo.ID & " WHERE Item_ID=" & itemID)
            ' With identical table lists only the BOID column of each table row is updated.
            If sameTables Then
                For Each tableName As String In Split(boiFrom.Tables, ";")
                    Dim tableInfo As DatabaseTableInfo = Me.Portal.ConfigurationInfo.GetTableInfo(tableName)
                    AddSQL("UPDATE " & tableName & " SET " & tableInfo.BOIDColumn & "=" & boiTo.ID & " WHERE " & tableInfo.IDColumn & "=" & itemID)
                Next
            Else
                ' Example: from "tA;tB" to "tB;tC" updates the BOID in tB, deletes the row in tA,
                ' and inserts a row in tC holding only the id and the new BOID.
                Dim toTables() As String = Split(boiTo.Tables, ";")
                Dim fromTables() As String = Split(boiFrom.Tables, ";")
                For Each tableName As String In fromTables
                    Dim tableInfo As DatabaseTableInfo = Me.Portal.ConfigurationInfo.GetTableInfo(tableName)
                    If Array.IndexOf(toTables, tableName) >= 0 Then
                        AddSQL("UPDATE " & tableName & " SET " & tableInfo.BOIDColumn & "=" & boiTo.ID & " WHERE " & tableInfo.IDColumn & "=" & itemID)
                    Else
                        AddSQL("DELETE FROM " & tableName & " WHERE " & tableInfo.IDColumn & "=" & itemID)
                    End If
                Next
                For Each tableName As String In toTables
                    Dim tableInfo As DatabaseTableInfo = Me.Portal.ConfigurationInfo.GetTableInfo(tableName)
                    If Array.IndexOf(fromTables, tableName) < 0 Then
                        AddSQL("INSERT INTO " & tableName & " (" & tableInfo.IDColumn & "," & tableInfo.BOIDColumn & ") VALUES (" & itemID & "," & boiTo.ID & ")")
                    End If
                Next
            End If
            ' Existing mutation and cache update rows are tagged with the new BOID, so later
            ' readers see the item under its new type.
            AddSQL("UPDATE tbw2Mutations SET Mutation_Item_BOID=" & boiTo.ID & " WHERE Mutation_Item_ID=" & itemID)
            AddSQL("UPDATE tbw2CacheUpdates SET CacheUpdate_Item_BOID=" & boiTo.ID & " WHERE CacheUpdate_Item_ID=" & itemID)
            ' The conversion is reported as a delete under the old type followed by a create under
            ' the new one, each shared or local according to its own type's setting; mutations are
            ' then written for both BOIDs.
            If boiFrom.AllowServerEventsCreateUpdateDelete Then
                Me.Portal.PostServerEvent(Me, ServerEventEnum.DeleteEvent, itemID, boiFrom.ID, Me.Portal.User.ID, Long.MaxValue, "", "")
            Else
                Me.Portal.PostLocalServerEvent(Me, ServerEventEnum.DeleteEvent, itemID, boiFrom.ID, Me.Portal.User.ID, Long.MaxValue, "", "")
            End If
            If boiTo.AllowServerEventsCreateUpdateDelete Then
                Me.Portal.PostServerEvent(Me, ServerEventEnum.CreateEvent, itemID, boiTo.ID, Me.Portal.User.ID, Long.MaxValue, "", "")
            Else
                Me.Portal.PostLocalServerEvent(Me, ServerEventEnum.CreateEvent, itemID, boiTo.ID, Me.Portal.User.ID, Long.MaxValue, "", "")
            End If
            Me.Portal.WriteMutation(Me, CStr(itemID), boiFrom.ID)
            Me.Portal.WriteMutation(Me, CStr(itemID), boiTo.ID)
            If lockItem Then
                AddUnlockItem(itemID, boiTo.ID)
            End If
        End Sub

        Public Sub AddIsolationLevel(ByVal level As String)
            ' The level text is sent as the argument of an ISOLATION command without any checking
            ' here.
            AddCommand(New StringCommand("ISOLATION", level))
        End Sub

        ''' <summary>
        ''' Read by UnlockClosedItems, where True leaves out both the unlock event insert and the
        ''' local unlock events.
        ''' </summary>
        Public Property SuppressServerEvents() As Boolean
            Get
                Return m_SuppressServerEvents
            End Get
            Set(value As Boolean)
                m_SuppressServerEvents = value
            End Set
        End Property

        ''' <summary>
        ''' Stored and returned by this property.
        ''' </summary>
        Public Property SuppressLocks() As Boolean
            Get
                Return m_SuppressLocks
            End Get
            Set(value As Boolean)
                m_SuppressLocks = value
            End Set
        End Property

        ''' <summary>
        ''' Stored and returned by this property.
        ''' </summary>
        Public Property SuppressFTNotifications() As Boolean
            Get
                Return m_SuppressFTNotifications
            End Get
            Set(value As Boolean)
                m_SuppressFTNotifications = value
            End Set
        End Property

        ''' <summary>
        ''' When True, RequestToServer and RequestToServerAsync build the message with the extra
        ''' argument 1.
        ''' </summary>
        Public Property CompressResponse() As Boolean
            Get
                Return m_CompressReponse
            End Get
            Set(value As Boolean)
                m_CompressReponse = value
            End Set
        End Property

        ''' <summary>
        ''' Can go from False to True at any time, but going from True back to False throws, because
        ''' blocks may already have been forwarded under this script's guid.
        ''' </summary>
        Public Property ExecuteOnServer() As Boolean
            Get
                Return m_ExecOnServer
            End Get
            Set(ByVal value As Boolean)
                If m_ExecOnServer AndAlso Not value Then
                    Throw New InvalidOperationException("Script is executing on server")
                Else
                    m_ExecOnServer = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Counted in commands, not bytes; MustForward compares it with the number of commands in
        ''' the history.
        ''' </summary>
        Public Property BlockSize() As Integer
            Get
                Return m_ExecOnServerBlockSize
            End Get
            Set(ByVal value As Integer)
                m_ExecOnServerBlockSize = value
            End Set
        End Property

        ''' <summary>
        ''' Sum of the EstimatedSize of commands added since the last Forward; Execute uses it to
        ''' size its buffer.
        ''' </summary>
        Public ReadOnly Property EstimatedSize() As Integer
            Get
                Return scriptSize
            End Get
        End Property

        ''' <summary>
        ''' indica che i risultati non dovranno essere trasferiti sul browser
        ''' </summary>
        ''' <remarks>La gestione dei risultati da parte del server potrebbe comportare un rallentamento delle operazioni</remarks>
        Public Property IgnoreResult() As Boolean
            Get
                Return Me.m_IgnoreResults
            End Get
            Set(ByVal value As Boolean)
                Me.m_IgnoreResults = value
            End Set
        End Property

#Region " scriptid closedItemIds dbScriptHistory automaticCacheUpdate ixOpenTransaction marks statistics ExecTimeout conditions scriptSize "
        ''' <summary>
        ''' Written as the header of the stream built by Execute(bw); Execute then writes it again
        ''' as the trailer after resetting it to an empty string.
        ''' </summary>
        Private scriptGuid As String = ""
        ''' <summary>
        ''' Default timeout handed to the request message; see Timeout.
        ''' </summary>
        Private m_timeout As Integer = 30000

#Region "Public Methods"

        ''' <summary>
        ''' Esegue lo script vero e proprio.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Nella versione .NET supporta la notifica attraverso Server-events.</remarks>
        Public Function Execute() As ResultSet
            ' Order matters: pending transactions are closed or rejected first, the cache query is
            ' added, remaining commands are forwarded if ExecuteOnServer is set, and only then are
            ' ExecDBS, log and statistics commands appended, so these stay in the message sent
            ' directly.
            CheckOpenTransaction()
            CacheUpdate()
            Forward()
            ' Runs only if at least one block was forwarded, since Forward creates the guid only
            ' when it has something to send.
            If m_ExecOnServer AndAlso m_ExecOnServerGuid <> "" Then
                Me.AddExecuteFromDB(m_ExecOnServerGuid)
            End If

            'Ottiene i messaggi presenti in coda e registra in tabella ServerLog
            Dim messagesToStore As List(Of Nortavex.Diagnostics.LogStruct) = m_portal.Trace.GetMessagesToStore
            Me.ToStoreMessage(messagesToStore)
            WriteStatistics()

            ' Costruisce il flusso di dati da inviare al server
            Dim estimateSize As Integer = scriptSize
            ' The buffer is sized to at least 100000 bytes plus 50 per command. Example: 200
            ' commands with an estimate of 30000 give 10000 + 100000 = 110000.
            If estimateSize < 100000 Then estimateSize = 100000
            Dim ms As New System.IO.MemoryStream(Me.scriptHistory.Count * 50 + estimateSize)
            ' UTF-8 without a byte order mark, with invalid characters replaced instead of raising
            ' an error, for every string the commands write.
            Dim bw As New System.IO.BinaryWriter(ms, New System.Text.UTF8Encoding(False, False))
            ' Writes the header and all commands and empties scriptHistory in the process.
            Me.Execute(bw)
            ' The trailer is always an empty string; stream layout: header string, command count,
            ' commands, trailer string.
            Me.scriptGuid = ""
            bw.Write(Me.scriptGuid)
            bw.Close()
            ms.Close()

            ' Trasferisce al server i comandi da eseguire 
            Dim rs As ResultSet = RequestToServer(Me.m_portal, ms, messagesToStore)
            ' Elabora le informazioni provenineti dal server
            Me.HandleResponseFromServer(rs)
            ' The ResultSet is returned after HandleResponseFromServer has resolved ids, raised
            ' events and fired Executed.
            Return rs
        End Function

        Private Sub CheckOpenTransaction()
            ' No COMMIT is ever generated here for a single open level; either one COMMITALL
            ' closes everything or execution is refused with a BW2Exception before anything is
            ' sent.
            If openTransactions.Count > 0 Then
                If (Me.shouldCommitAtEnd) Then
                    AddCommitAllTransactions()
                Else
                    Throw New BW2Exception("pending open transactions")
                End If
            End If
        End Sub

        Private Sub CacheUpdate()
            ' Skipped when AutomaticCacheUpdate is off (as for Forward's helper script) or when
            ' the version is -1.
            If Me.m_automaticCacheUpdate Then
                Try
                    If Me.maxCacheVersion <> -1 Then
                        Dim sql As String = "SELECT CacheUpdate_Item_BOID FROM tbw2CacheUpdates"
                        ' Example: with maxCacheVersion 120 the query returns each BOID with cache
                        ' updates whose id is above 120, one row per BOID through the GROUP BY,
                        ' under the result key BW2mutMV.
                        sql = sql & " WHERE (CacheUpdate_ID>" & Me.maxCacheVersion & ")"
                        sql = sql & " GROUP BY CacheUpdate_Item_BOID"
                        Me.AddSelectIgnoreException("BW2mutMV", sql)
                    End If
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Turns each queued trace message into a parameterized insert into the server log table.
        ''' Critical, Error and Warning become LogRecordType.Error, and every other type becomes
        ''' CommonEvent.
        ''' </summary>
        Private Sub ToStoreMessage(ByVal messagesToStore As List(Of Nortavex.Diagnostics.LogStruct))
            If Not messagesToStore Is Nothing Then
                Dim e As DateTime = DateTime.Now
                For Each msg As Nortavex.Diagnostics.LogStruct In messagesToStore
                    Dim t As Integer = LogRecordType.CommonEvent
                    Select Case msg.m_EventType
                        Case System.Diagnostics.TraceEventType.Critical, System.Diagnostics.TraceEventType.Error, System.Diagnostics.TraceEventType.Warning
                            t = LogRecordType.Error
                        Case Else
                            t = LogRecordType.CommonEvent
                    End Select

                    ' The message age in milliseconds, now minus the message date, is passed to
                    ' DATEADD with the server clock. Example: a message 1500 ms old gives
                    ' DATEADD(millisecond, 1500, GETDATE()). CInt of the total overflows for an
                    ' age of about 24.8 days or more.
                    Dim sql As String = "INSERT INTO tpelriVexLog (ServerLog_Date, ServerLog_Type, ServerLog_Session_ID, ServerLog_ServerName, ServerLog_Text) VALUES (DATEADD(millisecond, " & CInt((e - msg.m_Date).TotalMilliseconds) & ", GETDATE()), @1, @2, @3, @4)"
                    ' Arguments fill @1 to @4 in order: record type, session id of the current
                    ' portal instance, machine name, message text.
                    Me.AddSQLIgnoreException(sql, t, BW2Browser.Portal.CurrentInstance.SessionID, System.Environment.MachineName, msg.m_Message)
                Next
            End If
        End Sub

        Private Sub WriteStatistics()
            ' Statistics are sent only when this registry flag, keyed by a fixed GUID string, is
            ' set.
            If m_portal.RegistryEntryBoolean("94e325aa-766d-4903-bab5-95b47d2c1501") Then
                Dim dataForSave As Double() = m_portal.Application.TrafficUpdater.GetDataForSave()
                If Not dataForSave Is Nothing Then
                    ' The four values fill @2 to @5 in the order average, deviation, minimum,
                    ' maximum; a Nothing array from the traffic updater adds no insert.
                    Me.AddSQLIgnoreException("INSERT INTO tbw2ConnectionsLatencies (ConnectionLatency_User_ID, ConnectionLatency_AverageLatency, ConnectionLatency_Deviation, ConnectionLatency_MinLatency, ConnectionLatency_MaxLatency) VALUES (@1, @2, @3, @4, @5)", Me.Portal.User.ID, dataForSave(0), dataForSave(1), dataForSave(2), dataForSave(3))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sends the serialized script and returns the server's ResultSet. After a successful
        ''' request the closed items are forgotten, because their lock deletes ran in this script,
        ''' and the forward guid is reset so the next execution starts a new block group.
        ''' </summary>
        Private Function RequestToServer(portal As Portal, ms As IO.MemoryStream, messagesToStore As List(Of Nortavex.Diagnostics.LogStruct)) As ResultSet
            'Trasferisce al server i comandi da eseguire 
            Dim dbscriptMessage As Messages.DBScriptMessage = Nothing

            If Me.m_CompressReponse Then
                dbscriptMessage = New Messages.DBScriptMessage(portal, Me.maxCacheVersion, ms.ToArray(), 1)
            Else
                dbscriptMessage = New Messages.DBScriptMessage(portal, Me.maxCacheVersion, ms.ToArray())
            End If
            dbscriptMessage.ScriptTimeout = Me.m_timeout
            Try
                dbscriptMessage.Request()
            Catch ex As SessionException
                ' A session exception goes up as it is, without putting trace messages back or
                ' mapping marks.
                Throw
            Catch ex As PelriVexException
                ' Messages sent with the failed script are returned to the trace queue, so a later
                ' script can store them.
                If Not messagesToStore Is Nothing Then m_portal.Trace.PutMessagesBack(messagesToStore)
                Try
                    ' The server reports the mark as the number sent in the M command. Example:
                    ' "2" becomes marks(2). A non-numeric or out-of-range value, a non-string
                    ' value or an empty string all end with Mark set to "".
                    If TypeOf ex.Mark Is String AndAlso CStr(ex.Mark) <> "" Then
                        ex.Mark = marks(CInt(ex.Mark))
                    Else
                        ex.Mark = ""
                    End If
                Catch
                    ex.Mark = ""
                End Try
                Throw ex
            End Try
            ' Reached only on success; on any exception the closed items remain registered, so
            ' Dispose can still release their locks.
            Me.m_ClosedItemIds = Nothing
            Me.m_ExecOnServerGuid = ""
            Return dbscriptMessage.ResultSet
        End Function

        Private Sub HandleResponseFromServer(rs As ResultSet)
            Dim pair As DictionaryEntry
            Try
                'Se è stato generato un nuovo id ed esistono eventi legati all'id allora attera degli eventi su le info degli stessi
                For Each pair In Me.m_ServerEventsIDsToResolve
                    ' origine del guid della riga appena inserita
                    Dim itemguid As String = CStr(pair.Key)
                    ' Only keys of the form [{ResultSet.table.column}] are resolved, compared
                    ' without regard to case; other keys are skipped.
                    If itemguid.StartsWith("[{resultset.", StringComparison.InvariantCultureIgnoreCase) AndAlso itemguid.EndsWith("}]", StringComparison.InvariantCultureIgnoreCase) Then
                        ' si ottiene il nome della tabella e l'id della colonna
                        itemguid = itemguid.Substring("[{resultset.".Length)
                        ' Example: "[{ResultSet.Order_Items.Item_ID}]" becomes
                        ' "Order_Items.Item_ID}]" after the prefix is cut, "Order_Items.Item_ID"
                        ' after the last two characters are cut, and then splits into table and
                        ' column names.
                        itemguid = itemguid.Substring(0, itemguid.Length - 2)
                        Dim names() As String = Split(itemguid, ".")   ' estrae il nome della tabella e il nome della colonna
                        Dim Item_ID As Long = rs.GetValue(names(0), names(1))
                        ' An id of 0 leaves the events at whatever id they already had; a non-zero
                        ' id is written into every event recorded for this key.
                        If (Item_ID <> 0) Then
                            Dim indexes As Collections.ArrayList = pair.Value
                            For i As Integer = 0 To indexes.Count - 1
                                Dim metaIndex As Integer = CInt(indexes(i))
                                Dim se As ServerEvent = CType(Me.m_ServerEvents(metaIndex), ServerEvent)
                                se.ServerEvent_Item_ID = Item_ID
                                ' The updated event is assigned back into the list at the same
                                ' index after its item id is set.
                                Me.m_ServerEvents(metaIndex) = se
                            Next

                        End If
                    End If
                Next
            Catch
            End Try


            ' Events are raised only after a successful reply, then every script-local collection
            ' is reset so the same instance can be reused for a new batch.
            Me.m_portal.RaiseLocalServerEvents(Me.m_ServerEvents)
            Me.m_ServerEvents = New ArrayList
            Me.m_ServerEventsIDsToResolve.Clear()
            Me.scriptHistory.Clear()
            ' Takes the portal's current cache version, so the next CacheUpdate asks only for
            ' changes after this execution.
            Me.maxCacheVersion = Me.Portal.Cache.MaxVersion

            Try
                RaiseEvent Executed(Me, rs)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Chiude gli elementi bloccati dall'utente
        ''' </summary>
        ''' <remarks>Se non sono mai stati vovati la procedura lo forza</remarks>
        Private Sub UnlockClosedItems()
            Try
                'Verifica se esistono dei lock che possono aver lasciato delle risorse bloccate
                If m_ClosedItemIds IsNot Nothing AndAlso m_ClosedItemIds.Count > 0 Then
                    Dim serverEvents As ArrayList = Nothing
                    ' Local unlock events are collected only for an interactive application, a
                    ' script not executing on the server, no impersonation and server events not
                    ' suppressed.
                    If m_portal.Application.Interactive AndAlso Not ExecuteOnServer AndAlso m_portal.GetImpersonationUserID = 0 AndAlso Not SuppressServerEvents Then
                        serverEvents = New ArrayList
                    End If

                    Using ms As New System.IO.MemoryStream
                        Dim bw As New System.IO.BinaryWriter(ms)
                        ' Uses the same layout as Execute: an empty header string, the command
                        ' count, the commands and an empty trailer.
                        bw.Write(String.Empty)
                        bw.Write(m_ClosedItemIds.Count)
                        'per ogni item
                        For Each closedItemId As Nortavex.ObjectModel.ItemUniqueId In Me.m_ClosedItemIds
                            Dim query As New System.Text.StringBuilder
                            ' The IF EXISTS guard with the session guid means a lock now held by
                            ' another session is left in place; only this session's lock row is
                            ' deleted.
                            query.Append("IF EXISTS (SELECT 1 FROM tbw2ItemsLocks WHERE ItemLock_Item_ID = ").Append(closedItemId.Id)
                            query.Append(" AND ItemLock_Session_Guid = ").Append(CDBStr(m_portal.SessionGuid)).Append(")")
                            query.Append(" BEGIN")
                            query.Append(" DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID = ").Append(closedItemId.Id)
                            If Not SuppressServerEvents Then
                                ' The event row is inserted in the same statement as the delete,
                                ' so it is written only when the lock actually existed.
                                If m_portal.ConfigurationInfo.BusinessObjectInfos(closedItemId.Boid).AllowServerEventsLockUnlock Then
                                    query.Append(" INSERT INTO tpelriVexEvents (ServerEvent_Type_ID,ServerEvent_Item_ID,ServerEvent_Item_BOID,ServerEvent_Source_ID,ServerEvent_Destination_ID,ServerEvent_Session_ID)")
                                    query.Append(" VALUES(").Append(ServerEventEnum.UnlockEvent).Append(", ").Append(closedItemId.Id).Append(", ")
                                    query.Append(closedItemId.Boid).Append(", ").Append(m_portal.User.ID).Append(", NULL, ").Append(m_portal.SessionID).Append(")")
                                End If
                                If serverEvents IsNot Nothing Then
                                    Dim ev As New ServerEvent
                                    ev.ServerEvent_Type_ID = ServerEventEnum.UnlockEvent
                                    ev.ServerEvent_Item_ID = closedItemId.Id
                                    ev.ServerEvent_Item_BOID = closedItemId.Boid
                                    ev.ServerEvent_Source_ID = m_portal.User.ID
                                    ev.ServerEvent_Session_ID = m_portal.SessionID
                                    serverEvents.Add(ev)
                                End If
                            End If

                            ' Each item becomes one SQLIGN command holding the whole IF ... BEGIN
                            ' ... END block.
                            query.Append(" END")
                            Dim cmd As New StringCommand("SQLIGN", query.ToString())
                            cmd.WriteTo(bw)

                        Next
                        bw.Write(String.Empty)


                        bw.Close()
                        ' Cleared before sending, so a failed request is not retried by a later
                        ' call.
                        Me.m_ClosedItemIds = Nothing

                        ' Trasferisce al server i comandi da eseguire 
                        Dim dbscriptMessage As New Messages.DBScriptMessage(m_portal, -1, ms.ToArray) With {
                            .ScriptTimeout = Me.m_timeout
                        }
                        dbscriptMessage.Request()
                    End Using

                    ' Local events are raised only after the request returns without an exception.
                    If serverEvents IsNot Nothing AndAlso serverEvents.Count > 0 Then
                        Me.m_portal.RaiseLocalServerEvents(serverEvents)
                    End If

                End If
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' The items table must hold an entry "BW2ItemSaveGuid." plus the guid whose value is a
        ''' table key. Example: an entry "Order" reads Item_ID from the result named "Order_Items".
        ''' A missing entry yields Nothing, which VB string comparison treats as equal to "", so a
        ''' BW2Exception is thrown.
        ''' </summary>
        Public Function GetResolvedID(ByVal rs As ResultSet, ByVal ItemGuid As String) As Long
            Dim tableKey As String = Me.StringItem("BW2ItemSaveGuid." & ItemGuid)
            If tableKey = "" Then
                Throw New BW2Exception("ID could not be resolved from guid " & ItemGuid)
            End If
            Return rs.GetValue(tableKey & "_Items", "Item_ID")
        End Function

        ''' <summary>
        ''' False only for scripts built with the Friend constructor and executable set to False;
        ''' CheckIfExecutable reads it.
        ''' </summary>
        Public ReadOnly Property Executable() As Boolean
            Get
                Return Me.isExecutable
            End Get
        End Property

        ''' <summary>
        ''' True by default. Forward turns it off for its helper script, so forwarded blocks carry
        ''' no cache query.
        ''' </summary>
        Private m_automaticCacheUpdate As Boolean = True
        Public Property AutomaticCacheUpdate() As Boolean
            Get
                Return Me.m_automaticCacheUpdate
            End Get
            Set(ByVal value As Boolean)
                Me.m_automaticCacheUpdate = value
            End Set
        End Property

#End Region

#Region "Private Methods"

        Private Sub Execute(ByVal bw As System.IO.BinaryWriter)
            ' The total count is written before any command, so the command loop must write
            ' exactly that many commands.
            bw.Write(Me.scriptGuid)
            bw.Write(Me.scriptHistory.Count)
            ' Commands are written in batches of at most 1000, and each batch is removed once
            ' written, because an ArrayList cannot be changed during For Each. Example: 2500
            ' commands are written as 1000, 1000 and 500.
            While Me.scriptHistory.Count > 0
                Dim i As Integer = 0
                For Each c As Command In Me.scriptHistory
                    If (i >= 1000) Then Exit For
                    c.WriteTo(bw)
                    i += 1
                Next
                Me.scriptHistory.RemoveRange(0, i)
            End While
            ' Sets a new header guid only when transactions are still open and none is set.
            If Me.openTransactions.Count > 0 AndAlso Me.scriptGuid = "" Then Me.scriptGuid = System.Guid.NewGuid.ToString
        End Sub

        ''' <summary>
        ''' Every Add method ends up here, so this is the one place where the size estimate grows
        ''' and where automatic forwarding is checked.
        ''' </summary>
        Private Sub AddCommand(ByVal cmd As Command)
            Me.scriptHistory.Add(cmd)
            Me.scriptSize += cmd.EstimatedSize()
            ' Controlla se è necessario trasferire i comandi al server. Serve per evitare di trasferire all'interno di una transazione
            If m_ExecOnServer AndAlso _
            MustForward() Then
                Forward()
            End If
        End Sub

        Private Function MustForward() As Boolean
            ' An open IF block is never split, so its closing ENDIF ends up in the same block as
            ' the IF.
            If conditions.Count > 0 Then Return False
            ' Example: with the default BlockSize of 10000, adding the 10000th command triggers a
            ' forward.
            If scriptHistory.Count >= m_ExecOnServerBlockSize Then
                ' è raggiunta la dimensione massima del blocco
                Return True
            End If
            ' A block is also forwarded once its estimated size passes 10,000,000 bytes, whatever
            ' the number of commands.
            If scriptSize > 10000000 Then Return True
            Return False
        End Function

#Region "Forward"

        ''' <summary>
        ''' Serializes the current commands, with a count and no header or trailer, into a byte
        ''' array and stores it on the server through a separate helper script: one row in
        ''' tbw2DBScripts tagged with this script's forward guid, then a stored procedure call that
        ''' receives the bytes and the new row id. Each block gets its own row under the same guid,
        ''' and ExecDBS later names that guid.
        ''' </summary>
        Private Sub Forward()
            If m_ExecOnServer AndAlso Me.scriptHistory.Count <> 0 Then
                If m_ExecOnServerGuid = "" Then
                    m_ExecOnServerGuid = System.Guid.NewGuid.ToString
                End If
                ' The helper script has ExecuteOnServer False, so its own Execute never calls back
                ' into forwarding.
                Dim bl As New DBScript(m_portal) With {
                    .AutomaticCacheUpdate = False
                }
                ' With the default timeout this gives 330000.
                bl.Timeout = bl.Timeout + 300000
                Dim ms As New System.IO.MemoryStream(scriptHistory.Count * 50 + Me.scriptSize)
                Dim bw As New System.IO.BinaryWriter(ms)
                bw.Write(scriptHistory.Count)
                For Each c As Command In Me.scriptHistory
                    c.WriteTo(bw)
                Next
                ' The bytes are taken before the writer closes the stream, then the history and
                ' size estimate are reset, as the block is now owned by the helper script.
                Dim buff() As Byte = ms.ToArray()
                bw.Close()
                ms.Close()
                Me.scriptHistory.Clear()
                Me.scriptSize = 0
                bl.AddSQL("INSERT INTO tbw2DBScripts (DBScript_ScriptGuid) VALUES ('" & m_ExecOnServerGuid & "')")
                ' The new row id is returned under the key DBScript and passed to the procedure
                ' through the placeholder [{ResultSet.DBScript.DBScript_ID}].
                bl.AddSelect("DBScript", Me.Portal.DBHelper.SelectLastIdentity("tbw2DBScripts", "DBScript_ID", ""))
                Dim prms As New List(Of KeyValuePair(Of String, Object))
                prms.Add(New KeyValuePair(Of String, Object)("Image", buff))
                prms.Add(New KeyValuePair(Of String, Object)("ID", "[{ResultSet.DBScript.DBScript_ID}]"))
                bl.AddProcedureCall("Forward", "BW2_Images_DBScript_Data", prms)
                ' Runs synchronously, so any exception from storing the block reaches the caller
                ' of the Add method or Execute that triggered it.
                bl.Execute()
                bl.Dispose()
                GC.Collect()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Raises a plain Exception when the script was created as not executable.
        ''' </summary>
        Private Sub CheckIfExecutable()
            If Not Me.Executable Then
                Throw New Exception("not executable")
            End If
        End Sub

        '''<summary>sostituisce le proprietà con in valori corrispondenti. Da sovrascivere se necessario. Attanzione la snostituzione viene elaborata solo all'esecuzione dello script</summary>
        '''<remarks>Ogni chiamata di questo metodo determina un incremento della dimensione dello script. Nella sovrascrittura cercare di ridurre quanto necessario la dimensione dei dati sostituiti</remarks>
        Private Function SubstituteProperties(ByVal sqlStm As String) As String
            Return sqlStm
        End Function

#End Region

        Private Sub AddExecuteFromDB(ByVal guid As String)
            ' The second argument is "1" when results are ignored and empty otherwise, so the
            ' stored blocks follow the IgnoreResult setting that is current when Execute runs.
            If Me.m_IgnoreResults Then
                AddCommand(New StringCommand("ExecDBS", guid, "1"))
            Else
                AddCommand(New StringCommand("ExecDBS", guid, ""))
            End If
        End Sub

#Region "Items"

        ''' <summary>
        ''' Created on the first assignment; until then every read returns Nothing, "" or 0
        ''' depending on the accessor.
        ''' </summary>
        Private m_items As Collections.Hashtable

        ''' <summary>
        ''' Any object can be a key; an unknown key reads as Nothing, as Hashtable returns for a
        ''' missing key.
        ''' </summary>
        Default Public Property Item(ByVal key As Object) As Object
            Get
                If Me.m_items Is Nothing Then
                    Return Nothing
                Else
                    Return Me.m_items(key)
                End If
            End Get
            Set(ByVal Value As Object)
                If Me.m_items Is Nothing Then
                    Me.m_items = New Collections.Hashtable
                End If
                Me.m_items(key) = Value
            End Set
        End Property

        ''' <summary>
        ''' GetResolvedID relies on this: with no items at all it returns "", and a missing key
        ''' gives Nothing, which compares equal to "".
        ''' </summary>
        Public ReadOnly Property StringItem(ByVal key As Object) As String
            Get
                If Me.m_items Is Nothing Then
                    Return ""
                Else
                    Return CStr(Me.m_items(key))
                End If
            End Get
        End Property

        ''' <summary>
        ''' A missing key reads as 0, because CInt(Nothing) is 0; a non-numeric value makes CInt
        ''' throw.
        ''' </summary>
        Public Property IntegerItem(ByVal key As Object) As Integer
            Get
                Return CInt(Me.Item(key))
            End Get
            Set(ByVal Value As Integer)
                Me.Item(key) = Value
            End Set
        End Property

#End Region

#Region " Classi private per la descrizione dei comandi "

#Region " CLASS Command "

        ''' <summary>
        ''' Base of every queued command: it writes a key string that tells the server which layout
        ''' follows, and subclasses append their own fields after it.
        ''' </summary>
        Private Class Command
            Private cmd As String
            Public Sub New(ByVal cmd As String)
                Me.cmd = cmd
            End Sub
            Public ReadOnly Property CmdKey() As String
                Get
                    Return Me.cmd
                End Get
            End Property

            ''' <summary>
            ''' Scrive nello stream il comando
            ''' </summary>
            ''' <param name="bw"></param>
            ''' <remarks></remarks>
            Public Overridable Sub WriteTo(ByVal bw As System.IO.BinaryWriter)
                bw.Write(Me.cmd)
            End Sub
            ''' <summary>
            ''' Restituisce la dimensione stimata dell'istruzione, necessario per il dimensionamento del buffer che ospiterà lo script
            ''' </summary>
            ''' <remarks></remarks>
            Public Overridable Function EstimatedSize() As Integer
                ' Estimate of two bytes per character plus four. Example: "STR" gives 3 * 2 + 4 =
                ' 10.
                Return cmd.Length * 2 + 4
            End Function
        End Class

#End Region

#Region " Class StringCommand "

        ''' <summary>
        ''' Always writes the key and then exactly three strings (command name and two arguments),
        ''' with unused arguments written as empty strings, so the server can read a fixed layout.
        ''' </summary>
        Private Class StringCommand
            Inherits Command
            Protected command As String
            Protected arg1 As String = ""
            Protected arg2 As String = ""
            Public Sub New(ByVal command As String)
                ' The first three constructors always use the key "STR"; the four-argument one
                ' lets a subclass choose another key.
                MyBase.New("STR")
                Me.command = command
            End Sub
            Public Sub New(ByVal command As String, ByVal arg1 As String)
                Me.New(command)
                Me.arg1 = arg1
            End Sub
            Public Sub New(ByVal command As String, ByVal arg1 As String, ByVal arg2 As String)
                Me.New(command)
                Me.arg1 = arg1
                Me.arg2 = arg2
            End Sub
            Public Sub New(ByVal CMD As String, ByVal command As String, ByVal arg1 As String, ByVal arg2 As String)
                MyBase.New(CMD)
                Me.command = command
                Me.arg1 = arg1
                Me.arg2 = arg2
            End Sub
            Public Overrides Sub WriteTo(ByVal bw As System.IO.BinaryWriter)
                MyBase.WriteTo(bw)
                bw.Write(Me.command)
                bw.Write(Me.arg1)
                bw.Write(Me.arg2)
            End Sub
            Public Overrides Function EstimatedSize() As Integer
                ' Example: command "SQL" with arg1 "SELECT 1" gives 10 + (3 + 8 + 0) * 2 + 12 =
                ' 44.
                Return MyBase.EstimatedSize() + (Me.command.Length + Me.arg1.Length + Me.arg2.Length) * 2 + 12
            End Function
        End Class

#End Region

#Region " Class XStringCommand "
        ''' <summary>
        ''' Uses the key "XSTR". After the three strings it writes an Int16 argument count and then
        ''' each value with a type tag: 0 Nothing, 1 string through CStr, 2 byte array with its
        ''' length, 3 Date ticks, 4 Guid bytes, 5 Double, 6 Decimal, 7 Single.
        ''' </summary>
        Private Class XStringCommand
            Inherits StringCommand
            Private args() As Object
            Public Sub New(ByVal command As String, ByVal arg1 As String, ByVal arg2 As String, ByVal ParamArray args() As Object)
                MyBase.New("XSTR", command, arg1, arg2)
                Me.args = args
            End Sub
            Public Overrides Sub WriteTo(ByVal bw As System.IO.BinaryWriter)
                MyBase.WriteTo(bw)
                If Not Me.args Is Nothing Then
                    ' CShort throws an OverflowException for more than 32767 arguments.
                    bw.Write(CShort(Me.args.Length))
                    For i As Integer = 0 To Me.args.GetUpperBound(0)
                        If Me.args(i) Is Nothing Then
                            bw.Write(CByte(0))
                        ElseIf TypeOf Me.args(i) Is Byte() Then
                            bw.Write(CByte(2))
                            bw.Write(CType(Me.args(i), Byte()).Length)
                            bw.Write(CType(Me.args(i), Byte()))
                        ElseIf TypeOf Me.args(i) Is Date Then
                            bw.Write(CByte(3))
                            bw.Write(CDate(Me.args(i)).Ticks)
                        ElseIf TypeOf Me.args(i) Is Guid Then
                            bw.Write(CByte(4))
                            bw.Write(CType(Me.args(i), Guid).ToByteArray)
                        ElseIf TypeOf Me.args(i) Is Double Then
                            bw.Write(CByte(5))
                            bw.Write(CDbl(Me.args(i)))
                        ElseIf TypeOf Me.args(i) Is Decimal Then
                            bw.Write(CByte(6))
                            bw.Write(CDec(Me.args(i)))
                        ElseIf TypeOf Me.args(i) Is Single Then
                            bw.Write(CByte(7))
                            bw.Write(CSng(Me.args(i)))
                        Else
                            ' Any type not listed above is sent as text through CStr, so a type
                            ' that CStr cannot convert throws while the script is being written.
                            bw.Write(CByte(1))
                            bw.Write(CStr(Me.args(i)))
                        End If
                    Next
                Else
                    ' A Nothing array is written as a count of 0, the same as an empty one.
                    bw.Write(CShort(0))
                End If
            End Sub
            ''' <summary>
            ''' Estimate per argument: 1 for Nothing, 5 plus the length for a byte array, 5 for a
            ''' Date, 17 for a Guid; everything else is costed as text. Example: the Double 1.5
            ''' becomes "1.5", giving 1 + 4 + 6 = 11.
            ''' </summary>
            Public Overrides Function EstimatedSize() As Integer
                Dim re As Integer = MyBase.EstimatedSize()
                If Not Me.args Is Nothing Then
                    re += 2
                    For i As Integer = 0 To Me.args.GetUpperBound(0)
                        If Me.args(i) Is Nothing Then
                            re += 1
                        ElseIf TypeOf Me.args(i) Is Byte() Then
                            re += 5 + CType(Me.args(i), Byte()).Length
                        ElseIf TypeOf Me.args(i) Is Date Then
                            re += 5
                        ElseIf TypeOf Me.args(i) Is Guid Then
                            re += 17
                        Else
                            re += 1
                            re += 4 + CStr(Me.args(i)).Length * 2
                        End If
                    Next
                Else
                    re += 2
                End If
                Return re
            End Function
        End Class

#End Region

#Region " Class ProcedureCommand "

        ''' <summary>
        ''' Uses the key "PROC". It writes the result key, the procedure name, an Int32 parameter
        ''' count and then each parameter name with a type tag. These tags differ from
        ''' XStringCommand's: here 7 is Date, 8 is string and 9 is binary.
        ''' </summary>
        Private Class ProcedureCommand
            Inherits Command
            Private key, procName As String
            Private params As List(Of KeyValuePair(Of String, Object))
            Public Sub New(ByVal key As String, ByVal procname As String, ByVal params As List(Of KeyValuePair(Of String, Object)))
                MyBase.New("PROC")
                Me.key = key
                Me.procName = procname
                Me.params = New List(Of KeyValuePair(Of String, Object))
                For Each pair As KeyValuePair(Of String, Object) In params
                    Me.params.Add(New KeyValuePair(Of String, Object)(pair.Key, pair.Value))
                Next
            End Sub
            Public Overrides Sub WriteTo(ByVal bw As System.IO.BinaryWriter)
                MyBase.WriteTo(bw)
                bw.Write(Me.key)
                bw.Write(Me.procName)
                bw.Write(Me.params.Count)
                For Each pair As KeyValuePair(Of String, Object) In Me.params
                    Dim value As Object = pair.Value

                    bw.Write(pair.Key)
                    If value Is Nothing Then
                        ' Nothing is sent as a binary value of length 0, the same form as an empty
                        ' byte array.
                        bw.Write(CByte(9))
                        bw.Write(0)
                    ElseIf TypeOf value Is Byte() Then
                        Dim vals() As Byte = CType(value, Byte())
                        bw.Write(CByte(9))
                        bw.Write(vals.Length)
                        bw.Write(CType(value, Byte()))
                    ElseIf TypeOf value Is String Then
                        bw.Write(CByte(8))
                        bw.Write(CStr(value))
                    ElseIf value.GetType() Is GetType(Guid) Then
                        bw.Write(CByte(10))
                        bw.Write(CType(value, Guid).ToByteArray)
                    ElseIf value.GetType() Is GetType(Long) Then
                        bw.Write(CByte(0))
                        bw.Write(CLng(value))
                    ElseIf value.GetType() Is GetType(Integer) Then
                        bw.Write(CByte(1))
                        bw.Write(CInt(value))
                    ElseIf value.GetType() Is GetType(Double) Then
                        bw.Write(CByte(5))
                        bw.Write(CDbl(value))
                    ElseIf value.GetType() Is GetType(Date) Then
                        bw.Write(CByte(7))
                        bw.Write(CDate(value).Ticks)
                    ElseIf value.GetType() Is GetType(Decimal) Then
                        bw.Write(CByte(6))
                        bw.Write(CDec(value))
                    Else
                        bw.Write(CByte(8))
                        bw.Write(value.ToString)
                    End If

                Next
            End Sub
            ''' <summary>
            ''' Estimate: fixed sizes for the numeric types, the Guid and the Date, 5 plus the
            ''' length for binary data, and 5 plus two bytes per character for text. Example: the
            ''' Forward call's key "Forward" costs 7 * 2 + 4 = 18 and the procedure name of 24
            ''' characters costs 52.
            ''' </summary>
            Public Overrides Function EstimatedSize() As Integer
                Dim re As Integer = MyBase.EstimatedSize()
                re += (Me.key.Length * 2 + 4)
                re += (Me.procName.Length * 2 + 4)
                re += 4
                For Each pair As KeyValuePair(Of String, Object) In Me.params
                    Dim value As Object = pair.Value
                    re += (pair.Key.Length * 2 + 4)
                    If value Is Nothing Then
                        re += 5
                    ElseIf TypeOf value Is Byte() Then
                        Dim vals() As Byte = CType(value, Byte())
                        re += 5 + vals.Length
                    ElseIf TypeOf value Is String Then
                        re += 1 + CStr(value).Length * 2 + 4
                    ElseIf value.GetType() Is GetType(Guid) Then
                        re += 17
                    ElseIf value.GetType() Is GetType(Long) Then
                        re += 9
                    ElseIf value.GetType() Is GetType(Integer) Then
                        re += 5
                    ElseIf value.GetType() Is GetType(Double) Then
                        re += 9
                    ElseIf value.GetType() Is GetType(Date) Then
                        re += 9
                    ElseIf value.GetType() Is GetType(Decimal) Then
                        re += 17
                    Else
                        re += 1 + value.ToString.Length * 2 + 4
                    End If
                Next
                Return re
            End Function
        End Class

#End Region

#End Region

        ''' <summary>
        ''' Running estimate used by MustForward and the buffer sizing; Forward resets it to 0.
        ''' </summary>
        Private scriptSize As Integer = 0

#End Region

#Region " Async "

        ''' <summary>
        ''' Versione asincrona del metodo <see cref="Execute"/>.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Async Function ExecuteAsync(ByVal cancelToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of ResultSet)
            CheckOpenTransaction()
            CacheUpdate()
            Forward()
            If m_ExecOnServer AndAlso m_ExecOnServerGuid <> "" Then
                Me.AddExecuteFromDB(m_ExecOnServerGuid)
            End If

            'Ottiene i messaggi presenti in coda e registra in tabella ServerLog
            Dim messagesToStore As List(Of Nortavex.Diagnostics.LogStruct) = m_portal.Trace.GetMessagesToStore
            Me.ToStoreMessage(messagesToStore)
            WriteStatistics()

            ' Costruisce il flusso di dati da inviare al server
            Dim estimateSize As Integer = scriptSize
            If estimateSize < 100000 Then estimateSize = 100000
            Dim ms As New System.IO.MemoryStream(Me.scriptHistory.Count * 50 + estimateSize)
            Dim bw As New System.IO.BinaryWriter(ms, New System.Text.UTF8Encoding(False, False))
            Me.Execute(bw)
            Me.scriptGuid = ""
            bw.Write(Me.scriptGuid)
            bw.Close()
            ms.Close()

            ' Trasferisce al server i comandi da eseguire
            Dim rs As ResultSet = Await RequestToServerAsync(Me.m_portal, ms, messagesToStore, cancelToken)
            ' Elabora le informazioni provenineti dal server
            Me.HandleResponseFromServer(rs)
            Return rs
        End Function

        ''' <summary>
        ''' Versione asincrona del metodo <see cref="RequestToServer(Portal, System.IO.MemoryStream, List(Of Nortavex.Diagnostics.LogStruct))"/>.
        ''' </summary>
        ''' <param name="portal"></param>
        ''' <param name="ms"></param>
        ''' <param name="messagesToStore"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Async Function RequestToServerAsync(portal As Portal, ms As System.IO.MemoryStream, messagesToStore As List(Of Nortavex.Diagnostics.LogStruct), ByVal cancelToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of ResultSet)
            Dim dbscriptMessage As Messages.DBScriptMessage = Nothing

            If Me.m_CompressReponse Then
                dbscriptMessage = New Messages.DBScriptMessage(portal, Me.maxCacheVersion, ms.ToArray(), 1)
            Else
                dbscriptMessage = New Messages.DBScriptMessage(portal, Me.maxCacheVersion, ms.ToArray())
            End If
            dbscriptMessage.ScriptTimeout = Me.m_timeout
            Try
                Await dbscriptMessage.RequestAsync(cancelToken)
            Catch ex As PelriVexException
                If Not messagesToStore Is Nothing Then m_portal.Trace.PutMessagesBack(messagesToStore)
                Try
                    If TypeOf ex.Mark Is String AndAlso CStr(ex.Mark) <> "" Then
                        ex.Mark = marks(CInt(ex.Mark))
                    Else
                        ex.Mark = ""
                    End If
                Catch
                    ex.Mark = ""
                End Try
                Throw ex
            End Try
            ' As in the synchronous version, these are reset only when the request completes
            ' without an exception.
            Me.m_ClosedItemIds = Nothing
            Me.m_ExecOnServerGuid = ""
            Return dbscriptMessage.ResultSet
        End Function

#End Region

#End Region

    End Class
End Namespace
