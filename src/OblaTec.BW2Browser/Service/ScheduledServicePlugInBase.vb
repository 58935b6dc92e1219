' Schedules a plug-in step at a time of day and then every Every hours, replacing the base class's
' continuous polling loop. A timer first fires at the computed time. Its Tick handler flags a run,
' switches the timer to the fixed period and pulses the instance. Start, waiting on that same
' monitor, then runs one step under the application lock and re-enables the timer. RunAt, Every
' and RunBetween all recompute the first interval through the RunAt setter.
Imports System.Threading

Namespace Service
Public MustInherit Class ScheduledServicePlugInBase
    Inherits ServicePlugInBase


    Private ts As New TraceSource("Portal.Service")

    ''' <summary>
    ''' Only the time of day is stored; the setter drops the date of any value assigned.
    ''' </summary>
    Private m_runAt As TimeSpan

    Private m_every As Double = 24

    Private WithEvents m_timer As Timer = Nothing


    Public Sub New()
        Randomize() ' initialize
        ' Rnd() stays below 1, so CInt rounds Rnd()*59 to 0 through 59 and the run falls between
        ' 02:00 and 02:59.
        RunAt = Date.Today.Add(New TimeSpan(2, CInt(Rnd() * 59), 0)) ' start at a random minute

    End Sub

    Public Sub New(ByVal runat As TimeSpan)
        ' Days are dropped: a span of 1.03:30 schedules 03:30.
        Me.RunAt = Date.Today.Add( _
            New TimeSpan(0, runat.Hours, runat.Minutes, runat.Seconds, runat.Milliseconds))

    End Sub

    Public Sub New(ByVal runat As DateTime)
        Me.RunAt = runat

    End Sub


    Private m_runBetweenStart As TimeSpan
    Private m_runBetweenPeriodMinutes As Integer
    ''' <summary>
    ''' Picks a random whole-minute run time inside the window and keeps the window for
    ''' IsInRunBetween; Start 03:00 with 60 minutes gives 03:00 to 04:00, as CLng rounds.
    ''' </summary>
    Public Sub RunBetween(ByVal Start As TimeSpan, ByVal PeriodMinutes As Integer)
        Randomize()
        m_runBetweenStart = Start
        m_runBetweenPeriodMinutes = PeriodMinutes
        RunAt = Date.Today.Add( _
            Start.Add(New TimeSpan(CLng(Rnd() * PeriodMinutes) * TimeSpan.TicksPerMinute)))

    End Sub

    ''' <summary>
    ''' Both ends count, measured on d's own date: with 03:00 and 60 minutes, 03:30 is inside, while
    ''' 02:59 and 04:01 are not. For a window that runs past midnight, times after midnight fail the
    ''' first test.
    ''' </summary>
    Public Function IsInRunBetween(ByVal d As Date) As Boolean
        ' not between the times
        If d.TimeOfDay < m_runBetweenStart Then ' before first activity
            Return False
        End If

        ' after last
        If d > d.Date.Add(m_runBetweenStart.Add( _
            TimeSpan.FromMinutes(CDbl(m_runBetweenPeriodMinutes)))) Then
            Return False
        End If

        Return True

    End Function



    Private m_nextRunAt As DateTime = Nothing

    ''' <summary>
    ''' Set by Tick and cleared by Start after the step; while it is set Tick returns at once, so
    ''' ticks during a run are dropped instead of queued.
    ''' </summary>
    Private m_elapsed As Boolean = False

    Public ReadOnly Property NextRunAt As DateTime
        Get
            Return m_nextRunAt
        End Get
    End Property

    Public Property RunAt As DateTime
        Set(value As DateTime)
            SyncLock Me
                Dim Now As Date = Date.Now

                If m_timer Is Nothing Then
                    m_timer = New Timer
                Else
                    m_timer.Stop()
                End If

                m_runAt = value.TimeOfDay

                Dim TimeSpanToday As TimeSpan = Now.TimeOfDay
                Dim RunAtMilliseconds As Double
                If m_runAt.TotalMilliseconds > TimeSpanToday.TotalMilliseconds Then
                    RunAtMilliseconds = m_runAt.TotalMilliseconds - TimeSpanToday.TotalMilliseconds
                    RunAtMilliseconds = Math.Max(RunAtMilliseconds, 100)
                    m_nextRunAt = Now.AddMilliseconds(RunAtMilliseconds)
                    m_timer.Interval = CInt(RunAtMilliseconds)

                Else
                    ' Run time already passed: take the time to tomorrow's run, remove whole Every
                    ' periods and keep at least 20 s. With run 02:00, Every 6 and now 10:30, 15.5
                    ' h minus 12 h leaves 3.5 h, so the next run is 14:00.
                    RunAtMilliseconds = (m_runAt.Add(TimeSpan.FromDays(1)).TotalMilliseconds - TimeSpanToday.TotalMilliseconds)
                    Dim hours = RunAtMilliseconds / 1000.0 / 60.0 / 60.0
                    hours -= Math.Floor(hours / Me.Every) * Me.Every
                    RunAtMilliseconds = Math.Max(hours * 60.0 * 60.0 * 1000.0, 20000)

                    m_nextRunAt = Now.AddMilliseconds(RunAtMilliseconds)
                    m_timer.Interval = CInt(RunAtMilliseconds)

                End If

                ' Before Start the interval is only computed; Start sets Running first and then
                ' reassigns RunAt, so this line arms the timer.
                If Status = ServicePlugInStatus.Running Then
                    m_timer.Start()
                End If

            End SyncLock

        End Set
        Get
            Return Date.Today.Add(m_runAt)
        End Get
    End Property


    Public Overrides Sub Start()
        SyncLock Me
            If m_timer Is Nothing Then
                m_timer = New Timer
            End If
            m_timer.Name = Name

            SetStatus(ServicePlugInStatus.Running, "")

            Me.RunAt = Me.RunAt

            m_timer.Enabled = True
        End SyncLock


        ts.TraceEvent(TraceEventType.Information, 1, "Started scheduled process {0}. Next run at {1:yyyy-MM-dd HH:mm:ss} every {2:#0.####} hours", Name, NextRunAt, Every)


        Do While Status = ServicePlugInStatus.Running _
        AndAlso (Not Service.Stopping)

            ' re-start?
            NoDeadlock()

            Dim elapsed As Boolean = False
            SyncLock Me
                ' A flag set by Tick skips the wait; otherwise it waits up to 5 s for Tick's
                ' PulseAll or the base Stop's Pulse, and a timeout just re-checks Stopping and
                ' Status.
                If m_elapsed OrElse Monitor.Wait(Me, 5000, True) Then ' flagged or pulsed
                    If Service.Stopping _
                    OrElse Status <> ServicePlugInStatus.Running Then
                        Exit Do

                    ElseIf m_elapsed Then
                        elapsed = True

                    End If

                End If
            End SyncLock

            If elapsed Then
                NoDeadlock()
                ts.TraceEvent(TraceEventType.Information, 1, "Plug-in {0} has started", Name)
                Dim ex As Exception = Nothing

                SyncLock Me
                    m_execStart = Date.Now
                    m_deadlockTick = Date.Now
                    m_exec = True
                    m_callCount += 1
                End SyncLock

                ' The step's return value is ignored here; exceptions are logged below without
                ' ending the loop.
                Try
                    Try
                        OnProcessingStepNonSynchronized()
                    Finally
                        SyncLock Me
                            m_execDuration = Date.Now.Subtract(m_execStart).TotalSeconds
                            m_execStart = Nothing
                            m_deadlockTick = Nothing
                            m_exec = False
                        End SyncLock
                    End Try
                Catch ex2 As Exception
                    ex = ex2
                    Portal.Trace.Log(ex, Me)
                End Try

                m_elapsed = False

                Dim about As String
                If Service.Stopping Then
                    about = ". Service stopping."
                ElseIf Status <> ServicePlugInStatus.Running Then
                    about = ". Service plugin state: " & Me.StatusText
                Else
                    SyncLock Me
                        If m_timer IsNot Nothing Then
                            ' Tick has already switched the interval to Every hours, so the next
                            ' run is reported as that period from now.
                            m_nextRunAt = Date.Now.AddMilliseconds(CDbl(Me.m_timer.Interval))
                            m_timer.Enabled = True ' restart
                        End If
                    End SyncLock
                    about = ". Next run at " & Me.NextRunAt.ToString("ddd dd.MM.yyyy HH:mm:ss") & " every " & Format(Me.Every, "#0.####") & " hours"
                End If

                If ex Is Nothing Then
                    ts.TraceEvent(TraceEventType.Information, 1, "Plug-in {0} completed. {1}", Name, about)
                Else
                    ts.TraceEvent(TraceEventType.Warning, 1, "Plug-in {0} failed: {1}. {2}", Name, ex.Message, about)
                End If

            End If

        Loop

        SyncLock Me
            If m_timer IsNot Nothing Then
                m_timer.Stop()
            End If
        End SyncLock

        SetStatus(ServicePlugInStatus.Stopped, "Stopped")

    End Sub


    Private Sub m_timer_Tick(sender As Object, e As System.EventArgs) Handles m_timer.Tick
        Try
            SyncLock Me
                If m_elapsed Then
                    Return ' already flagged
                End If

                If m_timer Is Nothing Then Return ' changed in the meantime

                m_elapsed = True
                ' From the first tick on, runs repeat every Every hours counted from this tick: 24
                ' gives 86,400,000 ms. Above about 596 hours CInt overflows; the empty Catch
                ' swallows it after the flag is set, so Start still picks up the run within 5 s.
                m_timer.Interval = CInt(60 * 60 * 1000 * Me.Every)
                m_timer.Enabled = True ' restart again

                Monitor.PulseAll(Me) ' signal

            End SyncLock
        Catch : End Try

    End Sub


    ''' <summary>
    ''' Returns Information about the timer.
    ''' </summary>
    Public Function GetTimerInfoText() As String
        Try
            SyncLock Me
                If Me.m_timer IsNot Nothing Then
                    Dim t = "Timer: elapsed=" & m_elapsed & " enabled=" & Me.m_timer.Enabled & " Interval=" & System.TimeSpan.FromMilliseconds(Me.m_timer.Interval).ToString
                    If Me.m_timer.SignalTime <> Date.MinValue Then
                        t &= " sigtime=" & Me.m_timer.SignalTime.ToString("dd.MM.yyyy HH:mm:ss")
                    End If
                    Return t
                End If
            End SyncLock
        Catch : End Try

        Return "(error)"
    End Function

    Public Property [Every] As Double
        Set(value As Double)
            ' interval in hours, default is once a day
            m_every = value
            ' Reassigning RunAt recomputes the pending interval, so a new period applies before
            ' the next tick.
            Me.RunAt = Me.RunAt ' trigger an update

        End Set
        Get
            Return m_every
        End Get
    End Property

    Public Overrides Sub [Stop]()
        SyncLock Me
            ' The timer is disposed and cleared before the base Stop pulses the loop; Tick and
            ' Start's cleanup check for Nothing.
            m_timer.Dispose()
            m_timer = Nothing
            MyBase.Stop()
        End SyncLock
    End Sub

End Class
End Namespace
