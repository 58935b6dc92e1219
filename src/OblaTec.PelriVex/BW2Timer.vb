Imports System.Globalization
Imports System.Threading

''' <summary>
''' Runs one background thread that raises Tick every Interval milliseconds while started. The
''' thread waits on the instance's monitor, and Start, Stop, Interval and Dispose wake it with
''' Monitor.Pulse so it works out its wait again. Tick is raised on that thread while the lock is
''' held, so other threads that call these members block until the handler returns.
''' </summary>
Public Class BW2Timer
    Implements IDisposable
    Private m_thread As Thread
    Private m_interval As Integer = 1000
    Private m_disposed As Boolean = False
    Private m_name As String = ""
    Private m_started As Boolean = False
    ''' <summary>
    ''' True only while a Tick handler runs. Start, Stop and Dispose then skip pulsing, because the
    ''' worker is not waiting and rechecks the state after the handler returns.
    ''' </summary>
    Private m_tick As Boolean = False
    Private m_autorestart As Boolean = True
    Private m_signalTime As Date
    ''' <summary>
    ''' Number of consecutive one-second idle waits the stopped worker survives before it exits.
    ''' With the default of 10 the thread ends about ten seconds after Stop, and the next Start
    ''' creates a new one.
    ''' </summary>
    Private m_KeepAliveOnStop As Integer = 10

    Public Event Tick(sender As Object, e As EventArgs)

    Public Event Disposed(sender As Object, e As EventArgs)

    Public Sub New()

    End Sub

    Public Property Name() As String
        <DebuggerStepThrough()>
        Get
            Return m_name
        End Get
        <DebuggerStepThrough()>
        Set(value As String)
            m_name = value
        End Set
    End Property

    Public Property KeepAliveOnStop As Integer
        Get
            Return m_KeepAliveOnStop
        End Get

        Set(value As Integer)
            m_KeepAliveOnStop = value
        End Set
    End Property

    ''' <summary>
    ''' Number of milliseconds between each Tick
    ''' </summary>
    Public Property Interval() As Integer
        <DebuggerStepThrough()>
        Get
            Return m_interval
        End Get
        <DebuggerStepThrough()>
        Set(value As Integer)
            SyncLock Me
                m_interval = value
                ' A running worker that is waiting is restarted so the new interval applies at
                ' once rather than after the pending wait. During a Tick, the loop reads the new
                ' Interval on its next pass.
                If m_started AndAlso Not m_tick Then
                    [Stop]()
                    Start()
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether or not the timer's interval should be restarted automatically after each Tick
    ''' </summary>
    Public Property AutoReset() As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_autorestart
        End Get
        <DebuggerStepThrough()>
        Set(value As Boolean)
            m_autorestart = value
        End Set
    End Property

    Public Property Enabled() As Boolean
        <DebuggerStepThrough()>
        Get
            SyncLock Me
                Return m_started
            End SyncLock
        End Get
        <DebuggerStepThrough()>
        Set(value As Boolean)
            SyncLock Me
                ' Setting True while already started changes nothing here, whereas calling Start
                ' directly would restart the countdown.
                If m_started AndAlso Not value Then
                    [Stop]()
                ElseIf Not m_started Then
                    If value Then
                        Start()
                    End If
                End If
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property SignalTime() As Date
        <DebuggerStepThrough()>
        Get
            Return m_signalTime
        End Get
    End Property

    <DebuggerStepThrough()>
    Public Sub Start()
        SyncLock Me
            If Not m_started Then
                m_started = True
                ' Inside a Tick handler the worker is busy and rereads m_started afterwards, so it
                ' needs neither a new thread nor a pulse.
                If Not m_tick Then
                    If m_thread Is Nothing Then
                        m_thread = New Thread(New ThreadStart(AddressOf Run))
                        m_thread.Name = "Timer-Thread: " & Name
                        m_thread.IsBackground = True
                        m_thread.Start()
                    Else
                        ' The existing worker is idling in its one-second wait, and the pulse
                        ' wakes it so it begins waiting the full Interval.
                        Monitor.Pulse(Me)
                    End If
                End If
            Else
                ' Calling Start while already started restarts the current countdown, since the
                ' woken worker begins a fresh wait.
                Monitor.Pulse(Me)
            End If
        End SyncLock
    End Sub

    <DebuggerStepThrough()>
    Public Sub [Stop]()
        SyncLock Me
            If m_started Then
                m_started = False
                If Not m_tick Then
                    Monitor.Pulse(Me)
                End If
            End If
        End SyncLock
    End Sub

    <DebuggerStepThrough()>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Me
            m_disposed = True
            m_started = False
            ' Clearing the reference makes the worker's signalled branch exit. If Dispose happens
            ' during a Tick, the While test ends the loop after the handler returns.
            m_thread = Nothing
            If Not m_tick Then
                Monitor.PulseAll(Me) ' wake up to finish
            End If
        End SyncLock
        ' Raised outside the lock, so Disposed handlers do not hold the timer's monitor.
        RaiseEvent Disposed(Me, EventArgs.Empty)
    End Sub

    Private Sub Run()
        ' Tick handlers on this thread format and parse with the invariant culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture

        Dim i As Integer = 0
        SyncLock Me
            While Not m_disposed
                Dim j As Integer = Interval
                ' While stopped, the worker polls once a second so each timeout can count toward
                ' KeepAliveOnStop.
                If Not m_started Then
                    j = 1000
                End If
                ' Wait releases the lock while it waits, then returns True when pulsed and False
                ' on timeout.
                If Monitor.Wait(Me, j, True) Then
                    ' signalled
                    i = 0
                    ' A pulse resets the idle count, and the worker ends if Dispose has run.
                    If m_disposed OrElse m_thread Is Nothing Then Exit Sub
                ElseIf Not m_disposed AndAlso Not m_started Then
                    i += 1
                    If i >= m_KeepAliveOnStop Then
                        ' Clearing the reference makes the next Start create a fresh thread.
                        m_thread = Nothing
                        Exit Sub
                    End If
                ElseIf Not m_disposed AndAlso m_started Then
                    ' run tick
                    If Not m_autorestart Then
                        ' With AutoReset off the timer stops before the handler runs, giving one
                        ' Tick per Start. For example, with Interval 250 a Tick fires about 250 ms
                        ' after Start, then the worker idles in one-second waits and exits after
                        ' KeepAliveOnStop of them.
                        m_started = False
                    End If
                    Try
                        m_tick = True
                        m_signalTime = Date.Now
                        RaiseEvent Tick(Me, EventArgs.Empty)
                    Finally
                        ' Cleared in Finally so m_tick is reset even when a handler throws.
                        m_tick = False
                    End Try
                End If
            End While
        End SyncLock
    End Sub
End Class
