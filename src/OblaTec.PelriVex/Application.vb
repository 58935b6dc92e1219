Imports System.Globalization
Imports OblaTec.BW2Global
Imports OblaTec.PelriVex.Transactions

''' <summary>
''' The server application: the portals it serves, each with the storage group of its database
''' under the name "portals.&lt;portal guid&gt;", the sessions logged in to them, and the classes that
''' remote procedure calls may name.
''' </summary>
Public Class Application
    Inherits BW2Global.Application
    Implements IDisposable

    Friend m_Portals As New Hashtable
    Friend m_storagegroupinfos As New Hashtable
    Friend m_Sessions As New Hashtable
    Friend m_KnownTypes As New Hashtable
    Friend m_isStandalone As Boolean = False

    Private m_portalStates As New Hashtable
    Private m_verbose As Boolean = False
    Private m_serverEventsPollInterval As Integer = 500

    ''' <summary>
    ''' Creates the application for the given kind of database.
    ''' </summary>
    ''' <param name="databaseType">"SQLServer", or "Cache", "MySQL" or "Oracle" for ODBC</param>
    Public Sub New(ByVal databaseType As String)
        Me.DatabaseType = databaseType
    End Sub

    ''' <summary>
    ''' Adds a portal with the connect string of its database and starts it, unless its state
    ''' is "Stopped".
    ''' </summary>
    Public Sub AddPortal(ByVal portalGuid As String, ByVal connectString As String, Optional ByVal state As String = "")
        portalGuid = portalGuid.ToLower(CultureInfo.InvariantCulture)
        Dim name As String = "portals." & portalGuid
        Dim sgi As New Transactions.StorageGroupInfo(connectString, name, Me)
        SyncLock m_storagegroupinfos
            m_storagegroupinfos(name) = sgi
        End SyncLock
        m_portalStates(portalGuid) = state
        Dim p As New Portal(portalGuid, Me, sgi)
        SyncLock m_Portals
            m_Portals(portalGuid) = p
        End SyncLock
    End Sub

    ''' <summary>
    ''' Makes a class known to remote procedure calls by its full name.
    ''' </summary>
    Public Sub AddKnownType(ByVal t As Type)
        m_KnownTypes(t.FullName.ToLower(CultureInfo.InvariantCulture)) = t
    End Sub

    ''' <summary>
    ''' The storage group info of this name (lower case), or Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As Transactions.StorageGroupInfo
        Get
            SyncLock m_storagegroupinfos
                Return CType(m_storagegroupinfos(name.ToLower(CultureInfo.InvariantCulture)), Transactions.StorageGroupInfo)
            End SyncLock
        End Get
    End Property

    Public Property Verbose() As Boolean
        Get
            Return m_verbose
        End Get
        Set(ByVal value As Boolean)
            m_verbose = value
        End Set
    End Property

    ''' <summary>
    ''' In milliseconds: how often each portal reads new server events from its database.
    ''' </summary>
    Public Property ServerEventsPollInterval() As Integer
        Get
            Return m_serverEventsPollInterval
        End Get
        Set(ByVal value As Integer)
            m_serverEventsPollInterval = value
        End Set
    End Property

    Friend ReadOnly Property PortalState(ByVal portalGuid As String) As String
        Get
            Return CStr(m_portalStates(portalGuid.ToLower(CultureInfo.InvariantCulture)))
        End Get
    End Property

    Public Function HasPortal(ByVal portalGuid As String) As Boolean
        SyncLock m_Portals
            Return m_Portals.ContainsKey(portalGuid.ToLower(CultureInfo.InvariantCulture))
        End SyncLock
    End Function

    ''' <summary>
    ''' Throws when no portal has this guid.
    ''' </summary>
    Friend ReadOnly Property Portal(ByVal portalGuid As String) As Portal
        Get
            Dim p As Portal
            SyncLock m_Portals
                p = CType(m_Portals(portalGuid.ToLower(CultureInfo.InvariantCulture)), Portal)
            End SyncLock
            If p Is Nothing Then Throw New BW2Exception("Unknown portal: " & portalGuid)
            Return p
        End Get
    End Property

    Public Function GetPortalInfo(ByVal portalGuid As String) As PortalInfo
        Dim p As Portal = Portal(portalGuid)
        Dim info As New PortalInfo(p.Guid, p.m_Name, p.m_DBName, p.m_isrunning, p.m_Sessions.Count, p.GetCurrentUsersNamed, p.GetCurrentUsersConcurrent, p.GetCurrentProcessors, p.GetServerInfo, p.ServerEvents Is Nothing)
        info.m_Portal = p
        Return info
    End Function

    ''' <summary>
    ''' The session of this guid, or Nothing. Setting one registers it with the application and
    ''' with its portal.
    ''' </summary>
    Public Property Session(ByVal sessionGuid As Guid) As Session
        Get
            SyncLock m_Sessions
                Return CType(m_Sessions(sessionGuid), Session)
            End SyncLock
        End Get
        Set(ByVal value As Session)
            Dim p As Portal = Portal(value.m_Portal)
            SyncLock m_Sessions
                SyncLock p.m_Sessions
                    m_Sessions(sessionGuid) = value
                    p.m_Sessions(sessionGuid) = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Private Function FindSession(ByVal sessionID As Long) As Session
        SyncLock m_Sessions
            For Each s As Session In m_Sessions.Values
                If s.m_ID = sessionID Then Return s
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the session of this id from the application and from its portal.
    ''' </summary>
    Public Sub RemoveSession(ByVal sessionID As Long)
        Dim s As Session = FindSession(sessionID)
        If s Is Nothing Then Return
        Dim p As Portal = Nothing
        SyncLock m_Portals
            p = CType(m_Portals(s.m_Portal), Portal)
        End SyncLock
        SyncLock m_Sessions
            m_Sessions.Remove(s.m_Guid)
            If p IsNot Nothing Then
                SyncLock p.m_Sessions
                    p.m_Sessions.Remove(s.m_Guid)
                End SyncLock
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The user of the session of this id, or 0 for an unknown session.
    ''' </summary>
    Public Function SessionUserID(ByVal sessionID As Long) As Long
        Dim s As Session = FindSession(sessionID)
        If s Is Nothing Then Return 0
        Return s.m_UserID
    End Function

    Public Function IsSessionValid(ByVal sessionID As Long) As Boolean
        Return FindSession(sessionID) IsNot Nothing
    End Function

    ''' <summary>
    ''' A storage group on the database of the session's portal.
    ''' </summary>
    Public Function GetSystemStorageGroup(ByVal sess As Session, ByVal trx As Boolean) As StorageGroup
        Dim sgi As Transactions.StorageGroupInfo = Me("portals." & sess.m_Portal)
        If sgi Is Nothing Then Throw New PelriVexException("Unknown Portal. The Portal Guid or URL is wrong.", "")
        Return sgi.Create(trx)
    End Function

    ''' <summary>
    ''' A storage group of this name, "&lt;portal guid&gt;.&lt;name&gt;", or else the portal's own.
    ''' </summary>
    Public Function GetStorageGroup(ByVal sess As Session, ByVal name As String, ByVal trx As Boolean) As StorageGroup
        Dim sgi As Transactions.StorageGroupInfo = Me(name)
        If sgi Is Nothing Then Return GetSystemStorageGroup(sess, trx)
        Return sgi.Create(trx)
    End Function

    ''' <summary>
    ''' Writes a line to the server log of the session's portal.
    ''' </summary>
    Public Sub ServerLog(ByVal sess As Session, ByVal logLine As String, ByVal type As ServerLogType)
        Portal(sess.m_Portal).ServerLog(logLine, type)
    End Sub

    ''' <summary>
    ''' Stops every portal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim portals As New ArrayList
        SyncLock m_Portals
            portals.AddRange(m_Portals.Values)
            m_Portals.Clear()
        End SyncLock
        For Each p As Portal In portals
            p.Dispose()
        Next
    End Sub
End Class
