Imports System.Threading

Namespace Service
''' <summary>
''' Start calls OnProcessingStep in a loop on the calling thread until Stop or Service.Stopping. It
''' also records timing for stall detection.
''' </summary>
Public MustInherit Class ServicePlugInBase
    Implements IServicePlugIn

    Private ts As New TraceSource("Portal.Service")

    Private m_Service As BW2ServiceBase

    Private WithEvents m_App As Application

    Private WithEvents m_Portal As Portal

    Private m_Status As ServicePlugInStatus = ServicePlugInStatus.NotInitialized

    Private m_StatusText As String = ""

    ''' <summary>
    ''' This is not locked. Start and Stop also write m_Status directly.
    ''' </summary>
    Protected Sub SetStatus(ByVal Status As ServicePlugInStatus, ByVal Text As [String])
        m_Status = Status
        m_StatusText = Text

    End Sub

    ''' <summary>
    ''' Underlying service
    ''' </summary>
    Protected ReadOnly Property Service As BW2ServiceBase
        Get
            Return m_Service
        End Get
    End Property

    ''' <summary>
    ''' Portal of the service
    ''' </summary>
    Protected ReadOnly Property Portal As Portal
        Get
            Return m_Portal

        End Get
    End Property

    ''' <summary>
    ''' Inheritor may place initialization here once the service is set
    ''' </summary>
    Protected Overridable Sub OnInit()
        ' empty
    End Sub

    Private Sub m_App_Logoff() Handles m_App.Logoff
        OnLogout()
    End Sub
    Private Sub m_Portal_ServerEvent(se As BW2Global.ServerEvent) Handles m_Portal.ServerEvent
        If se.ServerEvent_Type_ID = 6 _
        OrElse se.ServerEvent_Type_ID = 7 Then ' logoff or restart
            OnLogout()
        End If

    End Sub

    ''' <summary>
    ''' This runs once; later logoff events see Stopping already set.
    ''' </summary>
    Protected Overridable Sub OnLogout()
        ' Quit the service
        If Not Service.Stopping Then
            ts.TraceEvent(TraceEventType.Warning, 1, "Portal is shutting down. Terminating service....")
            Service.SetStopping(False)
        End If

    End Sub

    ''' <summary>
    ''' Assign underliing process to the service
    ''' </summary>
    Public Overridable Sub Init(ByVal Service As BW2ServiceBase) Implements IServicePlugIn.Init
        m_Service = Service
        ' The WithEvents fields are assigned before OnInit, so handlers are attached and Service
        ' and Portal are usable there.
        m_App = m_Service.BW2Application
        m_Portal = m_App.Portal

        OnInit() ' tell derived class
        If m_Status = ServicePlugInStatus.NotInitialized Then ' still null after init
            m_Status = ServicePlugInStatus.NotInitialized
        End If
    End Sub

    ''' <summary>
    ''' Returns the name of the service or derived class.
    ''' </summary>
    Public Overridable ReadOnly Property Name As String Implements IServicePlugIn.Name
        Get
            Return Me.[GetType]().Name
        End Get
    End Property


    ''' <summary>
    ''' Current status, use stop to stop the plugin
    ''' 
    ''' </summary>
    Public Overridable ReadOnly Property Status As ServicePlugInStatus Implements IServicePlugIn.Status
        Get
            Return m_Status
        End Get
    End Property
    ''' <summary>
    ''' Extended status text
    ''' </summary>
    Public Overridable ReadOnly Property StatusText As String Implements IServicePlugIn.StatusText
        Get
            If m_exec Then
                Return m_StatusText & " (processing)"
            End If
            Return m_StatusText
        End Get
    End Property

    ''' <summary>
    ''' All delays are in milliseconds.
    ''' </summary>
    Public Overridable ReadOnly Property RestartDelay As Integer Implements IServicePlugIn.RestartDelay
        Get
            Return 1000
        End Get
    End Property

    Public Overridable ReadOnly Property RescanDelayIfNoneAvailable As Integer
        Get
            Return 100
        End Get
    End Property

    ''' <summary>
    ''' This is used when the step returned True. The idle case waits 100 ms.
    ''' </summary>
    Public Overridable ReadOnly Property RescanDelayIfMoreAvailable As Integer
        Get
            Return 5000
        End Get
    End Property


