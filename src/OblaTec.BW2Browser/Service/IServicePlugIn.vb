' A service plug-in reports its name, status, status text and restart delay. It exposes members to
' initialize it with its host service, start it, stop it and join its threads.
Namespace Service
    Public Interface IServicePlugIn
        ReadOnly Property Name As String
        ReadOnly Property Status As ServicePlugInStatus
        ReadOnly Property StatusText As String
        ReadOnly Property RestartDelay As Integer


        Sub Init(Service As BW2ServiceBase)
        Sub Start()
        Sub [Stop]()
        Sub JoinThreads()
    End Interface

    Public Enum ServicePlugInStatus
        NotInitialized = 0
        ''' <summary>
        ''' Initialized is set to NotInitialized, so both names have the value 0 and a status
        ''' comparison cannot tell them apart.
        ''' </summary>
        Initialized = NotInitialized

        Stopped = 2
        Paused = 5
        Running = 10
        Waiting = 20
        Terminating = 30
        Failed = 100
    End Enum
End Namespace
