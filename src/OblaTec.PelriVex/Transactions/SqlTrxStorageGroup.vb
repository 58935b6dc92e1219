' Runs SQL Server statements over slots, each made of a connection, an optional transaction and an
' optional reader, held in three index-aligned arrays that are declared with a single slot. Open
' retries OpenOnce with growing waits. OpenOnce connects every slot, falls back to a failover
' string on SQL error 4060, and then applies the stored isolation level or SERIALIZABLE. Begin
' starts one transaction per slot, the Execute overloads write to slots chosen by overload or
' StorageRestriction, and Commit or Rollback end the transactions. Reads use slot 0 and pass
' through TransformSelect, which prefixes string literals with N.
Imports OblaTec.BW2Global
Imports System.Data.SqlClient

Namespace Transactions
''' <summary>
''' Defines a microsoft sql server storage with an opened transaction
''' </summary>
Public Class SqlTrxStorageGroup : Implements StorageGroup, IIsolationLevelSupport 

    Public ReadOnly Property ConnectString() As String Implements StorageGroup.ConnectString
        Get
            Return m_connstr
        End Get
    End Property


    ''' <summary>
    ''' The first CRLF-separated line is the primary connection string and the second, if present,
    ''' the failover. Without a second line the failover stays Nothing, which VB treats as equal to
    ''' "", so no failover is tried. The loop clears every slot of the three arrays.
    ''' </summary>
    Sub New(ByVal connstr As String, ByVal sgi As StorageGroupInfo)
        m_sgi = sgi
        Dim strs As String() = Split(connstr, vbCrLf)
        m_connstr = strs(0)
        If (strs.Length > 1) Then
            m_connstrFailover = strs(1)
        End If
        For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
            m_DataReader(i) = Nothing
            m_WriteTransactions(i) = Nothing
            m_WriteConnections(i) = Nothing
        Next
    End Sub

    Private Sub logError(ByVal s As String)
        m_sgi.LogError("SqlTrxStorageGroup error: " + s)
    End Sub

    Public Sub Open() Implements StorageGroup.Open
        ' Allows four attempts in all: after the first three failures it waits 15 s, 30 s and 60
        ' s, then logs and rethrows the fourth failure.
        Dim retry As Integer = 4
        While retry > 0
            Try
                OpenOnce()
                retry = 0
            Catch ex As Exception
                retry -= 1
                If retry > 0 Then
                    Dim delay As Integer = 0
                    If retry = 3 Then
                        delay = 15000
                    ElseIf retry = 2 Then
                        delay = 30000
                    ElseIf retry = 1 Then
                        delay = 60000
                    End If
                    m_sgi.LogError("SqlTrxStorageGroup: Connect to database failed, next retry in " + CStr(delay / 1000) + "s, Detail: " + ex.ToString())
                    System.Threading.Thread.Sleep(delay)
                Else
                    m_sgi.LogError("SqlTrxStorageGroup: Connect to database failed (no further retries), Detail: " + ex.ToString())
                    Throw
                End If
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Opens each slot in index order on the primary string and switches that slot to the failover
    ''' string only for SqlException number 4060 when a failover string exists. A successful
    ''' failover is reported to m_sgi.FailoverTo with the connect info. Does nothing while m_isopen
    ''' is True.
    ''' </summary>
    Private Sub OpenOnce()
        If Not (m_isopen) Then
            For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)

                Try
                    m_WriteConnections(i) = New SqlConnection(m_connstr)
                    m_WriteConnections(i).Open()
                Catch se As SqlException When se.Number = 4060 AndAlso m_connstrFailover <> ""
                    If Not m_WriteConnections(i) Is Nothing Then
                        m_WriteConnections(i).Dispose()
                        m_WriteConnections(i) = Nothing
                    End If
                    Try
                        m_WriteConnections(i) = New SqlConnection(m_connstrFailover)
                        m_WriteConnections(i).Open()
                        Dim conninfo As String = ServerTransactionContext.GetConnectInfo(m_WriteConnections(i))
                        m_sgi.FailoverTo(m_connstrFailover, conninfo)
                    Catch ex As Exception
                        If Not m_WriteConnections(i) Is Nothing Then
                            m_WriteConnections(i).Dispose()
                            m_WriteConnections(i) = Nothing
                        End If
                        ' Counts i back down so that every slot opened before the failing one is
                        ' closed and disposed; no slot connection stays open when the exception
                        ' leaves.
                        While i > 0
                            i = i - 1
                            m_WriteConnections(i).Close()
                            m_WriteConnections(i).Dispose()
                            m_WriteConnections(i) = Nothing
                        End While
                        Throw New BW2Exception("Can't connect to DB", ex)
                    End Try
                Catch ex As Exception
                    If Not m_WriteConnections(i) Is Nothing Then
                        m_WriteConnections(i).Dispose()
                        m_WriteConnections(i) = Nothing
                    End If
                    While i > 0
                        i = i - 1
                        m_WriteConnections(i).Close()
                        m_WriteConnections(i).Dispose()
                        m_WriteConnections(i) = Nothing
                    End While
                    Throw New BW2Exception("Can't connect to DB", ex)
                End Try
            Next
            ' Must be set before the SET statements below, because Execute calls AssureOpen, and
            ' with the flag still False that would re-enter Open. Begin opens before it starts
            ' transactions, so these statements run on the bare connections.
            m_isopen = True
            If m_isolevel <> "" Then
                Try
                    ' The level must match one of the five names, ignoring case and surrounding
                    ' spaces. An unknown level or any other error in this block falls into the
                    ' empty Catch, so the open still succeeds with no SET statement issued.
                    If Not IsKnownIsolationLevel(m_isolevel) Then Throw New BW2Exception("Unsupported isolation level")
                    Dim dbname As String = m_WriteConnections(0).Database
                    If String.Equals(m_isolevel, "SNAPSHOT", StringComparison.InvariantCultureIgnoreCase) Then
                        ' Snapshot support is attempted once per database name and remembered in
                        ' Application.CustomData under "<db>.SNAPSHOT". The key is written as
                        ' False before the ALTER, so a failed or skipped attempt is not repeated.
                        ' Only a successful ALTER on SQL Server makes it True, and only then is
                        ' SNAPSHOT requested.
                        If Not (m_sgi.Application.CustomData.ContainsKey(dbname + ".SNAPSHOT")) Then
                            m_sgi.Application.CustomData(dbname + ".SNAPSHOT") = False
                            Try
                                If m_sgi.IsSQLServer() Then
                                    ' Closing brackets in the name are doubled so that it stays
                                    ' inside the brackets; for example, a database named a]b
                                    ' becomes [a]]b].
                                    Execute("ALTER DATABASE [" + dbname.Replace("]", "]]") + "] SET ALLOW_SNAPSHOT_ISOLATION ON")
                                    m_sgi.Application.CustomData(dbname + ".SNAPSHOT") = True
                                End If
                            Catch ex As Exception
                                m_sgi.LogError("Failed: ""ALTER DATABASE [" + dbname.Replace("]", "]]") + "] SET ALLOW_SNAPSHOT_ISOLATION ON"": " + ex.Message)
                            End Try
                        End If
                        If CType(m_sgi.Application.CustomData(dbname + ".SNAPSHOT"), Boolean) Then
                            Execute("SET TRANSACTION ISOLATION LEVEL " + m_isolevel)
                        End If
                    Else
                        Execute("SET TRANSACTION ISOLATION LEVEL " + m_isolevel)
                    End If
                Catch
                End Try
            Else
                ' With no stored level, every open requests SERIALIZABLE.
                Execute("SET TRANSACTION ISOLATION LEVEL SERIALIZABLE")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Trims the input and ignores case, so " read committed " is accepted.
    ''' </summary>
    Private Shared Function IsKnownIsolationLevel(ByVal level As String) As Boolean
        Dim known As String() = {"READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SNAPSHOT", "SERIALIZABLE"}
        Return Array.Exists(known, Function(k) String.Equals(k, level.Trim(), StringComparison.InvariantCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' Clears the isolation level first, so a level must be set again before the next open.
    ''' Transactions are disposed only while m_inTrx is True, because Commit and Rollback already
    ''' set their slots to Nothing. The Finally resets both flags even when a close throws, so the
    ''' next AssureOpen reopens.
    ''' </summary>
    Public Sub Close() Implements StorageGroup.Close
        m_isolevel = ""
        Try
            For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
                If Not (m_DataReader(i) Is Nothing) Then
                    m_DataReader(i).Close()
                    m_DataReader(i).Dispose()
                    m_DataReader(i) = Nothing
                End If
                If (m_inTrx AndAlso Not (m_WriteTransactions(i) Is Nothing)) Then
                    m_WriteTransactions(i).Dispose()
                    m_WriteTransactions(i) = Nothing
                End If
                If Not (m_WriteConnections(i) Is Nothing) Then
                    If m_WriteConnections(i).State <> ConnectionState.Closed Then
                        m_WriteConnections(i).Close()
                    End If
                    m_WriteConnections(i).Dispose()
                    m_WriteConnections(i) = Nothing
                End If
            Next
        Finally
            m_isopen = False
            m_inTrx = False
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when the group is already open and inside a transaction. Otherwise it opens on
    ''' demand, which applies the isolation level, and starts one transaction per slot; later
    ''' commands on a slot are bound to that slot's transaction.
    ''' </summary>
    Public Sub Begin() Implements StorageGroup.Begin
        If (Not (m_isopen) OrElse Not (m_inTrx)) Then
            AssureOpen()
            For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
                m_WriteTransactions(i) = m_WriteConnections(i).BeginTransaction
            Next
            m_inTrx = True
        End If
    End Sub

    ''' <summary>
    ''' Entries with the same index belong to the same slot. The arrays are declared with upper
    ''' bound 0, so every loop over them covers slot 0 alone.
    ''' </summary>
    Private m_WriteConnections(0) As IDbConnection
    Private m_WriteTransactions(0) As IDbTransaction
    Private m_DataReader(0) As IDataReader
    Dim m_connstr As String
    Dim m_connstrFailover As String
    ''' <summary>
    ''' m_isopen guards OpenOnce; m_inTrx tells whether the slot transactions are live, and it
    ''' decides whether commands are bound to them.
    ''' </summary>
    Private m_isopen As Boolean
    Private m_inTrx As Boolean
    ''' <summary>
    ''' Holds the row count of the most recent ExecuteNonQuery; when a statement runs on several
    ''' slots, it keeps the count from the last slot.
    ''' </summary>
    Private m_rowcount As Integer
    Private m_cmdTimeout As Integer = 60
    Private m_sgi As StorageGroupInfo = Nothing

    ''' <summary>
    ''' Does nothing outside a transaction. The connections stay open, and later commands run
    ''' without a transaction until Begin is called again.
    ''' </summary>
    Public Sub Rollback() Implements StorageGroup.Rollback
        If (m_inTrx) Then
            For i As Integer = 0 To m_WriteTransactions.GetUpperBound(0)
                If Not (m_WriteTransactions(i) Is Nothing) Then
                    m_WriteTransactions(i).Rollback()
                    m_WriteTransactions(i) = Nothing
                End If
            Next
            m_inTrx = False
        End If
    End Sub
    ''' <summary>
    ''' Commits the slots in index order, then disposes and clears each transaction.
    ''' </summary>
    Public Sub Commit() Implements StorageGroup.Commit
        If (m_inTrx) Then
            For i As Integer = 0 To m_WriteTransactions.GetUpperBound(0)
                If Not (m_WriteTransactions(i) Is Nothing) Then
                    m_WriteTransactions(i).Commit()
                    m_WriteTransactions(i).Dispose()
                    m_WriteTransactions(i) = Nothing
                End If
            Next
            m_inTrx = False
        End If
    End Sub
    Public Function WillExecute(ByVal rest As StorageRestriction) As Boolean Implements StorageGroup.WillExecute
        ' True for Unrestricted and LeadingStorage; any other restriction is only carried out when secondary
        ' slots exist.
        Return (rest = StorageRestriction.Unrestricted OrElse rest = StorageRestriction.LeadingStorage OrElse m_WriteConnections.GetLength(0) > 1)
    End Function

    Public Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction) Implements StorageGroup.Execute
        AssureOpen()
        ' Unrestricted runs on every slot and LeadingStorage on slot 0 only. Any other restriction runs on
        ' slots 1 and up, which does nothing with a single slot.
        If (rest = StorageRestriction.Unrestricted) Then
            Execute(Statement)
            Return
        End If
        If (rest = StorageRestriction.LeadingStorage) Then
            Dim dbcmd As SqlCommand
            If m_inTrx Then
                dbcmd = New SqlCommand(Statement, CType(m_WriteConnections(0), SqlConnection), CType(m_WriteTransactions(0), SqlTransaction))
            Else
                dbcmd = New SqlCommand(Statement, CType(m_WriteConnections(0), SqlConnection))
            End If
            dbcmd.CommandTimeout = CommandTimeout
            m_rowcount = dbcmd.ExecuteNonQuery()
            Return
        End If
        If (m_WriteConnections.GetLength(0) > 1) Then
            For i As Integer = 1 To m_WriteConnections.GetUpperBound(0)
                Dim dbcmd As SqlCommand
                If m_inTrx Then
                    dbcmd = New SqlCommand(Statement, CType(m_WriteConnections(i), SqlConnection), CType(m_WriteTransactions(i), SqlTransaction))
                Else
                    dbcmd = New SqlCommand(Statement, CType(m_WriteConnections(i), SqlConnection))
                End If
                dbcmd.CommandTimeout = CommandTimeout
                m_rowcount = dbcmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the same text on every slot in index order, under the slot's transaction while m_inTrx
    ''' is True. An exception on one slot stops the loop, and the earlier slots have already
    ''' executed.
    ''' </summary>
    Public Sub Execute(ByVal Statement As String) Implements StorageGroup.Execute
        AssureOpen()
        For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
            Dim dbcmd As SqlCommand
            If m_inTrx Then
                dbcmd = New SqlCommand(Statement, CType(m_WriteConnections(i), SqlConnection), CType(m_WriteTransactions(i), SqlTransaction))
            Else
                dbcmd = New SqlCommand(Statement, CType(m_WriteConnections(i), SqlConnection))
            End If
            dbcmd.CommandTimeout = CommandTimeout
            m_rowcount = dbcmd.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Builds a new command per slot. Each key gets an "@" prefix, Nothing values are sent as
    ''' DBNull, byte arrays are typed SqlDbType.Image, and other values get no explicit type. params
    ''' must not be Nothing, because it is enumerated without a check.
    ''' </summary>
    Public Sub Execute(ByVal procedureName As String, ByVal params As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)), ByVal rest As StorageRestriction) Implements StorageGroup.Execute
        AssureOpen()
        Try
            Dim dbcmd As SqlCommand
            Dim StartIdx As Integer = 0
            Dim StopIdx As Integer = 0
            ' LeadingStorage leaves both bounds at 0. NonLeadingStorage starts at slot 1 and returns at
            ' once when only slot 0 exists.
            If rest <> StorageRestriction.LeadingStorage Then
                StopIdx = m_WriteConnections.GetUpperBound(0)
                If (rest = StorageRestriction.NonLeadingStorage) Then
                    If StopIdx = 0 Then Return
                    StartIdx = 1
                End If
            End If
            For i As Integer = StartIdx To StopIdx
                If m_inTrx Then
                    dbcmd = New SqlCommand(procedureName, CType(m_WriteConnections(i), SqlConnection), CType(m_WriteTransactions(i), SqlTransaction))
                Else
                    dbcmd = New SqlCommand(procedureName, CType(m_WriteConnections(i), SqlConnection))
                End If
                dbcmd.CommandTimeout = CommandTimeout
                dbcmd.CommandType = CommandType.StoredProcedure
                Dim it As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)).Enumerator = params.GetEnumerator()
                While (it.MoveNext())
                    With it.Current
                        Dim sName As String = "@" + .Key
                        Dim param As SqlParameter = dbcmd.CreateParameter()
                        param.ParameterName = sName
                        param.Value = If(.Value Is Nothing, DBNull.Value, .Value)
                        param.Direction = System.Data.ParameterDirection.Input
                        If TypeOf (.Value) Is Byte() Then param.SqlDbType = SqlDbType.Image
                        dbcmd.Parameters.Add(param)
                    End With
                End While
                m_rowcount = dbcmd.ExecuteNonQuery()
            Next
        Catch ex As SqlException
            logError(ex.Message)
            logError(ex.StackTrace)
            logError("StoredProcedure: " + procedureName)
            Dim it As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)).Enumerator = params.GetEnumerator()
            While (it.MoveNext())
                With it.Current
                    Dim sName As String = "@" + .Key
                    If (TypeOf (.Value) Is Byte()) Then
                        logError(sName + " = byte(" + CStr(CType(.Value, Byte()).Length) + ")")
                    ElseIf ((.Value Is Nothing)) Then
                        logError(sName + " = null")
                    Else
                        logError(sName + " = " + .Value.ToString() + " {" + .Value.GetType().Name + "}")
                    End If
                End With
            End While
            Throw
        End Try
    End Sub
    
    ''' <summary>
    ''' Accepts only stored-procedure commands. The same command object is pointed at each slot's
    ''' connection and transaction in turn, so afterwards it stays attached to the last slot;
    ''' outside a transaction, the slot's transaction is Nothing.
    ''' </summary>
    Public Sub Execute(ByVal sp As IDbCommand) Implements StorageGroup.Execute
        AssureOpen()
        If sp.CommandType <> CommandType.StoredProcedure Then Throw New BW2Exception("only stored procedures accepted !")
        sp.CommandTimeout = CommandTimeout
        For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
            sp.Connection = m_WriteConnections(i)
            sp.Transaction = m_WriteTransactions(i)
            m_rowcount = sp.ExecuteNonQuery
        Next
    End Sub
    ''' <summary>
    ''' Reads on slot 0, with its transaction when one is open, after TransformSelect has rewritten
    ''' the text. SingleResult requests only the first result set. The reader is kept in
    ''' m_DataReader(0) so that CloseDataReader or Close can release it.
    ''' </summary>
    Public Overridable Function GetDataReader(ByVal Statement As String) As IDataReader Implements StorageGroup.GetDataReader
        AssureOpen()
        Dim dbp As IDbCommand = m_WriteConnections(0).CreateCommand()
        dbp.CommandText = TransformSelect(Statement)
        dbp.Connection = m_WriteConnections(0)
        If (m_inTrx) Then
            dbp.Transaction = m_WriteTransactions(0)
        End If
        dbp.CommandTimeout = CommandTimeout
        m_DataReader(0) = dbp.ExecuteReader(CommandBehavior.SingleResult)
        Return m_DataReader(0)
    End Function
    ''' <summary>
    ''' Unlike Close, this leaves connections and transactions open, so a transaction can continue
    ''' after a read.
    ''' </summary>
    Public Sub CloseDataReader() Implements StorageGroup.CloseDataReader
        For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
            If Not (m_DataReader(i) Is Nothing) Then
                m_DataReader(i).Close()
                m_DataReader(i).Dispose()
                m_DataReader(i) = Nothing
            End If
        Next
    End Sub
    Private Sub AssureOpen()
        If Not (m_isopen) Then
            Open()
        End If
    End Sub

    Public ReadOnly Property AffectedRowCount() As Integer Implements StorageGroup.AffectedRowCount
        Get
            Return m_rowcount
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 60 seconds and is read each time a command is built or executed, so a new value
    ''' affects only later commands.
    ''' </summary>
    Public Property CommandTimeout As Integer Implements StorageGroup.CommandTimeout
        Get
            Return m_cmdTimeout
        End Get
        Set(value As Integer)
            m_cmdTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' The loop returns during its first pass, so the command comes from slot 0 and is bound to
    ''' slot 0's transaction while m_inTrx is True. Return Nothing could be reached only with no
    ''' slots.
    ''' </summary>
    Public Function CreateDBCommand() As IDbCommand Implements StorageGroup.CreateDBCommand
        AssureOpen()
        Dim dbc As IDbCommand
        For i As Integer = 0 To m_WriteConnections.GetUpperBound(0)
            dbc = m_WriteConnections(i).CreateCommand()
            If m_inTrx Then dbc.Transaction = m_WriteTransactions(i)
            dbc.CommandTimeout = CommandTimeout
            Return dbc
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Chooses the DbType from the runtime type of v. Nothing becomes DBNull with DbType.Object,
    ''' and types not listed here, such as Int16 or Byte, also get DbType.Object.
    ''' </summary>
    Private Sub SetParam(ByVal p As IDataParameter, ByVal v As Object)
        p.Value = v
        If (v Is Nothing) Then
            p.Value = DBNull.Value
            p.DbType = System.Data.DbType.Object
        ElseIf (TypeOf (v) Is Guid) Then
            p.DbType = System.Data.DbType.Guid
        ElseIf (TypeOf (v) Is String) Then
            p.DbType = System.Data.DbType.String
        ElseIf (TypeOf (v) Is Date) Then
            p.DbType = System.Data.DbType.DateTime
        ElseIf (TypeOf (v) Is Byte()) Then
            p.DbType = System.Data.DbType.Binary
        ElseIf (TypeOf (v) Is Int32) Then
            p.DbType = System.Data.DbType.Int32
        ElseIf (TypeOf (v) Is Int64) Then
            p.DbType = System.Data.DbType.Int64
        ElseIf (TypeOf (v) Is Decimal) Then
            p.DbType = System.Data.DbType.Decimal
        ElseIf (TypeOf (v) Is Double) Then
            p.DbType = System.Data.DbType.Double
        ElseIf (TypeOf (v) Is Single) Then
            p.DbType = System.Data.DbType.Single
        ElseIf (TypeOf (v) Is Boolean) Then
            p.DbType = System.Data.DbType.Boolean
        Else
            p.DbType = System.Data.DbType.Object
        End If
    End Sub

    Public Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction, ByVal ParamArray params() As Object) Implements StorageGroup.Execute
        Dim command As IDbCommand = CreateDBCommand()
        command.CommandText = Statement
        If Not params Is Nothing Then
            For i As Integer = 0 To params.GetUpperBound(0)
                Dim p As IDataParameter = command.CreateParameter()
                p.Direction = ParameterDirection.Input
                p.ParameterName = "@" + CStr(i + 1)
                SetParam(p, params(i))
                command.Parameters.Add(p)
            Next
        End If
        m_rowcount = command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Works like the single-argument form, plus positional parameters named "1", "2", ... typed by
    ''' SetParam; a Nothing array adds none.
    ''' </summary>
    Public Function GetDataReader(ByVal Statement As String, ByVal ParamArray params() As Object) As IDataReader Implements StorageGroup.GetDataReader
        AssureOpen()
        Dim dbp As IDbCommand = m_WriteConnections(0).CreateCommand()
        dbp.CommandText = TransformSelect(Statement)
        dbp.Connection = m_WriteConnections(0)
        If m_inTrx Then
            dbp.Transaction = m_WriteTransactions(0)
        End If
        If Not params Is Nothing Then
            For i As Integer = 0 To params.GetUpperBound(0)
                Dim p As IDataParameter = dbp.CreateParameter()
                p.Direction = ParameterDirection.Input
                p.ParameterName = CStr(i + 1)
                SetParam(p, params(i))
                dbp.Parameters.Add(p)
            Next
        End If
        dbp.CommandTimeout = CommandTimeout
        m_DataReader(0) = dbp.ExecuteReader(CommandBehavior.SingleResult)
        Return m_DataReader(0)
    End Function

    ''' <summary>
    ''' Returns True when the text before pos, once trailing whitespace is skipped, ends with
    ''' SearchText, ignoring case. For "x LIKE  'a'" with pos 8, it skips back to 6 and compares
    ''' characters 2 to 5 with "LIKE", giving True.
    ''' </summary>
    Private Function SearchBackward(ByVal s As String, ByVal pos As Integer, ByVal SearchText As String) As Boolean
        If pos = 0 OrElse pos < SearchText.Length Then Return False
        While (pos > 0 AndAlso Char.IsWhiteSpace(s, pos - 1))
            pos -= 1
        End While
        If pos < SearchText.Length Then
            Return False
        End If
        Return String.Compare(SearchText, 0, s, pos - SearchText.Length, SearchText.Length, True) = 0
    End Function

    'TURN 'constant' into N'constant' in SQL statements for SQL Server
    Private Function TransformSelect(ByVal Statement As String) As String
        ' The builder is created only at the first quote, so a statement without quotes comes back
        ' unchanged. Each pass copies the text from rlst up to the opening quote, writes N, copies
        ' the literal through its closing quote and moves rlst past it. A doubled quote counts as
        ' part of the literal, so a='x''y' becomes a=N'x''y'.
        Dim sb As System.Text.StringBuilder = Nothing
        Dim rpos As Integer = 0
        Dim rlst As Integer = 0
        While (True)
            rpos = Statement.IndexOf("'"c, rlst)

            If rpos >= 0 Then
                If sb Is Nothing Then sb = New System.Text.StringBuilder()
                sb.Append(Statement, rlst, rpos - rlst)
                sb.Append("N"c)
                ' In a LIKE pattern, a quote between [ and ] belongs to a character set, so
                ' bracket groups are skipped while looking for the closing quote: a LIKE 'x[']y'
                ' becomes a LIKE N'x[']y'.
                If SearchBackward(Statement, rpos, "LIKE") Then
                    'Find first special characters in LIKE constant
                    Dim p As Integer = Statement.IndexOfAny("'[".ToCharArray(), rpos + 1)
                    While p > 0
                        If Statement.Chars(p) = "["c Then
                            p = Statement.IndexOf("]"c, p + 1)
                            If p > 0 Then p = Statement.IndexOfAny("'[".ToCharArray(), p + 1)
                        ElseIf p + 1 < Statement.Length AndAlso Statement.Chars(p + 1) = "'"c Then
                            p = Statement.IndexOfAny("'[".ToCharArray(), p + 2)
                        Else
                            If p < 0 Then Exit While
                            sb.Append(Statement, rpos, p + 1 - rpos)
                            rlst = p + 1
                            Exit While
                        End If
                    End While
                    ' When no closing quote is found, here or in the plain search below, the
                    ' original statement is returned without any rewriting.
                    If p <> -1 Then Continue While
                    Return Statement
                End If
                Dim p2 As Integer = Statement.IndexOf("'"c, rpos + 1)
                While p2 > 0
                    If p2 + 1 < Statement.Length AndAlso Statement.Chars(p2 + 1) = "'"c Then
                        p2 = Statement.IndexOf("'"c, p2 + 2)
                    Else
                        If p2 < 0 Then Exit While
                        sb.Append(Statement, rpos, p2 + 1 - rpos)
                        rlst = p2 + 1
                        Exit While
                    End If
                End While
                If p2 < 0 Then Return Statement
                Continue While
            End If
            Exit While
        End While
        If Not sb Is Nothing Then
            sb.Append(Statement, rlst, Statement.Length - rlst)
            Statement = sb.ToString()
        End If
        Return Statement
    End Function

    ''' <summary>
    ''' Only stores the level. It takes effect at the next OpenOnce, and Close clears it, so setting
    ''' it on an open group has no effect until the group is closed and reopened.
    ''' </summary>
    Protected Sub SetIsolationLevel(ByVal level As String)
        m_isolevel = level
    End Sub

    Protected Function GetIsolationLevel() As String
        Return m_isolevel
    End Function

    ''' <summary>
    ''' An empty value makes OpenOnce issue SERIALIZABLE.
    ''' </summary>
    Private m_isolevel As String = ""

    Public Property IsolationLevel As String Implements IIsolationLevelSupport.IsolationLevel
        Get
            Return GetIsolationLevel()
        End Get
        Set(value As String)
            SetIsolationLevel(value)
        End Set
    End Property
End Class
End Namespace
