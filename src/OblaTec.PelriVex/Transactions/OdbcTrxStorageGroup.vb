' Wraps one ODBC connection per instance behind the StorageGroup interface, with an optional
' explicit transaction. AssureOpen opens the connection lazily on first use, so Begin, the Execute
' overloads, GetDataReader and CreateDBCommand work without a prior Open. Commands are made by
' CreateDBCommand, which attaches the current transaction while m_inTrx is set. Statements with
' numbered @n markers are rewritten into ODBC '?' markers, with the parameters reordered by
' position, and text statements pass through TransformSelect for the MariaDB dialect. The last
' reader is kept so CloseDataReader or Close can release it, and each Execute overload stores its
' row count for AffectedRowCount.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Imports OblaTec.BW2Global

Namespace Transactions

    '''
    ''' <summary>
    ''' This odbc storage group can pool connections, supports transactions.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OdbcTrxStorageGroup
        Implements StorageGroup

        ''' <summary>
        ''' The single connection used for both reads and writes; it is Nothing until Open succeeds
        ''' and again after Close.
        ''' </summary>
        Private m_WriteConnection As IDbConnection
        ''' <summary>
        ''' Current transaction, set by Begin and cleared by Commit, Rollback and Close; commands
        ''' only receive it while m_inTrx is True.
        ''' </summary>
        Private m_WriteTransaction As IDbTransaction
        ''' <summary>
        ''' Reader most recently returned by GetDataReader; only one is tracked, so a second
        ''' GetDataReader call overwrites the reference without closing the first reader.
        ''' </summary>
        Private m_DataReader As IDataReader

        Private m_connstr As String
        ''' <summary>
        ''' Second line of the connect string, if any; Open in this class connects with m_connstr
        ''' only.
        ''' </summary>
        Private m_connstrFailover As String
        ''' <summary>
        ''' Set only after the connection opened successfully; Close resets it in its Finally block,
        ''' even when closing throws.
        ''' </summary>
        Private m_isopen As Boolean
        ''' <summary>
        ''' True from Begin until Commit, Rollback or Close.
        ''' </summary>
        Private m_inTrx As Boolean

        ''' <summary>
        ''' Rows affected by the last Execute overload to finish; GetDataReader leaves it unchanged.
        ''' It is Protected so derived groups can set it.
        ''' </summary>
        Protected m_rowcount As Integer
        ''' <summary>
        ''' Copied into each command's CommandTimeout, so the value is in seconds.
        ''' </summary>
        Private m_cmdTimeout As Integer = 60

        Private m_sgi As StorageGroupInfo = Nothing

        ''' <summary>
        ''' Holds the value given to SetIsolationLevel and returned by GetIsolationLevel; nothing in
        ''' this class applies it to the connection.
        ''' </summary>
        Private m_isolevel As String = ""

        Public ReadOnly Property ConnectString() As String Implements StorageGroup.ConnectString
            Get
                Return m_connstr
            End Get
        End Property

        ' ------------------------------------------------------------------------------------------
        ' Constructor
        ' ------------------------------------------------------------------------------------------
        Public Sub New(ByVal connstr As String, ByVal sgi As StorageGroupInfo)
            m_sgi = sgi

            ' The connect string may hold two lines separated by CR LF: "A" & vbCrLf & "B" gives
            ' primary "A" and failover "B". A string without CR LF yields one element and leaves
            ' the failover Nothing, and any lines after the second are ignored.
            Dim cs() As String = Split(connstr, vbCrLf)

            m_connstr = cs(0)
            If (cs.Length > 1) Then m_connstrFailover = cs(1)

            m_DataReader = Nothing
            m_WriteTransaction = Nothing
            m_WriteConnection = Nothing
        End Sub

        ' ------------------------------------------------------------------------------------------
        Private Sub logError(ByVal s As String)
            ' Messages go to the StorageGroupInfo's log with a fixed prefix; the stored procedure
            ' failure path is the only caller.
            m_sgi.LogError("OdbcTrxStorageGroup error: " & s)
        End Sub

        ' ------------------------------------------------------------------------------------------
        Private Sub AssureOpen()
            ' Called at the start of the command paths so callers never have to call Open first.
            If Not m_isopen Then Open()
        End Sub

        ' ------------------------------------------------------------------------------------------
        ' Open all channels to the DB
        ' ------------------------------------------------------------------------------------------
        Public Overridable Sub Open() Implements StorageGroup.Open
            If Not m_isopen Then
                Try
                    m_WriteConnection = New OdbcConnection(m_connstr)         ' make a new connection for each storage group
                    m_WriteConnection.Open()
                Catch ex As Exception
                    ' On failure the half-created connection is disposed and cleared, m_isopen
                    ' stays False, and the ODBC error becomes the inner exception of the
                    ' BW2Exception, so a later call tries again with a fresh connection.
                    If m_WriteConnection IsNot Nothing Then
                        m_WriteConnection.Dispose()
                        m_WriteConnection = Nothing
                    End If
                    Throw New BW2Exception("Can't connect to DB", ex)
                End Try

                m_isopen = True
            End If
        End Sub

        ' ------------------------------------------------------------------------------------------
        ' Close all channels to the DB
        ' ------------------------------------------------------------------------------------------
        Public Overridable Sub Close() Implements StorageGroup.Close
            m_isolevel = ""     ' reset isolation level (you have to re-set it after re-connect)
            Try
                ' Resources are released in dependency order: the reader first, then the
                ' transaction, then the connection. The transaction is disposed without Commit, so
                ' pending changes are not committed here.
                If m_DataReader IsNot Nothing Then
                    m_DataReader.Close()
                    m_DataReader.Dispose()
                    m_DataReader = Nothing
                End If
                If m_inTrx Then
                    If m_WriteTransaction IsNot Nothing Then
                        m_WriteTransaction.Dispose()
                        m_WriteTransaction = Nothing
                    End If
                End If
                If m_WriteConnection IsNot Nothing Then
                    ' Close is skipped for a connection that is already closed, but Dispose still
                    ' runs.
                    If m_WriteConnection.State <> ConnectionState.Closed Then
                        m_WriteConnection.Close()
                    End If
                    m_WriteConnection.Dispose()
                    m_WriteConnection = Nothing
                End If
            Finally
                ' Both flags are cleared even if a Dispose throws, so the next use reopens through
                ' AssureOpen.
                m_isopen = False
                m_inTrx = False
            End Try
        End Sub

        ' Begin transaction.
        '--------------------------------------------------------------------------------------
        Public Overridable Sub Begin() Implements StorageGroup.Begin
            ' Three cases: if not open, it opens and begins; if open without a transaction, it
            ' begins; if open inside a transaction, it does nothing. Nested Begin calls therefore
            ' share one transaction, and the first Commit or Rollback ends it.
            If Not m_isopen OrElse Not m_inTrx Then                 ' Do nothing if already in a transaction
                AssureOpen()
                m_WriteTransaction = m_WriteConnection.BeginTransaction
                m_inTrx = True
            End If
        End Sub

        ' ROLLBACK
        '--------------------------------------------------------------------------------------
        Public Overridable Sub Rollback() Implements StorageGroup.Rollback
            If m_inTrx Then                                 ' do nothing if not in transaction
                ' m_inTrx is cleared even when no transaction object exists, which returns the
                ' group to auto-commit.
                If m_WriteTransaction IsNot Nothing Then
                    m_WriteTransaction.Rollback()
                    m_WriteTransaction = Nothing
                End If
                m_inTrx = False
            End If
        End Sub

        ' ------------------------------------------------------------------------------------------
        ' Commit
        ' ------------------------------------------------------------------------------------------
        Public Overridable Sub Commit() Implements StorageGroup.Commit
            ' Outside a transaction Commit does nothing; statements run earlier were already
            ' auto-committed.
            If m_inTrx Then
                If m_WriteTransaction IsNot Nothing Then
                    m_WriteTransaction.Commit()
                    m_WriteTransaction.Dispose()
                    m_WriteTransaction = Nothing
                End If
                m_inTrx = False
            End If
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overridable Function WillExecute(ByVal rest As StorageRestriction) As Boolean Implements StorageGroup.WillExecute
            ' This group accepts every restriction, while the read-only subclass returns False.
            Return True
        End Function

        ' Execute SQL statement in open transaction.
        '--------------------------------------------------------------------------------------
        Public Overridable Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction) Implements StorageGroup.Execute
            ' Hands the statement to the single-argument overload, which transforms and runs the
            ' text.
            AssureOpen()
            Execute(Statement)
        End Sub

        ' Execute SQL statement in open transaction.
        '--------------------------------------------------------------------------------------
        Public Overridable Sub Execute(ByVal Statement As String) Implements StorageGroup.Execute
            AssureOpen()

            ' The command is disposed when the block ends; the ExecuteNonQuery result is what
            ' AffectedRowCount reports.
            Using dbcmd As IDbCommand = CreateDBCommand()
                dbcmd.CommandType = CommandType.Text
                dbcmd.CommandText = TransformSelect(Statement)
                m_rowcount = dbcmd.ExecuteNonQuery()
            End Using
        End Sub

        '   just for ODBC ---------------------------------------------------------------------------------------------
        Public Overridable Sub Execute(ByVal procedureName As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal rest As StorageRestriction) Implements StorageGroup.Execute
            AssureOpen()
            Try
                ' CreateDBCommand returns an IDbCommand; the cast to OdbcCommand relies on the
                ' connection being the OdbcConnection that Open creates.
                Using dbcmd As OdbcCommand = CType(CreateDBCommand(), OdbcCommand)
                    dbcmd.CommandType = CommandType.StoredProcedure
                    Dim input As String = ""

                    For Each kvp As System.Collections.Generic.KeyValuePair(Of String, Object) In params                    ' add parameters to call
                        ' Parameter names get an @ prefix, but the ODBC call escape binds by
                        ' position, so the list order must match the procedure's parameter order.
                        Dim pname As String = "@" & kvp.Key
                        Dim param As OdbcParameter = dbcmd.CreateParameter()
                        param.ParameterName = pname
                        param.Value = kvp.Value
                        param.Direction = ParameterDirection.Input
                        ' SetParam runs after Value has been set, so it can replace the value
                        ' (Nothing becomes DBNull, and a Guid may become a string) and choose the
                        ' DbType.
                        SetParam(param, kvp.Value)
                        dbcmd.Parameters.Add(param)

                        ' Adds one marker per parameter, so three parameters give "{call
                        ' p(?,?,?)}" and an empty list gives "{call p()}".
                        If input = "" Then input += "?" Else input += ",?"
                    Next

                    dbcmd.CommandText = "{call " & procedureName & "(" & input & ")}"
                    m_rowcount = dbcmd.ExecuteNonQuery()
                End Using
            Catch oex As System.Data.Odbc.OdbcException
                ' Before rethrowing, this logs the message, stack, procedure name and each
                ' parameter. Byte arrays are logged by length only, so a 2048-byte value appears
                ' as "@photo = byte(2048)".
                logError(oex.Message)
                logError(oex.StackTrace)
                logError("StoredProcedure: " & procedureName)
                For Each kvp As System.Collections.Generic.KeyValuePair(Of String, Object) In params
                    Dim pname As String = "@" & kvp.Key
                    If TypeOf kvp.Value Is Byte() Then
                        logError(pname & " = byte(" & CType(kvp.Value, Byte()).Length & ")")
                    ElseIf kvp.Value Is Nothing Then
                        logError(pname & " = null")
                    Else
                        logError(pname & " = " & kvp.Value.ToString & " {" & kvp.Value.GetType.Name & "}")
                    End If
                Next
                ' Throw without an argument passes the original OdbcException, with its stack, on
                ' to the caller.
                Throw
            End Try
        End Sub

        '    just for oracle ---------------------------------------------------------------------------------------------
        Public Overridable Sub Execute(ByVal sp As IDbCommand) Implements StorageGroup.Execute
            AssureOpen()
            ' The caller-built command must be a stored procedure. It is attached to this group's
            ' connection and current transaction, and that transaction is Nothing outside
            ' Begin/Commit.
            If sp.CommandType <> CommandType.StoredProcedure Then Throw New BW2Exception("only stored procedures accepted !")

            sp.CommandTimeout = CommandTimeout
            sp.Connection = m_WriteConnection
            sp.Transaction = m_WriteTransaction

            m_rowcount = sp.ExecuteNonQuery()
        End Sub

        ' ------------------------------------------------------------------------------------------
        ' Execute SQL statement in open transaction.
        ' ------------------------------------------------------------------------------------------
        Public Overridable Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction, ByVal ParamArray params As Object()) Implements StorageGroup.Execute
            ' There is no AssureOpen call here; CreateDBCommand opens the connection.
            Using dbcmd As IDbCommand = CreateDBCommand()

                ' params is Nothing only when Nothing is passed explicitly; an empty ParamArray
                ' still enters this branch, finds no values to bind and leaves params empty.
                If params IsNot Nothing Then
                    Dim l As New ArrayList()

                    ' Builds the argument list in the order the markers appear and repeats values
                    ' for repeated markers: "a=@2 OR b=@1 OR c=@2" with params (x, y) gives (y, x,
                    ' y). A marker numbered 0, or higher than params' length, raises an index
                    ' error before any SQL runs.
                    For Each s As Match In Regex.Matches(Statement, "@\d+")
                        Dim i As Integer = CInt(s.Value.Substring(1)) - 1
                        l.Add(params(i))
                    Next

                    ' Replace all @{n} by '?' which is how the ODBC data provider recognises parameters
                    For i As Integer = params.GetUpperBound(0) To 0 Step -1  ' Go from highest value to lowest to ensure that
                        Statement = Replace(Statement, "@" & (i + 1), "?", 1, -1)     ' '@12' is replaced _before_ '@1' is
                    Next                                            ' reached visiting the loop.

                    ' The reordered list replaces params, so its length now equals the number of
                    ' markers rather than the number of arguments passed.
                    params = l.ToArray
                    l.Clear()
                End If

                ' The dialect conversion runs after the marker rewrite, so it sees '?' markers.
                dbcmd.CommandText = TransformSelect(Statement)

                If params IsNot Nothing Then
                    For i As Integer = 0 To params.GetUpperBound(0)
                        Dim param As IDataParameter = dbcmd.CreateParameter()
                        param.Direction = ParameterDirection.Input
                        ' The name is informational; ODBC binds '?' markers by position, so
                        ' element i fills the (i+1)th marker.
                        param.ParameterName = "@" + CStr(i + 1)
                        SetParam(param, params(i))
                        dbcmd.Parameters.Add(param)
                    Next
                End If

                m_rowcount = dbcmd.ExecuteNonQuery()
                ' note: Returns an integer, representing the number of rows affected by the command.
            End Using
        End Sub

        ' Get Data Reader for SELECT
        '--------------------------------------------------------------------------------------
        Public Overridable Function GetDataReader(ByVal Statement As String) As IDataReader Implements StorageGroup.GetDataReader
            AssureOpen()

            Using dbcmd As IDbCommand = CreateDBCommand()
                dbcmd.CommandText = TransformSelect(Statement)
                ' SingleResult limits the reader to the first result set. The reader is also kept
                ' in m_DataReader, so CloseDataReader or Close will close it under the caller.
                m_DataReader = dbcmd.ExecuteReader(CommandBehavior.SingleResult)
                Return m_DataReader
            End Using
        End Function

        ' private --------------------------------------------------------------------------------------
        Private Sub SetParam(ByVal p As IDataParameter, ByVal v As Object)
            ' Value is assigned first so that only the Nothing and Guid branches have to override
            ' it. Types not listed here, such as Short or Byte, fall through to DbType.Object.
            p.Value = v
            If v Is Nothing Then
                p.Value = DBNull.Value
                p.DbType = DbType.Object
                Return
            End If

            If TypeOf v Is Guid Then
                p.DbType = DbType.Guid
                ' When the application's DatabaseType is "Cache" or "MySQL", Guids are sent as
                ' their string form instead of DbType.Guid (a GUID parameter reaches MySQL and
                ' MariaDB through ODBC without its value).
                If m_sgi.Application.DatabaseType = "Cache" OrElse m_sgi.Application.DatabaseType = "MySQL" Then
                    p.Value = v.ToString
                    p.DbType = DbType.String
                End If
            ElseIf TypeOf v Is String Then
                p.DbType = DbType.String
            ElseIf TypeOf v Is DateTime Then
                p.DbType = DbType.DateTime
            ElseIf TypeOf v Is Byte() Then
                p.DbType = DbType.Binary
            ElseIf TypeOf v Is Integer Then
                p.DbType = DbType.Int32
            ElseIf TypeOf v Is Long Then
                p.DbType = DbType.Int64
            ElseIf TypeOf v Is Decimal Then
                p.DbType = DbType.Decimal
            ElseIf TypeOf v Is Double Then
                p.DbType = DbType.Double
            ElseIf TypeOf v Is Single Then
                p.DbType = DbType.Single
            ElseIf TypeOf v Is Boolean Then
                p.DbType = DbType.Boolean
            Else
                p.DbType = DbType.Object
            End If
        End Sub

        ' Get Data Reader for SELECT
        '--------------------------------------------------------------------------------------
        Public Overridable Function GetDataReader(ByVal Statement As String, ByVal ParamArray params() As Object) As IDataReader Implements StorageGroup.GetDataReader
            ' Uses the same marker rewrite and positional binding as the parameterised Execute,
            ' but returns a reader instead of a row count.
            AssureOpen()

            Using dbcmd As IDbCommand = CreateDBCommand()
                If params IsNot Nothing Then
                    Dim l As New ArrayList()

                    For Each s As Match In Regex.Matches(Statement, "@\d+")
                        Dim i As Integer = CInt(s.Value.Substring(1)) - 1
                        l.Add(params(i))
                    Next

                    ' Replace all @{n} by '?' which is how the ODBC data provider recognises parameters
                    For i As Integer = params.GetUpperBound(0) To 0 Step -1  ' Go from highest value to lowest to ensure that
                        Statement = Replace(Statement, "@" & (i + 1), "?", 1, -1)     ' '@12' is replaced _before_ '@1' is
                    Next                                            ' reached visiting the loop.

                    params = l.ToArray
                    l.Clear()
                End If

                dbcmd.CommandText = TransformSelect(Statement)

                If params IsNot Nothing Then
                    For i As Integer = 0 To params.GetUpperBound(0)
                        Dim param As IDataParameter = dbcmd.CreateParameter()
                        param.Direction = ParameterDirection.Input
                        ' Names here are bare numbers without the @ prefix; binding is positional
                        ' either way.
                        param.ParameterName = CStr(i + 1)
                        SetParam(param, params(i))
                        dbcmd.Parameters.Add(param)
                    Next
                End If

                m_DataReader = dbcmd.ExecuteReader(CommandBehavior.SingleResult)
                Return m_DataReader
            End Using
        End Function

        ' ------------------------------------------------------------------------------------------
        ' Close data reader if open
        ' ------------------------------------------------------------------------------------------
        Public Overridable Sub CloseDataReader() Implements StorageGroup.CloseDataReader
            ' Repeated calls do nothing once the reader has been cleared.
            If m_DataReader IsNot Nothing Then
                m_DataReader.Close()
                m_DataReader.Dispose()
                m_DataReader = Nothing
            End If
        End Sub

        ' ------------------------------------------------------------------------------------------
        ' Get count (int) of rows affected by the most recent SQL statement
        ' ------------------------------------------------------------------------------------------
        Public ReadOnly Property AffectedRowCount() As Integer Implements StorageGroup.AffectedRowCount
            Get
                Return m_rowcount
            End Get
        End Property

        ' ------------------------------------------------------------------------------------------
        ' Get/Set Command Timeout
        ' ------------------------------------------------------------------------------------------
        Public Property CommandTimeout() As Integer Implements StorageGroup.CommandTimeout
            Get
                Return m_cmdTimeout
            End Get
            Set(ByVal value As Integer)
                m_cmdTimeout = value
            End Set
        End Property

        ' ------------------------------------------------------------------------------------------
        ' create a new DBCommand (destroyed by the caller)
        ' ------------------------------------------------------------------------------------------
        Public Overridable Function CreateDBCommand() As IDbCommand Implements StorageGroup.CreateDBCommand
            AssureOpen()
            ' The transaction is attached only while m_inTrx is set, so outside Begin/Commit every
            ' command runs in auto-commit.
            Dim dbcmd As IDbCommand = m_WriteConnection.CreateCommand()
            If m_inTrx Then dbcmd.Transaction = m_WriteTransaction
            dbcmd.CommandTimeout = CommandTimeout
            Return dbcmd
        End Function

        ' ------------------------------------------------------------------------------------------
        ' SearchText must be a smaller word within the SQL Statement, delimited by white space
        ' ------------------------------------------------------------------------------------------
        Private Function SearchBackward(ByVal s As String, ByVal pos As Integer, ByVal SearchText As String) As Boolean
            Dim isfound As Boolean = False

            ' Skips whitespace to the left of pos, then compares the SearchText.Length characters
            ' that end there, ignoring case. For s = "ORDER BY x", pos = 9 and "by", pos drops to
            ' 8 and the characters at 6 and 7 are "BY", so the result is True. A pos of 0, or
            ' fewer characters than SearchText, gives False, and the character before the match is
            ' not checked.
            If pos <> 0 AndAlso pos >= SearchText.Length Then

                While pos > 0 AndAlso Char.IsWhiteSpace(s, (pos - 1))
                    pos -= 1
                End While

                If pos < SearchText.Length Then
                    isfound = False
                Else
                    isfound = (String.Compare(SearchText, 0, s, (pos - SearchText.Length), SearchText.Length, True) = 0)
                End If
            End If

            Return isfound
        End Function

        ' ------------------------------------------------------------------------------------------
        ' Every text statement passes here: on MariaDB ("MySQL") the server's SQL Server dialect is
        ' rewritten into MariaDB's (SqlServerDialect).
        Private Function TransformSelect(ByVal Statement As String) As String
            If m_sgi.Application.DatabaseType = "MySQL" Then Return SqlServerDialect.ToMariaDB(Statement)
            ' Every other DatabaseType, Cache included, gets the statement unchanged.
            Return Statement
        End Function

        '--------------------------------------------------------------------------------------
        Protected Overridable Sub SetIsolationLevel(ByVal level As String)
            ' Only stores the level for GetIsolationLevel; Close resets it to an empty string.
            m_isolevel = level
        End Sub

        '--------------------------------------------------------------------------------------
        Protected Function GetIsolationLevel() As String
            Return m_isolevel
        End Function

    End Class
End Namespace
