''' <summary>
''' Holds the user record, built from a portal and a user ID, that an impersonation context exposes
''' read-only.
''' </summary>
Public Class ImpersonationContext

    Friend m_User As Infos.User

    Friend Sub New(ByVal portal As Portal, ByVal userID As Long)
        Me.m_User = New Infos.User(portal, userID)
    End Sub

    Public ReadOnly Property User() As Infos.User
        Get
            Return Me.m_User
        End Get
    End Property

End Class
