' Wraps one SQL Server connection for read-only queries. The connection is opened on demand by
' GetDataReader or CreateDBCommand and released again by CloseDataReader or Close, so a connection
' lives only as long as one reader. Open retries OpenOnce with growing pauses, and OpenOnce
' switches to a second connection string when the first fails with SQL error number 4060. Begin,
' Commit, Rollback, every Execute overload, AffectedRowCount and the CommandTimeout setter all go
' through NotAvailable and throw, and WillExecute returns False for any restriction.
Imports OblaTec.BW2Global
Imports System.Data.SqlClient
Namespace Transactions
''' <summary>
''' Defines a microsoft sql server storage with closed transaction.
''' The database connection will be open only after call to Execute Or/And GetDataReader.
''' </summary>
Public Class SqlReadOnlyStorageGroup : Implements StorageGroup

    ''' <summary>
    ''' Returns the primary string only; the failover line kept by the constructor is not exposed
    ''' here.
    ''' </summary>
    Public ReadOnly Property ConnectString() As String Implements StorageGroup.ConnectString
        Get
            Return m_connstr
        End Get
    End Property

    ''' <summary>
    ''' The first CRLF-separated line is the primary connection string and the second, if present,
    ''' the failover; any further lines are ignored. Without a second line the failover field stays
    ''' Nothing, which VB compares equal to "", so OpenOnce never tries a failover.
    ''' </summary>
    Sub New(ByVal connstr As String, ByVal sgi As StorageGroupInfo)
        Dim strs As String() = Split(connstr, vbCrLf)
        m_connstr = strs(0)
        If (strs.Length > 1) Then
            m_connstrFailover = strs(1)
        End If
        m_isopen = False
        m_sgi = sgi
    End Sub


    Public Sub Begin() Implements StorageGroup.Begin
        NotAvailable()
    End Sub
    Public Sub Open() Implements StorageGroup.Open
        ' Allows four attempts in all: after the first three failures it waits 15 s, 30 s and 60 s
        ' (105 s in total), and the fourth failure is logged and rethrown.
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
                    m_sgi.LogError("SqlReadOnlyStorageGroup: Connect to database failed, next retry in " + CStr(delay / 1000) + "s, Detail: " + ex.ToString())
                    System.Threading.Thread.Sleep(delay)
                Else
                    m_sgi.LogError("SqlReadOnlyStorageGroup: Connect to database failed (no further retries), Detail: " + ex.ToString())
                    Throw
                End If
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Does nothing while m_isopen is True. The failover branch runs only for SqlException number
    ''' 4060 when a failover string exists, and a successful failover is reported to
    ''' m_sgi.FailoverTo with the connect info. Every failure disposes the half-built connection and
    ''' leaves m_Connection Nothing before wrapping the error in BW2Exception, so the next retry
    ''' starts from scratch.
    ''' </summary>
    Public Sub OpenOnce()
        If Not (m_isopen) Then
            Try
                m_Connection = New SqlConnection(m_connstr)
                m_Connection.Open()
            Catch se As SqlException When se.Number = 4060 AndAlso m_connstrFailover <> ""
                If Not m_Connection Is Nothing Then
                    m_Connection.Dispose()
                    m_Connection = Nothing
                End If
                Try
                    m_Connection = New SqlConnection(m_connstrFailover)
                    m_Connection.Open()
                    Dim conninfo As String = ServerTransactionContext.GetConnectInfo(m_Connection)
                    m_sgi.FailoverTo(m_connstrFailover, conninfo)
                Catch ex As Exception
                    If Not m_Connection Is Nothing Then
                        m_Connection.Dispose()
                        m_Connection = Nothing
                    End If
                    Throw New BW2Exception("Can't connect to DB", ex)
                End Try
            Catch ex As Exception
                If Not m_Connection Is Nothing Then
                    m_Connection.Dispose()
                    m_Connection = Nothing
                End If
                Throw New BW2Exception("Can't connect to DB", ex)
            End Try
            ' Reached only after a connection opened on one of the two strings; a thrown exception
            ' leaves the group closed.
            m_isopen = True
        End If
    End Sub
    ''' <summary>
    ''' Closing the reader also releases the connection, so Close and CloseDataReader behave the
    ''' same.
    ''' </summary>
    Public Sub Close() Implements StorageGroup.Close
        CloseDataReader()
    End Sub
    Public Sub Rollback() Implements StorageGroup.Rollback
        NotAvailable()
    End Sub
    Public Sub Commit() Implements StorageGroup.Commit
        NotAvailable()
    End Sub
    Public Function WillExecute(ByVal rest As StorageRestriction) As Boolean Implements StorageGroup.WillExecute
        Return False 'All writing operations are not available
    End Function

    ''' <summary>
    ''' The reader and the connection share one lifetime: at most one reader exists, and m_isopen is
    ''' True while m_Connection holds an opened connection.
    ''' </summary>
    Private m_DataReader As IDataReader
    Private m_Connection As IDbConnection
    Dim m_connstr As String
    Dim m_connstrFailover As String
    Private m_isopen As Boolean
    Private m_sgi As StorageGroupInfo = Nothing

    'All writing operations are not available
    Public Sub Execute(ByVal Statement As String) Implements StorageGroup.Execute
        NotAvailable()
    End Sub
    Public Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction) Implements StorageGroup.Execute
        NotAvailable()
    End Sub
    Public Sub Execute(ByVal procedureName As String, ByVal params As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)), ByVal rest As StorageRestriction) Implements StorageGroup.Execute
        NotAvailable()
    End Sub
    Public Sub Execute(ByVal sp As IDbCommand) Implements StorageGroup.Execute
        NotAvailable()
    End Sub
    Public Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction, ByVal ParamArray params() As Object) Implements StorageGroup.Execute
        NotAvailable()
    End Sub

    ''' <summary>
    ''' Refuses a second reader while one is open, so the caller must call CloseDataReader, which
    ''' also closes the connection, before the next query. The reader is kept in m_DataReader so
    ''' that it can be closed there.
    ''' </summary>
    Public Overridable Function GetDataReader(ByVal Statement As String) As IDataReader Implements StorageGroup.GetDataReader
        If (Not (m_DataReader Is Nothing)) Then
            Throw New BW2Exception("DataReader already open")
        End If
        AssureOpen()
        Dim dbp As IDbCommand = m_Connection.CreateCommand()
        dbp.CommandText = Statement
        dbp.Connection = m_Connection
        dbp.CommandTimeout = CommandTimeout
        m_DataReader = dbp.ExecuteReader()
        Return m_DataReader
    End Function
    ''' <summary>
    ''' Each part is skipped when it is already released, so a repeated call does nothing. Closing
    ''' the connection here ends the on-demand open started by GetDataReader or CreateDBCommand.
    ''' </summary>
    Public Sub CloseDataReader() Implements StorageGroup.CloseDataReader
        If (Not (m_DataReader Is Nothing)) Then
            m_DataReader.Close()
            m_DataReader.Dispose()
            m_DataReader = Nothing
        End If
        If (m_isopen) Then
            m_Connection.Close()
            m_Connection.Dispose()
            m_Connection = Nothing
            m_isopen = False
        End If
    End Sub

    Private Sub NotAvailable()
        Throw New BW2Exception("Not available in non-transactional operation!")
    End Sub

    ''' <summary>
    ''' Goes through Open, so an on-demand open gets the same retries and waits.
    ''' </summary>
    Private Sub AssureOpen()
        If Not (m_isopen) Then
            Open()
        End If
    End Sub
    Public ReadOnly Property AffectedRowCount() As Integer Implements StorageGroup.AffectedRowCount
        Get
            NotAvailable()
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 60 seconds; the setter throws, so the read timeout cannot be changed.
    ''' </summary>
    Public Property CommandTimeout As Integer Implements StorageGroup.CommandTimeout
        Get
            Return 60
        End Get
        Set(value As Integer)
            NotAvailable()
        End Set
    End Property

    ''' <summary>
    ''' The returned command is not tracked here; its connection is the one that CloseDataReader
    ''' closes.
    ''' </summary>
    Public Function CreateDBCommand() As IDbCommand Implements StorageGroup.CreateDBCommand
        AssureOpen()
        Dim dbc As IDbCommand = m_Connection.CreateCommand()
        dbc.CommandTimeout = CommandTimeout
        Return dbc
    End Function

    ''' <summary>
    ''' Parameters are named "1", "2", ... in argument order. For example, GetDataReader(sql, "abc",
    ''' Nothing) adds "1" as String "abc" and "2" as DBNull with DbType.Object. Guid, Date and
    ''' Byte() get their matching DbType, any other type gets DbType.Object, and a Nothing array
    ''' adds no parameters.
    ''' </summary>
    Public Function GetDataReader(ByVal Statement As String, ByVal ParamArray params() As Object) As IDataReader Implements StorageGroup.GetDataReader
        If (Not (m_DataReader Is Nothing)) Then
            Throw New BW2Exception("DataReader already open")
        End If
        AssureOpen()
        Dim dbp As IDbCommand = m_Connection.CreateCommand()
        dbp.CommandText = Statement
        dbp.Connection = m_Connection
        dbp.CommandTimeout = CommandTimeout
        If Not params Is Nothing Then
            For i As Integer = 0 To params.GetUpperBound(0)
                Dim p As IDataParameter = dbp.CreateParameter()
                p.Direction = ParameterDirection.Input
                p.ParameterName = CStr(i + 1)
                p.Value = params(i)
                If params(i) Is Nothing Then
                    p.Value = DBNull.Value
                    p.DbType = System.Data.DbType.Object
                ElseIf TypeOf (params(i)) Is Guid Then
                    p.DbType = System.Data.DbType.Guid
                ElseIf TypeOf (params(i)) Is String Then
                    p.DbType = System.Data.DbType.String
                ElseIf TypeOf (params(i)) Is Date Then
                    p.DbType = System.Data.DbType.DateTime
                ElseIf TypeOf (params(i)) Is Byte() Then
                    p.DbType = System.Data.DbType.Binary
                Else
                    p.DbType = System.Data.DbType.Object
                End If
                dbp.Parameters.Add(p)
            Next
        End If
        m_DataReader = dbp.ExecuteReader()
        Return m_DataReader
    End Function
End Class
End Namespace
