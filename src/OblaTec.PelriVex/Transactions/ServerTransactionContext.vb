' Describes a configured database connection, turns it into a storage group, and carries one such
' group through a transaction keyed by a Guid. StorageGroupInfo.Create picks a SQL Server or ODBC
' implementation from the application's database type, transactional or read-only as asked.
' FailoverTo reorders the newline-separated connection strings so the other one comes first, and
' logs the switch. ServerTransactionContext forwards Open, Commit and Rollback to the group given
' through SetStorageGroup, so that call must come first or those calls hit Nothing.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports OblaTec.BW2Global.DAO
Namespace Transactions
Public Class StorageGroupInfo : Inherits OblaTec.BW2Global.StorageGroupInfo

    Private m_name As String
    Private m_app As OblaTec.BW2Global.Application
    Public ReadOnly Property Application() As OblaTec.BW2Global.Application
        Get
            Return m_app
        End Get
    End Property
    Public Sub New(ByVal connstr As String, ByVal name As String, ByVal app As OblaTec.BW2Global.Application)
        MyBase.New(connstr)
        m_name = name
        m_app = app
    End Sub
    Friend ReadOnly Property ConnectString() As String
        Get
            Return m_connstring
        End Get
    End Property
    Friend ReadOnly Property Name() As String
        Get
            Return m_name
        End Get
    End Property
    ''' <summary>
    ''' trx selects the transactional type, otherwise a read-only one; any database type outside the
    ''' listed names throws, so a new backend needs its own case here.
    ''' </summary>
    Public Function Create(ByVal trx As Boolean) As StorageGroup
        Dim sg As StorageGroup

        Select Case m_app.DatabaseType
            Case "SQLServer"
                If trx Then
                    sg = (New SqlTrxStorageGroup(m_connstring, Me))
                Else
                    sg = (New SqlReadOnlyStorageGroup(m_connstring, Me))
                End If
            Case "Cache", "MySQL", "Oracle"
                If trx Then
                    sg = (New OdbcTrxStorageGroup(m_connstring, Me))
                Else
                    sg = (New OdbcReadOnlyStorageGroup(m_connstring, Me))
                End If
            Case Else
                Throw New BW2Global.BW2Exception("Not yet implemented")
        End Select
        Return sg
    End Function
    ''' <summary>
    ''' True when the application's database is SQL Server.
    ''' </summary>
    Friend Function IsSQLServer() As Boolean
        Return m_app.DatabaseType = "SQLServer"
    End Function
    Public Sub FailoverTo(ByVal conn As String, ByVal server As String)
        SyncLock Me
            ' m_connstring may hold several connection strings separated by newlines, the first
            ' being the active one. Example: "A" & vbNewLine & "B" failing over to "B" becomes "B"
            ' & vbNewLine & "A"; a repeat call with "B" then returns early and logs nothing.
            Dim items() As String = Split(m_connstring, vbNewLine)
            If items(0) = conn Then
                Return
            End If
            If items.Length > 1 Then
                m_connstring = (items(1) & vbNewLine & items(0))
            End If
        End SyncLock

        ' Logging runs outside the lock; a name starting with "database." in any letter case is
        ' reported as the database connection, any other as the portal connection.
        If LCase(m_name).StartsWith("database.") Then
            LogError("Failover DB Connection activated: " + server + " for database connect")
        Else
            LogError("Failover DB Connection activated: " + server + " for portal connect")
        End If
    End Sub
    Public Sub LogError(ByVal str As String)
        Try
            ' Exceptions from logging are swallowed so reporting a failover never fails the
            ' caller.
            BW2Global.Application.logError(str)
        Catch
        End Try
    End Sub


End Class
Public Class ServerTransactionContext
    Private m_guid As Guid
    Private m_storagegroup As StorageGroup
    Public Sub New(ByVal guid As Guid)
        m_guid = guid
    End Sub
    Public ReadOnly Property StorageGroup() As StorageGroup
        Get
            Return m_storagegroup
        End Get
    End Property
    Public Sub Open()
        Me.StorageGroup.Open()
    End Sub
    Public Sub Commit()
        Me.StorageGroup.Commit()
    End Sub
    Public Sub Rollback()
        Me.StorageGroup.Rollback()
    End Sub
    Friend Sub SetStorageGroup(ByVal sg As StorageGroup)
        m_storagegroup = sg
    End Sub
    ''' <summary>
    ''' Returns an empty string for other connection types or when reading a property throws, for
    ''' example ServerVersion on a closed connection.
    ''' </summary>
    Public Shared Function GetConnectInfo(ByVal conn As IDbConnection) As String
        Dim connectinfo As String = ""
        Try
            If TypeOf conn Is SqlConnection Then
                connectinfo = (DirectCast(conn, SqlConnection).DataSource & " (" & DirectCast(conn, SqlConnection).ServerVersion & ") SQLSERVER")
            ElseIf TypeOf conn Is OdbcConnection Then
                connectinfo = (DirectCast(conn, OdbcConnection).DataSource & " (" & DirectCast(conn, OdbcConnection).ServerVersion & ") ODBC=[" & DirectCast(conn, OdbcConnection).Driver & "]")
            ElseIf TypeOf conn Is OleDbConnection Then
                connectinfo = (DirectCast(conn, OleDbConnection).DataSource & " (" & DirectCast(conn, OleDbConnection).ServerVersion & ") OLEDB=[" & DirectCast(conn, OleDbConnection).Provider & "]")
            End If
        Catch ex As Exception
        End Try
        Return connectinfo
    End Function
End Class
End Namespace
