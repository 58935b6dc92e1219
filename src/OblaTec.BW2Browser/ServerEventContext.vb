' Wraps one DBScript for server-event handling, pairing it with a target that defaults to All. Its
' properties read through to the script and its portal on every access, and its two methods
' forward SQL to that script, so the context holds no state of its own beyond the target.
Imports OblaTec.BW2Global

Public Class ServerEventContext

    Public Enum TargetType
        [All]
        [OnlyServer]
        [OnlyClient]
    End Enum

    Private ReadOnly _script As Database.DBScript

    Private _Target As TargetType
    Public ReadOnly Property Target() As TargetType
        Get
            Return _Target
        End Get
    End Property

    Public Sub New(script As Database.DBScript)
        ' Without an explicit target, the context targets both server and client.
        Me.New(script, TargetType.All)
    End Sub

    Public Sub New(script As Database.DBScript, target As TargetType)
        _script = script
        _Target = target
    End Sub

    Public ReadOnly Property SuppressServerEvents As Boolean
        Get
            Return _script.SuppressServerEvents
        End Get
    End Property

    Public ReadOnly Property RealUser As Infos.User
        Get
            Return _script.Portal.RealUser
        End Get
    End Property

    Public ReadOnly Property ImpersonationUserID As Long
        Get
            Return _script.Portal.GetImpersonationUserID()
        End Get
    End Property

    Public ReadOnly Property ExecuteOnServer As Boolean
        Get
            Return _script.ExecuteOnServer
        End Get
    End Property

    Public ReadOnly Property SessionID As Long
        Get
            Return _script.Portal.SessionID
        End Get
    End Property

    Public ReadOnly Property IsInteractive As Boolean
        Get
            Return _script.Portal.Application.Interactive
        End Get
    End Property

    Public ReadOnly Property ServerEvents As ArrayList
        Get
            ' Returns the script's own list rather than a copy, so additions made here land in the
            ' script.
            Return _script.m_ServerEvents
        End Get
    End Property

    Public ReadOnly Property ServerEventsIDsToResolve As Hashtable
        Get
            ' Likewise returns the script's own table of ids to resolve.
            Return _script.m_ServerEventsIDsToResolve
        End Get
    End Property

    Public Sub AddSelect(resultKey As String, selectSql As String)
        _script.AddSelect(resultKey, selectSql)
    End Sub

    Public Sub AddSQLIgnoreException(sql As String, ParamArray args() As Object)
        _script.AddSQLIgnoreException(sql, args)
    End Sub


End Class