#Region "statistics and monitoring"
    Friend m_exec As Boolean = False
    ''' <summary>
    ''' Nothing here is Date.MinValue, which means idle.
    ''' </summary>
    Friend m_execStart As Date = Nothing ' max nothing, current executing step time
    Friend m_execDuration As Double = -1 ' last step execute duration
    Friend m_deadlockTime As Double = 600 ' default 10 minute before a escalation occurs
    Friend m_deadlockTick As Date = Nothing ' when does a deadlock occur by hising this code.

    Friend m_callCount As Long = 0 ' how many times this thread was hit

    Public ReadOnly Property Processing As Boolean
        Get
            Return m_exec
        End Get
    End Property
    Public ReadOnly Property ProcessingStart As Date
        Get
            SyncLock Me
                Return m_execStart
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Retreive the timestamp the current step took
    ''' </summary>
    Public ReadOnly Property ProcessingTimeSeconds As Double
        Get
            SyncLock Me
                If m_exec Then
                    Return Date.Now.Subtract(m_execStart).TotalSeconds
                End If
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Retreive the processing time for the current request
    ''' </summary>
    Public ReadOnly Property BusyProcessingTimeSeconds As Double
        Get
            SyncLock Me
                If m_exec Then
                    Return Date.Now.Subtract(m_deadlockTick).TotalSeconds
                End If
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Retreive the timestamp the last step took
    ''' </summary>
    Public ReadOnly Property LastProcessingTimeSeconds As Double
        Get
            SyncLock Me
                Return m_execDuration
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' indicates the thread does not respond for a quite long time. Require to quick shutdown of the hallot thread.
    ''' </summary>
    Public Overridable ReadOnly Property IsDeadlocked As Boolean
        Get
            SyncLock Me
                If m_deadlockTime = 0 Then Return False ' disabled
                If Not m_exec Then Return False ' is not execuzing at the moment
                Return Date.Now.Subtract(m_deadlockTick).TotalSeconds >= Me.DeadlockTimeSeconds
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Long steps should call this periodically, or IsDeadlocked turns true.
    ''' </summary>
    Public Sub NoDeadlock()
        ' signal that we are active. Do not move forward if we are not active.
        SyncLock Me
            m_deadlockTick = Date.Now
        End SyncLock

    End Sub

    Public Property DeadlockTimeSeconds As Double
        Get
            SyncLock Me
                Return m_deadlockTime
            End SyncLock
        End Get
        Set(value As Double)
            SyncLock Me
                m_deadlockTime = value
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property ProcessedCount As Long
        Get
            Return m_callCount
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Stops the service. Base class sets status to IsRunning=false and Exec=termindating
    ''' Base class then will exit the exec and status is set to stop.
    ''' </summary>
    Public Overridable Sub [Stop]() Implements IServicePlugIn.Stop
        SyncLock Me

            ' A plug-in whose status is Null goes straight to Stopped. Otherwise Start sees
            ' Terminating and sets Stopped itself.
            If m_Status = ServicePlugInStatus.NotInitialized Then
                m_Status = ServicePlugInStatus.Stopped
            Else
                m_Status = ServicePlugInStatus.Terminating
            End If
            ' Wake up the Start methods
            Monitor.Pulse(Me)
        End SyncLock
    End Sub

    Private moreAvailable As Boolean = False

    ''' <summary>
    ''' Encapsulate The process step so the inhibitor does 
    ''' not have to run Monitor.synchronize.
    ''' It is not possible since the base class signals the off state
    ''' using systemor process xternal methods.
    ''' </summary>
    ''' <returns>mmore available</returns>
    Protected MustOverride Function OnProcessingStep() As Boolean

    ''' <summary>
    ''' Every plug-in of the service locks the same BW2Application object, so steps of different
    ''' plug-ins never overlap.
    ''' </summary>
    Protected Overridable Function OnProcessingStepNonSynchronized() As Boolean
        ' Sync all step with the synchronisation object 
        ' this is the BW2Application object as obtained by the service.
        SyncLock m_Service.BW2Application

            Return OnProcessingStep()
        End SyncLock
    End Function

    ''' <summary>
    ''' This exposes that lock for code running outside a step.
    ''' </summary>
    Protected Function SyncObject() As Object
        Return m_Service.BW2Application
    End Function

    ''' <summary>
    ''' Run the service. If this is not takes over you can literally hook a new thread to the
    ''' application
    ''' </summary>
    Public Overridable Sub Start() Implements IServicePlugIn.Start
        ' set the signal ready, also sign in as running!
        m_Status = ServicePlugInStatus.Running
        ' loop so long we do neccessary and haveno shutdown signal comming
        Do While m_Status = ServicePlugInStatus.Running _
        AndAlso (Not m_Service.Stopping)
            SyncLock Me
                m_execStart = Date.Now
                m_deadlockTick = Date.Now
                m_exec = True
                m_callCount += 1
            End SyncLock

            Try
                moreAvailable = OnProcessingStepNonSynchronized()
            Finally
                SyncLock Me
                    m_execDuration = Date.Now.Subtract(m_execStart).TotalSeconds
                    m_execStart = Nothing
                    m_deadlockTick = Nothing
                    m_exec = False
                End SyncLock
            End Try
            ' Wait releases the lock on Me, so Stop can pulse it and cut the delay short.
            SyncLock Me
                If moreAvailable Then
                    Threading.Monitor.Wait(Me, RescanDelayIfMoreAvailable, True)

                Else ' idle
                    Threading.Monitor.Wait(Me, RescanDelayIfNoneAvailable, True)
                End If

            End SyncLock

        Loop
        ' thread must be signalled to stop.

        m_Status = ServicePlugInStatus.Stopped
    End Sub

    ''' <summary>
    ''' The base class starts no extra threads, so there is nothing to join.
    ''' </summary>
    Public Overridable Sub JoinThreads() Implements IServicePlugIn.JoinThreads
    End Sub
End Class
End Namespace
