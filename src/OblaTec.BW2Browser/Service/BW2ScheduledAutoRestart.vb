' Scheduled plug-in whose every run puts the hosting service into the stopping state, except a
' first run when construction happened inside the RunBetween window.
Namespace Service
Public Class BW2ScheduledAutoRestart

    Inherits ScheduledServicePlugInBase

    Private m_startedUp As Date
    Public Sub New(ByVal runat As TimeSpan)
        MyBase.New(runat)
        ' Construction time, tested only once, on the first run.
        m_startedUp = Date.Now

    End Sub

    Private m_firsttime As Boolean = True
    Protected Overrides Function OnProcessingStep() As Boolean

        If m_firsttime Then
            m_firsttime = False
            ' started up within the time slot: skip the first restart
            If IsInRunBetween(m_startedUp) Then
                Return False
            End If
        End If


        Me.Service.SetStopping(True)


    End Function


End Class
End Namespace
