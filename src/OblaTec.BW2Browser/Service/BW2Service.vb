' Base for a Windows service that hosts plug-ins: OnStart launches a background main thread, and
' each plug-in is paired by index with its own thread, which keeps restarting it until the shared
' stop flag is set. Configure must run before start-up, because it creates the performance
' counters and the type-keyed instance registry that later calls rely on. Stopping goes through
' SetStopping, which raises the flag, wakes waiters and stops active plug-ins; OnStop then joins
' the main thread and disposes counters and registered instances. Diagnostics helpers trace
' plug-in states, thread stacks and deadlocks, and can kill the process. A separate Timer class
' raises ticks from its own thread using Monitor waits.
Option Explicit On
Option Strict On

Imports System.Threading
Imports OblaTec.BW2Global
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceProcess
Imports System.Timers
Imports System.Xml
Imports Nortavex
Imports System.Reflection
Imports OblaTec.BW2Browser.JobEngine
Imports System.Text

Namespace Service

    Partial Public Class BW2ServiceBase
        Inherits System.ServiceProcess.ServiceBase

        Const StartItemGuid As String = "b58a44b1-61eb-48a9-8516-657ae558d804"
        ''' <summary>
        ''' Besides its name, DumpServices uses this value as the column width (30) to which plug-in
        ''' names are padded.
        ''' </summary>
        Public Const MaxServerWaitingTimeInSeconds As Integer = 30

        ''' <summary>
        ''' Nothing until Configure runs; OnStop disposes it.
        ''' </summary>
        Dim m_PerformanceCounters As Diagnostics.PerformanceCounters
        Private tsPortalService As New TraceSource("Portal.Service")
        ''' <summary>
        ''' Dump output has its own trace source, so it can be routed or filtered apart from
        ''' ordinary service events.
        ''' </summary>
        Private tsPortalServiceDump As New TraceSource("Portal.Service.Dump")

        ''' <summary>
        ''' Keyed by exact Type and created in Configure, so registering or looking up before
        ''' Configure fails. OnStop disposes every value and then empties it.
        ''' </summary>
        Private m_RegistredTypeInstances As Dictionary(Of Type, IDisposable)
        Protected XmlConfig As XmlDocument

        Private components As System.ComponentModel.IContainer

        ''' <summary>
        ''' Traces Critical event 1009 with the terminating flag, thread and exception text, then
        ''' dumps plug-in states. On Error Resume Next lets it continue past any failure while
        ''' building or writing the message, so the dump is still attempted.
        ''' </summary>
        Public Sub OnUnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
            On Error Resume Next
            Dim sb As New StringBuilder("Unhandled Exception: " & vbCrLf & "Terminating=" & e.IsTerminating & vbCrLf)
            Dim currentThread As Thread = Thread.CurrentThread
            sb.AppendLine("Thread=" & currentThread.ManagedThreadId & " " & currentThread.Name)
            ' ExceptionObject need not be an Exception; in that case only the header and thread
            ' lines are traced.
            If TypeOf (e.ExceptionObject) Is Exception Then
                sb.Append("Exception=")
                BW2Exception.ToString(DirectCast(e.ExceptionObject, Exception), sb)
            End If
            tsPortalService.TraceEvent(TraceEventType.Critical, 1009, sb.ToString)
            DumpServices()
        End Sub

        Public Sub New()
            MyBase.New()

            'This call is required by the Component Designer.
            InitializeComponent()

            ' The handler stays attached to the AppDomain for the life of the process; each
            ' instance adds one more.
            AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        End Sub

        'BW2ServiceBase overrides dispose to clean up the component list.
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Derived classes receive the plug-in collection before the designer components
                ' are released. This runs only on explicit disposal, not from finalization.
                OnDispose(m_servicePlugIns)
                If components IsNot Nothing Then
                    components.Dispose()
                    components = Nothing
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public ReadOnly Property ServicePerformanceCounters() As Diagnostics.PerformanceCounters
            Get
                Return m_PerformanceCounters
            End Get
        End Property

        ''' <summary>
        ''' Rejects calls while stopping, Nothing values, and a second registration of the same
        ''' Type, so each Type maps to exactly one instance. The registry takes ownership, because
        ''' OnStop disposes the value.
        ''' </summary>
        Public Sub RegisterTypeInstance(ByVal type As Type, ByVal value As IDisposable)
            If Stopping Then
                Throw New InvalidOperationException("Cannot register instances as the service is being stopped")
            End If
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            If m_RegistredTypeInstances.ContainsKey(type) Then
                Throw New InvalidOperationException(String.Format("Type [{0}] has already been registered", type))
            End If
            m_RegistredTypeInstances.Add(type, value)
        End Sub

        ''' <summary>
        ''' Lookup is by exact GetType(T), not by assignability, and returns Nothing when absent.
        ''' DirectCast requires the stored value to actually be a T.
        ''' </summary>
        Public Function GetRegisteredTypeInstance(Of T)() As T
            If Stopping Then
                Throw New InvalidOperationException("Cannot retrieve registered instances as the service is being stopped")
            End If

            If m_RegistredTypeInstances.ContainsKey(GetType(T)) Then
                Return DirectCast(m_RegistredTypeInstances(GetType(T)), T)
            End If

            Return Nothing
        End Function

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
        End Sub


        Dim LoginPortalGuid As String = ""
        Dim LoginPortalUser As String
        Dim LoginPortalPassword As String = ""
        Dim m_StartupPath As String = ""
        Dim m_StartupDllPath As String = ""
        ''' <summary>
        ''' Must be called before OnStart. It stores login and path settings, registers the portal
        ''' for tracing under ServiceName, and creates the counters and registry used by the rest of
        ''' the class.
        ''' </summary>
        Public Sub Configure(ByVal portal As String, ByVal user As String, ByVal pwd As String, ByVal startupPath As String, ByVal startupDllPath As String, Optional ByVal config As XmlDocument = Nothing)
            LoginPortalGuid = portal
            LoginPortalUser = user
            LoginPortalPassword = pwd
            Me.m_StartupPath = startupPath
            Me.m_StartupDllPath = startupDllPath
            Me.XmlConfig = config
            Diagnostics.TraceManager.RegisterPortal(portal, startupPath, Me.ServiceName)
            m_PerformanceCounters = New Diagnostics.PerformanceCounters("PrimeService", Me.ServiceName)
            m_RegistredTypeInstances = New Dictionary(Of Type, IDisposable)
        End Sub

        ''' <summary>
        ''' Override hook for releasing plug-in resources; it does nothing here.
        ''' </summary>
        Protected Overridable Sub OnDispose(ByVal servicePlugIns As ServicePlugIns)

        End Sub

        ''' <summary>
        ''' Override hook, called through CreateServicePlugIns, in which derived classes add their
        ''' plug-ins to the collection.
        ''' </summary>
        Protected Overridable Sub OnCreateServicePlugIns(ByVal servicePlugIns As ServicePlugIns)
        End Sub


        ''' <summary>
        ''' Returns 90; derived classes may override it to supply another value.
        ''' </summary>
        Protected Overridable Function StopTimeout() As Integer
            Return 90
        End Function

        ''' <summary>
        ''' Started by OnStart and joined by OnStop, which blocks until this thread ends.
        ''' </summary>
        Private m_mainThread As Thread
        ''' <summary>
        ''' Parallel to m_PlugIns: the thread at index i runs the plug-in at index i.
        ''' PlugInStartMethod, CheckDeadlocks and m_StopTimer_Elapsed all depend on that alignment.
        ''' </summary>
        Private m_pluginThreads As Thread() = New Thread() {}
        Private m_PlugIns As IServicePlugIn() = New IServicePlugIn() {}
        ''' <summary>
        ''' Set by SetStopping or by a plug-in failure, and polled by every plug-in restart loop.
        ''' </summary>
        Private m_Stop As Boolean = False
        Private Sub CreateServicePlugIns()
            OnCreateServicePlugIns(m_servicePlugIns)
        End Sub

        ''' <summary>
        ''' CR, LF, tab and space: the characters trimmed from both ends of text-file configuration
        ''' values.
        ''' </summary>
        Private Shared whiteSpaceChars As Char() = (vbCrLf & vbTab & " ").ToCharArray

        ''' <summary>
        ''' A missing node yields the default, but a present empty node yields "" rather than the
        ''' default.
        ''' </summary>
        Private Function GetXmlValue(ByVal node As System.Xml.XmlNode, ByVal defaultVal As String) As String
            If node Is Nothing Then Return defaultVal
            Return node.InnerText
        End Function
        ''' <summary>
        ''' Reads Service/Properties/&lt;key&gt; below the document element. The key is spliced
        ''' verbatim into the XPath expression, so it must be a valid path step.
        ''' </summary>
        Public Function GetConfigurationValue(ByVal key As String, Optional ByVal defaultVal As String = Nothing) As String
            If XmlConfig Is Nothing Then Return defaultVal
            Dim node As XmlNode = XmlConfig.DocumentElement.SelectSingleNode("Service/Properties/" & key)
            Return GetXmlValue(node, defaultVal)
        End Function

        ''' <summary>
        ''' Resolves a value in priority order: portal registry entry, then the XML config, then a
        ''' text file found by walking up from the startup directory, and finally defaultVal. A
        ''' source that gives "" falls through to the next source.
        ''' </summary>
        Public Function GetConfigurationValueExtended(ByVal key As String, Optional ByVal defaultVal As String = Nothing, Optional ByVal registryKey As String = Nothing, Optional ByVal fromFileName As String = Nothing) As String
            Dim val As String = ""
            Try
                'check registry 
                If registryKey <> "" Then
                    Try
                        ' Locks the application object so registry reads from different threads
                        ' are serialized.
                        SyncLock Me.BW2Application
                            val = Me.BW2Application.Portal.RegistryEntry(registryKey)
                        End SyncLock
                    Catch
                    End Try
                End If

                'config file
                If val = "" AndAlso Me.XmlConfig IsNot Nothing Then
                    Dim nd As System.Xml.XmlNode = XmlConfig.DocumentElement.SelectSingleNode("Service/Properties/" & key)
                    If nd IsNot Nothing Then
                        val = nd.InnerText
                    End If
                End If

                'txt file
                If val = "" Then
                    Dim startupDir As String = BW2Application.StartupPath
                    Dim diStartupDir As New DirectoryInfo(startupDir)
                    ' Pre-seeding the default means a search that finds no usable file still
                    ' returns defaultVal.
                    val = defaultVal
                    If fromFileName = "" Then
                        fromFileName = OblaTec.BW2Browser.Tools.StringFunctions.CleanFilename(key) & ".txt"
                    End If
                    Do
                        Dim aFile = diStartupDir.GetFiles(fromFileName)
                        ' Exactly one match is required. Zero matches, or several when the name
                        ' contains wildcards, moves the search to the parent directory.
                        If aFile.Length = 1 Then
                            Using sr As StreamReader = aFile(0).OpenText()
                                val = sr.ReadToEnd
                                val = val.TrimStart(whiteSpaceChars).TrimEnd(whiteSpaceChars)
                                ' A file that is empty after trimming does not end the search; the
                                ' walk continues upward.
                                If val <> "" Then
                                    Exit Do
                                End If
                            End Using
                        End If
                        ' For example, a startup path of C:\A\B searches C:\A\B and then C:\A. The
                        ' parent after that is the root C:\, which ends the loop, so the root
                        ' itself is not searched.
                        diStartupDir = diStartupDir.Parent
                    Loop While diStartupDir.FullName <> diStartupDir.Root.FullName
                End If

                ' This covers a whitespace-only file as well, since reading it overwrote val with
                ' "".
                If val = "" Then
                    val = defaultVal
                End If

            Catch
                ' Any exception, including file access errors, yields defaultVal.
                val = defaultVal
            End Try

            Return val
        End Function


        ''' <summary>
        ''' Sealed, so derived classes cannot bypass it. It marks the stop as Unexpected until
        ''' OnStop or a scheduled stop changes that, then returns at once while the plug-in work
        ''' runs on the main thread.
        ''' </summary>
        Protected NotOverridable Overrides Sub OnStart(ByVal args As String())
            m_ServiceStoppingType = ServiceStoppingType.Unexpected

            tsPortalService.TraceEvent(TraceEventType.Information, 1, "Starting up {0} version {1}", ServiceName, System.Reflection.Assembly.GetExecutingAssembly.GetName.Version)

            Dim th As New Thread(AddressOf RunPlugins)
            th.Name = "CYRIVO Service Main Thread"
            ' As a background thread, it does not by itself keep the process alive.
            th.IsBackground = True
            Me.m_mainThread = th
            th.Start()

        End Sub

        ''' <summary>
        ''' When it elapses, m_StopTimer_Elapsed logs diagnostics and kills the process.
        ''' </summary>
        Private WithEvents m_StopTimer As New System.Timers.Timer

        ''' <summary>
        ''' Records why the service stopped: OnStart sets Unexpected, OnStop sets Explicit, and
        ''' SetStopping(True) sets Scheduled.
        ''' </summary>
        Private m_ServiceStoppingType As ServiceStoppingType = ServiceStoppingType.Unexpected

        Private Enum ServiceStoppingType As Integer
            Unexpected = 0
            [Explicit] = 1
            Scheduled = 2
        End Enum


        ''' <summary>
        ''' Body of each plug-in thread. It finds its plug-in by matching the current thread against
        ''' m_pluginThreads, then repeatedly starts the plug-in and waits for its threads until
        ''' m_Stop is set.
        ''' </summary>
        Private Sub PlugInStartMethod()
            Dim plugIn As IServicePlugIn = Nothing
            Try
                Dim i As Integer
                Dim lastInd As Integer = m_pluginThreads.GetUpperBound(0)
                For i = 0 To lastInd
                    If Thread.CurrentThread Is m_pluginThreads(i) Then
                        plugIn = m_PlugIns(i)
                    End If
                Next

                If plugIn Is Nothing Then
                    tsPortalService.TraceEvent(TraceEventType.Critical, 1002, "PlugIn not found....")
                    Exit Sub
                End If

                Do While Not m_Stop
                    plugIn.Start()
                    plugIn.JoinThreads()

                    ' RestartDelay is slept in milliseconds. A value of zero or less restarts the
                    ' plug-in immediately without a log entry.
                    If plugIn.RestartDelay > 0 AndAlso Not m_Stop Then
                        tsPortalService.TraceEvent(TraceEventType.Warning, 1, "Restarting service plug-in {0} ....", plugIn.Name)
                        Thread.Sleep(plugIn.RestartDelay)
                    End If

                Loop
            Catch ex As Exception

                ' Setting the shared flag ends every plug-in's restart loop after its current run.
                ' Stop is not called on the other plug-ins here.
                m_Stop = True
                tsPortalService.TraceEvent(TraceEventType.Critical, 1002, "Stopping prime service due to plug-in error in {0}: {1} {2}. Status: {3}", plugIn.Name, ex.Message, ex.StackTrace, plugIn.StatusText)
                Try
                    ' Waits once more for the failed plug-in's threads; any error from that wait
                    ' is ignored.
                    plugIn.JoinThreads()
                Catch
                End Try

            End Try
        End Sub

        ''' <summary>
        ''' Created at field initialization with this service as owner, and handed to
        ''' OnCreateServicePlugIns and OnDispose.
        ''' </summary>
        Private m_servicePlugIns As ServicePlugIns = New ServicePlugIns(Me)
        ''' <summary>
        ''' Order matters: signal the stop, wait for the main thread, and only then dispose the
        ''' counters and registered instances that plug-ins might still be using.
        ''' </summary>
        Protected Overrides Sub OnStop()
            Me.m_ServiceStoppingType = ServiceStoppingType.Explicit
            ' Passing False keeps the stopping type Explicit instead of Scheduled.
            SetStopping(False)

            Me.m_mainThread.Join()


            ' Depends on Configure having created the counters.
            DirectCast(m_PerformanceCounters, IDisposable).Dispose()

            For Each dsp As IDisposable In m_RegistredTypeInstances.Values
                ' Errors are swallowed so that one failing Dispose does not prevent the others.
                Try
                    dsp.Dispose()
                Catch ex As Exception
                End Try
            Next
            m_RegistredTypeInstances.Clear()
            tsPortalService.TraceEvent(TraceEventType.Information, 0, "Prime service has been stopped")

        End Sub

        ''' <summary>
        ''' On Error Resume Next lets the loop attempt Stop on each remaining plug-in even if one
        ''' Stop call throws.
        ''' </summary>
        Public Sub SetStopping(ByVal isScheduledStop As Boolean)
            On Error Resume Next
            tsPortalService.TraceEvent(TraceEventType.Information, 1, "Prime service is stopping....")

            If isScheduledStop Then
                Me.m_ServiceStoppingType = ServiceStoppingType.Scheduled
            End If

            ' The flag is set before pulsing, so any thread woken from Monitor.Wait on this object
            ' sees that the service is stopping.
            m_Stop = True
            SyncLock Me
                Monitor.PulseAll(Me)
            End SyncLock

            Dim i As Integer
            Dim lastInd As Integer = m_PlugIns.GetUpperBound(0)
            For i = 0 To lastInd
                ' Only Paused, Running or Waiting plug-ins are told to stop; plug-ins in other
                ' states are left alone.
                Select Case m_PlugIns(i).Status
                    Case ServicePlugInStatus.Paused, ServicePlugInStatus.Running, ServicePlugInStatus.Waiting
                        m_PlugIns(i).Stop()
                End Select
            Next

        End Sub

        Public ReadOnly Property Stopping() As Boolean
            Get
                Return m_Stop
            End Get
        End Property

        Dim bDump As Boolean = True
        ''' <summary>
        ''' Dumps whenever Dump is "2", or once when it changes from unset to set. bDump starts
        ''' True, so a Dump of "1" on the first call does not dump; clearing it and later setting it
        ''' to "1" again does.
        ''' </summary>
        Public Sub CheckDump()
            Dim bwas As Boolean = bDump
            Dim vl = GetConfigurationValueExtended("Dump", "")
            bDump = vl <> ""
            If vl = "2" OrElse (bDump AndAlso Not bwas) Then
                'first time
                DumpServices()
            End If
        End Sub

        ''' <summary>
        ''' Lists only Running or Terminating plug-ins, with deadlock marker, processing start,
        ''' processed count and schedule. Any error is traced instead of being thrown.
        ''' </summary>
        Public Sub DumpServices(Optional ByVal OnlyRunning As Boolean = False)
            Try
                Dim lastInd As Integer = m_PlugIns.GetUpperBound(0)
                Dim i As Integer
                Dim cnt As Integer = 0
                For i = 0 To lastInd
                    If m_PlugIns(i).Status = ServicePlugInStatus.Running OrElse m_PlugIns(i).Status = ServicePlugInStatus.Terminating Then
                        cnt += 1

                        ' The header is written once, before the first listed plug-in; when no
                        ' plug-in qualifies, nothing is written.
                        If cnt = 1 Then
                            tsPortalServiceDump.TraceEvent(TraceEventType.Information, 1, "DumpServices State: " & CStr(IIf(Stopping, "Stopping", "Running")))
                        End If

                        Dim infoText As String = ""
                        Dim pStart As String = "(not processing)       "
                        Dim dlText As String = ""
                        If TypeOf (m_PlugIns(i)) Is ServicePlugInBase Then
                            Dim plugInBase = CType(m_PlugIns(i), ServicePlugInBase)
                            If plugInBase.IsDeadlocked Then
                                dlText = "**** "
                            End If
                            Dim ps As Date = plugInBase.ProcessingStart
                            ' Nothing stands for Date.MinValue here, meaning the plug-in is not
                            ' currently processing.
                            If ps <> Nothing Then
                                pStart = Format(ps, "dd.MM.yyyy HH:mm:ss.fff")
                            End If
                            pStart = pStart & " Count=" & CStr(plugInBase.ProcessedCount).PadLeft(6)
                        End If

                        If TypeOf (m_PlugIns(i)) Is ScheduledServicePlugInBase Then
                            Dim scheduledPlugIn = CType(m_PlugIns(i), ScheduledServicePlugInBase)
                            Dim nr As Date = scheduledPlugIn.NextRunAt
                            If nr <> Nothing Then
                                ' Every is read as hours; for example, Every = 1.5 prints
                                ' 01:30:00.
                                pStart = pStart & " (next run at " & Format(nr, "dd.MM.yyyy HH:mm:ss.fff") & " every " & TimeSpan.FromHours(scheduledPlugIn.Every).ToString & ")"
                            End If

                            pStart = pStart & " (" & scheduledPlugIn.GetTimerInfoText() & ")"
                        End If

                        tsPortalServiceDump.TraceEvent(TraceEventType.Information, 1, dlText & "DumpServices PlugIn: " & m_PlugIns(i).Name.PadRight(MaxServerWaitingTimeInSeconds) & " Status=" & m_PlugIns(i).Status.ToString.PadRight(10) & " Info=" & pStart & " Text=" & m_PlugIns(i).StatusText & vbCrLf & infoText)

                    End If
                Next
            Catch ex As Exception
                tsPortalServiceDump.TraceEvent(TraceEventType.Error, 1, "Service dump failed: {0} {1}", ex.Message, ex.StackTrace)
            End Try

        End Sub

        ''' <summary>
        ''' Traces a thread's name, state and stack for diagnosis.
        ''' </summary>
        Public Sub DumpThread(ByVal th As System.Threading.Thread)
            Try
                Dim stack As String = ""
                Try
                    Dim st As System.Diagnostics.StackTrace = Nothing
                    Try
                        ' The thread is suspended so its stack can be captured, and Resume sits in
                        ' Finally so it is not left suspended if capture fails. The inner Catch
                        ' swallows failures, so a failed capture logs nothing.
                        th.Suspend()
                        st = New System.Diagnostics.StackTrace(th, True)
                    Finally
                        th.Resume()
                    End Try
                    stack = st.ToString
                    tsPortalServiceDump.TraceEvent(TraceEventType.Information, 1, "{0} {1} {2}", th.Name, th.ThreadState, stack)
                Catch
                End Try
            Catch ex As Exception
                tsPortalServiceDump.TraceEvent(TraceEventType.Error, 1, "DumpThread failed: {0} {1}", ex.Message, ex.StackTrace)
            End Try
        End Sub


        ''' <summary>
        ''' Every deadlocked plug-in has its thread aborted. The first one found also triggers a
        ''' single warning and dump, and any deadlock then stops the whole service.
        ''' </summary>
        Public Sub CheckDeadlocks()
            Dim bDL As Boolean = False
            Dim i As Integer
            Dim lastInd As Integer = m_PlugIns.GetUpperBound(0)
            For i = 0 To lastInd
                If TypeOf (m_PlugIns(i)) Is ServicePlugInBase Then
                    Dim plugInBase = CType(m_PlugIns(i), ServicePlugInBase)
                    If plugInBase.IsDeadlocked Then
                        If bDL = False Then
                            bDL = True
                            tsPortalService.TraceEvent(TraceEventType.Warning, 1, "Potential deadlock detected.Plug-in {0} is not responding for {1:0.000} seconds. See Dump for details.", m_PlugIns(i).Name, plugInBase.ProcessingTimeSeconds)
                            DumpServices()
                        End If
                        If Me.m_pluginThreads(i) IsNot Nothing Then
                            Me.m_pluginThreads(i).Abort()
                            ' Clearing the slot prevents a second abort and makes
                            ' m_StopTimer_Elapsed skip this plug-in.
                            Me.m_pluginThreads(i) = Nothing
                        End If
                    End If
                End If

            Next

            If bDL Then
                SetStopping(False)
            End If
        End Sub

        Dim m_CYRIVO As Application
        ''' <summary>
        ''' GetConfigurationValueExtended uses this object as a lock and as the source of
        ''' StartupPath.
        ''' </summary>
        Public ReadOnly Property BW2Application() As Application
            Get
                Return m_CYRIVO
            End Get
        End Property
        ''' <summary>
        ''' Last-resort shutdown: it logs the status of plug-ins that still have a thread slot,
        ''' dumps services and the main thread's stack, then kills the process. Environment.Exit(-1)
        ''' is reached only if Kill throws.
        ''' </summary>
        Private Sub m_StopTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_StopTimer.Elapsed
            tsPortalService.TraceEvent(TraceEventType.Critical, 1000, "Service will be terminated after a timeout.")
            Dim i As Integer
            Dim lastInd As Integer = m_PlugIns.GetUpperBound(0)
            For i = 0 To lastInd
                If Me.m_pluginThreads(i) IsNot Nothing Then
                    Try
                        tsPortalService.TraceEvent(TraceEventType.Verbose, 1, "Status of plug-in {0} is {1}", m_PlugIns(i).Name, m_PlugIns(i).Status)
                    Catch
                    End Try
                End If
            Next
            DumpServices()
            DumpThread(m_mainThread)
            tsPortalService.TraceEvent(TraceEventType.Critical, 1000, "Killing the service process.")
            Try
                System.Diagnostics.Process.GetCurrentProcess().Kill()
            Catch ex As Exception
                tsPortalService.TraceEvent(TraceEventType.Critical, 1000, "Kill failed: {0}", ex.Message)
            End Try

            System.Environment.Exit(-1)
        End Sub

        ''' <summary>
        ''' Public wrappers that let code outside the class drive the protected OnStart and OnStop.
        ''' </summary>
        Public Sub StartService(ByVal args() As String)
            OnStart(args)
        End Sub

        Public Sub StopService()
            OnStop()
        End Sub

        ''' <summary>
        ''' Typed wrapper over an ArrayList. It is filled by derived classes in
        ''' OnCreateServicePlugIns and gives access back to the owning service.
        ''' </summary>
        Public Class ServicePlugIns
            Private m_al As New ArrayList
            Private m_service As BW2ServiceBase

            Friend Sub New(ByVal service As BW2ServiceBase)
                m_service = service
            End Sub

            Public Sub Add(ByVal value As IServicePlugIn)
                m_al.Add(value)
            End Sub
            Public ReadOnly Property Count() As Integer
                Get
                    Return m_al.Count
                End Get
            End Property
            Default Public ReadOnly Property Item(ByVal index As Integer) As IServicePlugIn
                Get
                    Return CType(m_al(index), IServicePlugIn)
                End Get
            End Property
            Public Function ToArray() As IServicePlugIn()
                ' Returns a typed copy of the array; changes to it do not affect the collection.
                Return CType(m_al.ToArray(GetType(IServicePlugIn)), IServicePlugIn())
            End Function

            Public ReadOnly Property Service() As BW2ServiceBase
                Get
                    Return m_service
                End Get
            End Property

        End Class

    End Class

    ''' <summary>
    ''' Fires Tick on its own dedicated thread using Monitor.Wait on this object with Interval as
    ''' the timeout. Start, Stop, Interval and Dispose pulse the waiting thread to re-time it or end
    ''' it. The next wait begins only after the handler returns, so with Interval 1000 and a 300 ms
    ''' handler, ticks come about 1300 ms apart.
    ''' </summary>
    Public Class Timer
        Implements IDisposable

        Dim m_thread As Thread
        Dim m_interval As Integer = 1000
        Dim m_disposed As Boolean = False
        Dim m_name As String = ""
        Dim m_started As Boolean = False
        Dim m_tick As Boolean = False
        Dim m_autorestart As Boolean = True
        Dim m_signalTime As Date
        ''' <summary>
        ''' Number of consecutive one-second idle waits the thread survives while stopped; with 70,
        ''' it exits after about 70 s. A later Start then creates a new thread.
        ''' </summary>
        Dim m_KeepAliveOnStop As Integer = 70

        Public Event Tick(sender As Object, e As EventArgs)
        Public Event Disposed(sender As Object, e As EventArgs)


        Property Name() As String
            <DebuggerStepThrough()>
            Get
                Return m_name
            End Get
            <DebuggerStepThrough()>
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Property KeepAliveOnStop() As Integer
            Get
                Return m_KeepAliveOnStop
            End Get
            Set(ByVal value As Integer)
                m_KeepAliveOnStop = value
            End Set
        End Property

        Property Interval() As Integer
            <DebuggerStepThrough()>
            Get
                Return m_interval
            End Get
            <DebuggerStepThrough()>
            Set(ByVal value As Integer)
                SyncLock Me
                    m_interval = value
                    ' Stop followed by Start pulses the waiting thread, so the current wait
                    ' restarts with the new interval. During a tick, the new value is simply read
                    ' by the next wait.
                    If m_started AndAlso Not m_tick Then
                        'Synch
                        [Stop]()
                        Start()
                    End If
                End SyncLock
            End Set
        End Property

        Property AutoReset() As Boolean
            <DebuggerStepThrough()>
            Get
                Return m_autorestart
            End Get
            <DebuggerStepThrough()>
            Set(ByVal value As Boolean)
                m_autorestart = value
            End Set
        End Property

        Property Enabled() As Boolean
            <DebuggerStepThrough()>
            Get
                SyncLock Me
                    Return m_started
                End SyncLock
            End Get
            <DebuggerStepThrough()>
            Set(ByVal value As Boolean)
                SyncLock Me
                    ' Only actual state changes call Stop or Start.
                    If m_started AndAlso Not value Then
                        [Stop]()
                    ElseIf Not m_started AndAlso value Then
                        Start()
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
                    ' While Tick is running, no pulse is sent; Run reads m_started after the
                    ' handler finishes. This lets a handler re-arm a timer whose AutoReset is
                    ' False.
                    If Not m_tick Then
                        If m_thread Is Nothing Then
                            m_thread = New Thread(AddressOf Run)
                            m_thread.Name = "Timer-Thread: " & Me.Name
                            m_thread.Start()
                        Else
                            ' The thread is still alive and idle, so a pulse is enough to start
                            ' timing with the interval.
                            Monitor.Pulse(Me)
                        End If
                    End If
                Else
                    ' Calling Start while already started restarts the current countdown.
                    Monitor.Pulse(Me)
                End If
            End SyncLock
        End Sub

        <DebuggerStepThrough()>
        Public Sub [Stop]()
            SyncLock Me
                If m_started Then
                    m_started = False
                    ' Stopping from inside a Tick handler only clears the flag; Run sees it after
                    ' the handler returns.
                    If Not m_tick Then
                        Monitor.Pulse(Me)
                    End If
                End If
            End SyncLock
        End Sub

        <DebuggerStepThrough()>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim th As Thread
            SyncLock Me
                m_disposed = True
                m_started = False
                th = m_thread
                m_thread = Nothing
                If th IsNot Nothing Then
                    th.Join(5)
                    th = Nothing
                End If
                If Not m_tick Then Monitor.PulseAll(Me)
            End SyncLock
            RaiseEvent Disposed(Me, EventArgs.Empty)
            GC.SuppressFinalize(Me)
        End Sub



        Private Sub Run()
            Dim timeout As Integer = 0
            Do While Not m_disposed
                Dim ti As Integer = 0
                Dim bRaise As Boolean = False
                SyncLock Me
                    ti = Me.Interval
                    ' While stopped, the thread polls once per second so it can count idle time
                    ' toward KeepAliveOnStop.
                    If Not m_started Then ti = 1000
                    ' Wait returns True when pulsed, which resets the idle count; returning False
                    ' means the interval elapsed.
                    If Monitor.Wait(Me, ti, True) Then 'Interrupted
                        timeout = 0
                        If m_disposed OrElse m_thread Is Nothing Then
                            Exit Do
                        End If
                    Else
                        If Not m_disposed AndAlso Not m_started Then
                            timeout = timeout + 1
                            ' For example, with the default 70 the thread keeps waiting for
                            ' timeout values 1 to 69 and exits when timeout reaches 70.
                            If timeout < m_KeepAliveOnStop Then
                            Else
                                m_thread = Nothing
                                Exit Do
                            End If
                        ElseIf Not m_disposed AndAlso m_started Then
                            ' With AutoReset False, each Start produces only one tick.
                            If Not m_autorestart Then m_started = False
                            m_tick = True
                            bRaise = True
                            m_signalTime = DateTime.Now()
                        End If
                    End If
                End SyncLock

                ' Tick is raised after the lock is released, so other threads' Start, Stop or
                ' Interval calls are not blocked during the handler.
                If bRaise Then
                    Try
                        bRaise = True
                        RaiseEvent Tick(Me, EventArgs.Empty)
                    Finally
                        SyncLock Me
                            m_tick = False
                        End SyncLock
                    End Try
                End If
            Loop
        End Sub

    End Class


End Namespace
