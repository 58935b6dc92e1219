' Runs one job engine command on the calling thread and writes its outcome back to the
' terpJobEngineEntries table. A caller sets the command up with Init and Init2, then calls
' Execute, which applies any schedule from the parameters, runs the overridable OnExecute, maps
' the ResultCode to a job status and saves it. While OnExecute runs, it reports progress through
' UpdateJob, which writes to the job row and checks whether the job is still Running, and
' NoDeadlock, which refreshes the tick that IsDeadlocked compares against DeadlockTimeSeconds. The
' Schedule class and the Reschedule properties together pick the next run date that is stored when
' the command ends as Scheduled. ConfigParams and the GetConfigValue overloads read settings from
' the command's XML first and from the job parameters second; the time-frame helpers use these
' settings to decide whether to run now or defer.
Option Explicit On
Imports System
Imports System.Collections.Specialized
Imports System.Data
Imports System.Text
Imports System.Web

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports System.Threading
Imports OblaTec.BW2Browser.Service
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.Utils

Namespace JobEngine

Public Class JobCommandBase
    Implements IDisposable
    ''' <summary>
    ''' Fallback delay that Execute sets through RescheduleFromNow when a status write fails with
    ''' JobStatusUpdateException.
    ''' </summary>
    Private Shared ReadOnly JobStatusUpdateFailedRescheduleTime As TimeSpan = TimeSpan.FromMinutes(15)
    Private ts As New System.Diagnostics.TraceSource("Portal.Service.JobEngine")
    ''' <summary>
    ''' Reference to the thread running the OnExecute()
    ''' </summary>
    Private m_threadRef As System.WeakReference 'Thread
    ''' <summary>
    ''' Collects the step and log entries for one run; Execute sets its Text to the command code and
    ''' SaveExecutedJobResult wraps the final save in a "Postprocessing" step.
    ''' </summary>
    Private m_executionContext As New ExecutionContext


    ''' <summary>
    ''' The value the command holds when OnExecute returns decides which JobStatus.ID Execute saves;
    ''' see the mapping after OnExecute runs.
    ''' </summary>
    Public Enum ResultCode As Byte
        ''' <summary>
        ''' Job OnExecute() completed successfully
        ''' </summary>
        Completed = 0
        ''' <summary>
        ''' Job OnExecute() has failed
        ''' </summary>
        Failed = 1
        ''' <summary>
        ''' Job OnExecute() has scheduled its next execution based on the schedule
        ''' </summary>
        Scheduled = 2
        ''' <summary>
        ''' Job OnExecute() has been interrupted
        ''' </summary>
        Interrupted = 3
        ''' <summary>
        ''' Job OnExecute() is still running
        ''' </summary>
        Running = 4
        ''' <summary>
        ''' Waiting for external event (Job end manually)
        ''' </summary>
        WaitForExternalEvent = 5
    End Enum
    ''' <summary>
    ''' Job is stopping (delegate to the service)
    ''' </summary>
    Public Event JobCommandTerminated(ByVal command As JobCommandBase, ByVal thread As Thread)
    ''' <summary>
    ''' Set by SaveStatus once the job row is no longer Running; from then on ServiceStopping is
    ''' True and later status writes skip the row check.
    ''' </summary>
    Private m_stopping As Boolean = False

    Private m_portal As Portal

    Private m_t As Table

    ' BW:JobEngineEntry
    ''' <summary>
    ''' Command ID
    ''' </summary>
    Private m_ID As Long
    Private m_BOID As Long

    ''' <summary>
    ''' Job ID
    ''' </summary>
    Private m_Job_ID As Long
    ''' <summary>
    ''' Job BOID
    ''' </summary>
    Private m_Job_BOID As Long
    ''' <summary>
    ''' Do not terminate the entire job if command failed
    ''' </summary>
    Private m_ContinueOnError As Boolean = False
    ''' <summary>
    ''' Current command result status
    ''' </summary>
    Private m_status As ResultCode = ResultCode.Running

    Private m_params As NameValueCollection

    ''' <summary>
    ''' Params in XML format (origianl configuration)
    ''' </summary>
    ''' <remarks></remarks>
    Private m_configXML As String

    ''' <summary>
    ''' For output variables
    ''' </summary>
    Private m_results As NameValueCollection

    ''' <summary>
    ''' Parent service, used for its performance counters, its Stopping flag and SetStopping; may be
    ''' Nothing, which ServiceStopping allows for.
    ''' </summary>
    Private m_service As BW2ServiceBase

    ''' <summary>
    ''' Field to be used for other modules (default value=BOID~ID)
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ExtKey As String = ""

    ' Denormalized/optimized fields

    Private m_item01_ID As Long
    Private m_item02_ID As Long
    Private m_User_ID As Long ' User ID
    Private m_JobDefintion_ID As Long ' Job Definition ID
    Private m_CmdDefintion_ID As Long ' Command Definition ID
    Private m_CmdCode As String = ""
    Private m_ScheduledDate As Date

    ''' <summary>
    ''' Deadlock will not be detected for the command
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DEADLOCKTIME_NEVER As Double = 0
    ''' <summary>
    ''' A value of zero or below turns off detection in IsDeadlocked; DEADLOCKTIME_NEVER is zero.
    ''' </summary>
    Private m_deadlockTime As Double = 1200 ' 20 minutes in seconds
    ''' <summary>
    ''' Last time was updated
    ''' </summary>
    Private m_deadlockTick As Date = Date.MinValue
    ''' <summary>
    ''' True only from the start of Execute until its inner Finally runs; it gates both IsDeadlocked
    ''' and NoDeadlock, so detection works only while OnExecute runs.
    ''' </summary>
    Private m_exec As Boolean = False
    Private m_startDate As Date = CDate(Date.MinValue)

    ''' <summary>
    ''' Saved to JobEngineEntry_ErrorText when the command ends; Execute fills it from the exception
    ''' message on failure.
    ''' </summary>
    Public ErrorText As String = ""


    ''' <summary>
    ''' Cache of the last text and icon that UpdateJob sent, so they can be read without a query;
    ''' Execute includes the text in its failure trace.
    ''' </summary>
    Private m_lastUpdateText As String = ""

    Private m_lastUpdateIconID As Long = 0


    ''' <summary>
    ''' A parameterless constructor lets commands be created generically; the command is not usable
    ''' until Init and Init2 have been called.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the service counters for the service.
    ''' </summary>
    Public ReadOnly Property ServicePerformanceCounters As Nortavex.Diagnostics.PerformanceCounters
        Get
            Return Service.ServicePerformanceCounters
        End Get
    End Property

    ''' <summary>
    ''' Subclasses put their work here; they report progress through UpdateJob and NoDeadlock, fill
    ''' Results and set Status or the Reschedule properties to steer what Execute saves.
    ''' </summary>
    Public Overridable Sub OnExecute()

    End Sub

    ''' <summary>
    ''' Must run before Execute: it sets the portal and parameters that Execute, ConfigParams and
    ''' GetConfigValue read, and it looks up the job and command BOIDs from fixed GUIDs through the
    ''' portal.
    ''' </summary>
    Public Sub Init(ByVal portal As Portal, ByVal ID As Long, ByVal JobID As Long, ByVal ExtKey As String, ByVal ContinueOnError As Boolean, ByVal configXML As String, ByVal params As NameValueCollection)
        m_portal = portal
        m_ID = ID
        m_Job_ID = JobID
        m_ContinueOnError = ContinueOnError
        m_params = params
        m_configXML = configXML
        m_ExtKey = ExtKey
        m_Job_BOID = portal.GetItemIDbyGUID("5cf47ac8-af95-444e-a1d5-f4a0a47a9e19")
        m_BOID = portal.GetItemIDbyGUID("10509df5-f1d5-493a-bc52-c3dc88eb8e35")
    End Sub

    ''' <summary>
    ''' Copies fields from already loaded job and command rows so that Execute and the helpers need
    ''' no further reads; ixJob and ixCmd are row indexes into tJobs and tCmds.
    ''' </summary>
    Public Sub Init2(ByVal tJobs As Table, ByVal ixJob As Integer, ByVal tCmds As Table, ByVal ixCmd As Integer)
        ' Optimize the read access to the job/command
        m_User_ID = CLng(tCmds.GetValue(ixCmd, "JobEngineEntry_User_ID"))
        ' A user set on the command row takes precedence; zero means none, so the job row's user
        ' is used instead.
        If m_User_ID = 0 Then
            m_User_ID = CLng(tJobs.GetValue(ixJob, "JobEngineEntry_User_ID"))
        End If

        m_item01_ID = CLng(tJobs.GetValue(ixJob, "JobEngineEntry_Item01_Item_ID"))
        m_item02_ID = CLng(tJobs.GetValue(ixJob, "JobEngineEntry_Item02_Item_ID"))
        m_JobDefintion_ID = CLng(tJobs.GetValue(ixJob, "JobEngineEntry_ProcessorJob_ID"))
        m_CmdDefintion_ID = CLng(tCmds.GetValue(ixCmd, "JobEngineEntry_ProcessorCommand_ID"))
        m_ScheduledDate = CDate(tJobs.GetValue(ixJob, "JobEngineEntry_ScheduledDate"))
        m_CmdCode = CStr(tCmds.GetValue(ixCmd, "Dimension_Code"))

    End Sub

    ''' <summary>
    ''' An extension point with no base behaviour; nothing in this class calls it.
    ''' </summary>
    Public Overridable Sub Initialize()

    End Sub

    ''' <summary>
    ''' Returns the running thread only while Execute is active, because Execute clears the weak
    ''' reference in its Finally; a collected thread also gives Nothing.
    ''' </summary>
    Public Function GetThread() As Thread
        If m_threadRef IsNot Nothing AndAlso m_threadRef.IsAlive Then
            Return CType(m_threadRef.Target, Thread)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs OnExecute with impersonation and error handling, then saves the mapped status.
    ''' Exceptions from OnExecute never reach the caller: each type is turned into a status or a
    ''' trace entry, and the outer Catch only logs. A cancel exits early without saving.
    ''' </summary>
    Public Sub Execute()
        Try
            ' A weak reference lets GetThread reach the worker thread without keeping it alive
            ' after the run.
            m_threadRef = New WeakReference(Thread.CurrentThread)

            ts.TraceEvent(TraceEventType.Verbose, 1, "Starting job command execution on thread: {0}, tid={1}, name={2}",
                          Thread.CurrentThread.ManagedThreadId, AppDomain.GetCurrentThreadId(), Thread.CurrentThread.Name)
            ' From here on, parsing without an explicit culture in OnExecute and in the schedule
            ' code uses invariant formats; the thread's culture is not restored afterwards.
            Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
            ' The start time also serves as the first deadlock tick, so IsDeadlocked counts from
            ' the start until OnExecute calls NoDeadlock.
            m_deadlockTick = Date.Now
            m_startDate = m_deadlockTick
            m_exec = True
            m_executionContext.Text = CommandDefinitionCode


            ' Implement impersonation per command - m_User_ID
            If Me.User_ID <> 0 Then
                ' Impersonation is set before any work and released in the matching Finally below,
                ' so the release happens even after a cancel or a failure.
                m_portal.SetImpersonation(Me.User_ID)
                Me.ExecutionContext.AddLog("Start Impersonation (" & m_portal.Cache.GetItemTextMedium(Me.User_ID) & ")")
            End If

            Dim jobStatusId As Long
            Try

                Try
                    ' The configured schedule is applied before OnExecute, so the command starts
                    ' as Scheduled when a schedule parameter exists, and a RescheduleAt or
                    ' RescheduleFromNow set inside OnExecute is then ignored because the schedule
                    ' is already set.
                    RescheduleByConfiguration()
                    OnExecute()
                Catch ex As ThreadAbortException
                    ' An aborted thread is recorded as Interrupted; when the abort came after the
                    ' deadlock time passed, m_exec is cleared first so detection stops, and the
                    ' job shows the SystemFailure icon through UpdateJob.
                    m_status = ResultCode.Interrupted
                    Try
                        If IsDeadlocked Then
                            m_exec = False
                            UpdateJobNotificationIcon(JobNotificationIcon.ID.SystemFailure)

                        End If
                    Catch
                    End Try

                Catch ex As BW2JobCancelledException
                    ' SaveStatus throws this when the job row is no longer Running; the method
                    ' returns without saving a final status, so the row keeps whatever status it
                    ' was given elsewhere.
                    Return

                Catch ex As JobStatusUpdateException
                    ts.TraceEvent(TraceEventType.Critical, 1000, "Job status update failed: {0}", ex.InnerException.Message)
                    ts.Error(ex.InnerException, "Job status update failed")
                    ErrorText = ex.Message
                    ' Unless a schedule is already set, this also sets Status to Scheduled through
                    ' the property setter, so the run is retried 15 minutes after the save instead
                    ' of being marked failed.
                    RescheduleFromNow = JobStatusUpdateFailedRescheduleTime

                Catch ex As Exception
                    ErrorText = ex.Message
                    ' Any other exception marks the command as Failed; ContinueOnError later
                    ' decides whether that is saved as Warning or Failed.
                    m_status = ResultCode.Failed
                    ts.TraceEvent(TraceEventType.Critical, 1010, "Job command OnExecute() failed: {0}", ex)
                    ts.TraceEvent(TraceEventType.Error, 1, ex.StackTrace)

                Finally
                    Try
                        ' The event is raised for every outcome except a cancel is not excluded
                        ' either, since it sits in Finally; handler errors are swallowed so they
                        ' cannot replace the command's result.
                        RaiseEvent JobCommandTerminated(Me, Thread.CurrentThread)
                    Catch ex As Exception

                    End Try

                    ' Clearing the flag here stops deadlock detection before the status is saved,
                    ' since saving may retry for a long time.
                    m_exec = False
                End Try
            Finally
                If Me.User_ID <> 0 Then
                    m_portal.ReleaseImpersonation()
                    Me.ExecutionContext.AddLog("End Impersonation (" & m_portal.Cache.GetItemTextMedium(Me.User_ID) & ")")
                End If
            End Try

            ' Mapping: Running becomes Completed, so an OnExecute that never touches Status is
            ' saved as completed; Failed becomes Warning with ContinueOnError or Failed without
            ' it; Scheduled, Interrupted and WaitForExternalEvent map to the status of the same
            ' name.
            jobStatusId = JobStatus.ID.Completed
            If m_status = ResultCode.Running Then
                m_status = ResultCode.Completed
            End If
            If m_status = ResultCode.Failed Then
                If m_ContinueOnError Then
                    jobStatusId = JobStatus.ID.Warning
                Else
                    jobStatusId = JobStatus.ID.Failed
                End If
            ElseIf m_status = ResultCode.Scheduled Then
                jobStatusId = JobStatus.ID.Scheduled
            ElseIf m_status = ResultCode.Interrupted Then
                jobStatusId = JobStatus.ID.Interrupted
            ElseIf m_status = ResultCode.WaitForExternalEvent Then
                jobStatusId = JobStatus.ID.WaitForExternalEvent
            End If


            ' OPTIMIZATION for BW:JobEngineEntryCommand
            ' When we mark job as completed, we update status in the portal.
            ExecuteWithHadlingServerUnavailableError(Sub()
                                                         ' Runs through the retry wrapper, so while the
                                                         ' server is unreachable the thread stays here,
                                                         ' retrying every 20 seconds until the save succeeds.
                                                         SaveExecutedJobResult(jobStatusId)
                                                     End Sub, "SaveExecutedJobResult")
        Catch ex As Exception
            ' Failures in impersonation, status mapping or the final save end up here and are only
            ' traced; the row then keeps its earlier status.
            ts.TraceEvent(TraceEventType.Critical, 1011,
                          "JobCommandBase.Execute ({0}, {1}) on thread {2}: {3}",
                          Me.Status.ToString, LastUpdateText(), Thread.CurrentThread.Name, ex)
        Finally
            ' Cleared in every case so GetThread returns Nothing once the command is no longer
            ' running.
            m_threadRef = Nothing
        End Try
        ts.TraceEvent(TraceEventType.Verbose, 1, "Completed job command execution on thread: {0}, tid={1}, name={2}",
                      Thread.CurrentThread.ManagedThreadId, AppDomain.GetCurrentThreadId(), Thread.CurrentThread.Name)
    End Sub

    ''' <summary>
    ''' Save command status to the database
    ''' </summary>
    ''' <param name="statusId"></param>
    ''' <remarks></remarks>
    Private Sub SaveExecutedJobResult(statusId As Long)
        ' Writes the final status, error text and result XML in one transactional script.
        Me.ExecutionContext.StartStep("Postprocessing")
        Using dbA As DBScript = Portal.CreateTransactionalDBScript()
            dbA.AutomaticCacheUpdate = False

            Dim ret As String = ""
            ' m_results exists only if Results was read during the run; otherwise ResultXML is
            ' saved as an empty string. Example: a single key Count with value 3 gives <Params>,
            ' then <Param name="Count">3</Param>, then </Params>, each on its own line.
            If m_results IsNot Nothing Then
                Dim sb As New System.Text.StringBuilder
                sb.Append("<Params>").Append(Chr(13) + Chr(10))
                For ix As Integer = 0 To m_results.Count - 1
                    Dim key As String = m_results.GetKey(ix)
                    Dim value As String = m_results.Item(ix)
                    sb.Append("<Param name=""").Append(key).Append(""">")
                    ' Values are attribute-encoded while keys are written as they are;
                    ' ConfigParams reads this form back with HtmlDecode.
                    sb.Append(System.Web.HttpUtility.HtmlAttributeEncode(value))
                    sb.Append("</Param>").Append(Chr(13) + Chr(10))
                Next
                sb.Append("</Params>")
                ret = sb.ToString
            End If
            ' The end date is set by the database clock for every status except Interrupted.
            Dim setEnd As String = ", JobEngineEntry_DateEnd=getdate()"
            If statusId = JobStatus.ID.Interrupted Then
                setEnd = "" ' Do not set, because the command will be rerun again
            End If
            ' The scheduled branch also stores the next run date, which needs a schedule to be set
            ' because NextRunDate is read with .Value; for RescheduleFromNow the date is computed
            ' now, at save time, not when it was set.
            If statusId = JobStatus.ID.Scheduled OrElse (statusId = JobStatus.ID.Warning And Status = ResultCode.Scheduled) Then
                Dim scheduledTime = m_RescheduleConfiguration.NextRunDate.Value

                dbA.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & statusId & setEnd & ", JobEngineEntry_ScheduledDate= @1, JobEngineEntry_ErrorText=@2, JobEngineEntry_ResultXML=@3 WHERE JobEngineEntry_ID=@4",
                           scheduledTime, If(ErrorText, ""), ret, ID)
            Else
                dbA.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & statusId & setEnd & ", JobEngineEntry_ErrorText=@1, JobEngineEntry_ResultXML=@2 WHERE JobEngineEntry_ID=@3",
                           If(ErrorText, ""), ret, ID)
            End If
            ' The SQL is built with the numeric status concatenated and the other values passed as
            ' @1..@4 parameters in the order given.
            dbA.Execute()
        End Using
        Me.ExecutionContext.EndStep()
    End Sub

    ''' <summary>
    ''' Release used objects
    ''' </summary>
    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        ' Drops every reference so a finished command holds no portal, service or parameters;
        ' after this, Portal, Params and SyncObject can no longer be used.
        m_threadRef = Nothing
        If Not m_params Is Nothing Then
            m_params.Clear()
            m_params = Nothing
        End If
        m_portal = Nothing
        m_exec = False
        m_t = Nothing
        m_params = Nothing
        m_results = Nothing
        m_service = Nothing
        m_configParams = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Example: with the default 1200 seconds and a last tick at 10:00:00, this becomes True at
    ''' 10:20:00 if OnExecute has not called NoDeadlock or UpdateJob since.
    ''' </summary>
    Public Overridable ReadOnly Property IsDeadlocked As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            SyncLock Me
                ' The lock keeps these reads consistent with NoDeadlock and with a
                ' DeadlockTimeSeconds change made from another thread.
                If m_deadlockTime <= 0 Then Return False
                If Not m_exec Then Return False
                Return Date.Now.Subtract(m_deadlockTick).TotalSeconds >= DeadlockTimeSeconds
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Long-running commands must call this, directly or through UpdateJob, more often than
    ''' DeadlockTimeSeconds to avoid being reported as deadlocked; outside Execute it does nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Sub NoDeadlock()
        SyncLock Me
            If m_exec Then
                m_deadlockTick = Date.Now
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property DeadlockLiveTick As Date
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            SyncLock Me
                Return m_deadlockTick
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Can be changed per command, including from OnExecute; zero or below turns off detection.
    ''' </summary>
    Public Property DeadlockTimeSeconds As Double
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            SyncLock Me
                Return m_deadlockTime
            End SyncLock
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set(value As Double)
            SyncLock Me
                m_deadlockTime = value
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property ExecutionStart As Date
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            SyncLock Me
                Return m_startDate
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Get the current status of the command execution
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Status As ResultCode
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_status
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set(value As ResultCode)
            m_status = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the parent JobEngineService
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Service As BW2ServiceBase
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_service
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set(value As BW2ServiceBase)
            m_service = value
        End Set
    End Property

    ''' <summary>
    ''' True when this command saw its job row leave Running, or when the parent service is
    ''' stopping; False when there is no service and no such signal.
    ''' </summary>
    Public ReadOnly Property ServiceStopping As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            If m_stopping Then Return True
            If m_service Is Nothing Then Return False
            Return m_service.Stopping
        End Get
    End Property

    ''' <summary>
    ''' Returns the portal's Application object, so it needs the portal set by Init and fails after
    ''' Dispose.
    ''' </summary>
    Public ReadOnly Property SyncObject As Object
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_portal.Application
        End Get
    End Property

    ' BW:JobEngineEntryCommand Attributes

    Public ReadOnly Property ID As Long
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_ID
        End Get
    End Property

    Public ReadOnly Property BOID As Long
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_BOID
        End Get
    End Property

    Public ReadOnly Property Job_ID As Long
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_Job_ID
        End Get
    End Property
    Public ReadOnly Property Job_BOID As Long
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_Job_BOID
        End Get
    End Property

    Public ReadOnly Property ExtKey As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_ExtKey
        End Get
    End Property

    Public ReadOnly Property Portal As Portal
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_portal
        End Get
    End Property

    Public ReadOnly Property Params As NameValueCollection
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_params
        End Get
    End Property

    ''' <summary>
    ''' Returns False for a missing or empty parameter, leaving result as the caller passed it;
    ''' otherwise the result of Long.TryParse, which follows the thread culture, invariant during
    ''' Execute.
    ''' </summary>
    Public Function TryGetParameterAsInt64(name As String, <System.Runtime.InteropServices.Out()> ByRef result As Long) As Boolean
        Dim strVal As String = Params(name)
        If String.IsNullOrEmpty(strVal) Then
            Return False
        End If
        Return Long.TryParse(strVal, result)
    End Function

    ''' <summary>
    ''' Used to return output variables (command results)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Results As NameValueCollection
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' Created on first read, so merely reading Results causes a result XML, possibly an
            ' empty <Params>, to be saved.
            If m_results Is Nothing Then
                m_results = New NameValueCollection
            End If
            Return m_results
        End Get
    End Property


    ' BW:JobEngineEntryCommand Links

    Public ReadOnly Property Item01_ID As Long
        Get
            Return m_item01_ID
        End Get
    End Property

    Public ReadOnly Property Item02_ID As Long
        Get
            Return m_item02_ID
        End Get
    End Property

    ''' <summary>
    ''' Return the current job run as user ID (Override from the command Definition)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property User_ID As Long
        Get
            Return m_User_ID
        End Get
    End Property

    ''' <summary>
    ''' Return the current processor job definition
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property JobDefintion_ID As Long
        Get
            Return m_JobDefintion_ID
        End Get
    End Property

    ''' <summary>
    ''' Return the current command definition
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CommandDefintion_ID As Long
        Get
            Return m_CmdDefintion_ID
        End Get
    End Property

    Public ReadOnly Property CommandDefinitionCode As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_CmdCode
        End Get
    End Property

    Public ReadOnly Property ScheduledDate As Date
        Get
            Return m_ScheduledDate
        End Get
    End Property

    ''' <summary>
    ''' Represents the detail steps that a command could execute to complete. It aggregates the result of all the steps in one place.
    ''' </summary>
    Public ReadOnly Property ExecutionContext As ExecutionContext
        Get
            Return m_executionContext
        End Get
    End Property

    Public Function LastUpdateText() As String
        Return m_lastUpdateText
    End Function

    Public Function LastUpdateNotificationIconID() As Long
        Return m_lastUpdateIconID
    End Function

    ''' <summary>
    ''' Builds one UPDATE for the job row with only the values that were supplied: text that is not
    ''' Nothing, an icon other than zero and counts or percent of zero or more. The live tick is
    ''' always refreshed. When nothing is supplied, no database write happens and only the deadlock
    ''' tick is refreshed.
    ''' </summary>
    Protected Sub UpdateJob(Optional ByVal text As String = Nothing,
                            Optional ByVal cntSuccess As Integer = -1,
                            Optional ByVal cntWarning As Integer = -1,
                            Optional ByVal cntError As Integer = -1,
                            Optional ByVal ProgressPercent As Integer = -1,
                            Optional ByVal JobNotificationIconID As Long = 0
                            )
        Dim sql As New StringBuilder
        Dim args As New ArrayList
        sql.Append("UPDATE terpJobEngineEntries SET JobEngineEntry_DateLiveTick=getdate()")
        ' Length of the fixed part; a longer builder later means at least one column was added.
        Dim fix as Integer = sql.Length
        If text IsNot Nothing Then
            text = text.RemoveInvalidUtf8Chars()
            args.Add(text)
            ' Parameters are numbered by their position in args. Example: text "x" and cntSuccess
            ' 5 give "..., JobEngineEntry_ErrorText=@1, JobEngineEntry_Count_Success=@2 WHERE
            ' JobEngineEntry_ID=@3" with args x, 5 and Job_ID.
            sql.Append(", JobEngineEntry_ErrorText=@").Append(args.Count)
            m_lastUpdateText = text
        End If
        If JobNotificationIconID <> 0 Then
            m_lastUpdateIconID = JobNotificationIconID
            args.Add(JobNotificationIconID)
            sql.Append(", JobEngineEntry_Notification_Icon_Dimension_ID=@").Append(args.Count)
        End If
        If cntSuccess >= 0 Then
            args.Add(cntSuccess)
            sql.Append(", JobEngineEntry_Count_Success=@").Append(args.Count)
        End If
        If cntWarning >= 0 Then
            args.Add(cntWarning)
            sql.Append(", JobEngineEntry_Count_Warning=@").Append(args.Count)
        End If
        If cntError >= 0 Then
            args.Add(cntError)
            sql.Append(", JobEngineEntry_Count_Error=@").Append(args.Count)
        End If
        If ProgressPercent >= 0 Then
            args.Add(ProgressPercent)
            sql.Append(", JobEngineEntry_ProgressPercent=@").Append(args.Count)
        End If
        If sql.Length > fix Then
            ' The row is selected by Job_ID, the job's entry, not by the command's own ID that
            ' SaveExecutedJobResult uses.
            args.Add(Job_ID)
            sql.Append(" WHERE JobEngineEntry_ID=@")
            sql.Append(args.Count)
            ' SaveStatus can throw BW2JobCancelledException or JobStatusUpdateException out of
            ' this call, back into OnExecute and from there to Execute.
            ExecuteWithHadlingServerUnavailableError(Sub() SaveStatus(sql.ToString(), args), "Update status")
        Else
            NoDeadlock()
        End If
    End Sub

    ''' <summary>
    ''' Retries the action until it succeeds, but only for BW2IOException; any other exception
    ''' leaves immediately. Example trace: failures find current at 0, 20 and then 40, so from the
    ''' third failure onward, and on every failure after it, SetStopping is called before the next
    ''' 20 second wait.
    ''' </summary>
    Private Sub ExecuteWithHadlingServerUnavailableError(action As Action, actionName As String)
        Dim current As Integer = 0
        Dim wait = 20
        Dim isServerUnvailable = False
        Do While True
            Try
                ' The success message is logged only when at least one earlier try failed.
                action.Invoke()
                If isServerUnvailable Then
                    ' Server was unvailbale before, lets log that closed event
                    ts.Information($"Action [{actionName}] executed after server unavailable exception. Job: [{Portal.Cache.GetItemTextMedium(JobDefintion_ID)}]")
                End If
                Exit Do
            Catch e As BW2IOException
                isServerUnvailable = True
                ts.Error(e, $"Action [{actionName}] cannot be execute because the server is unavailable. Job: [{Portal.Cache.GetItemTextMedium(JobDefintion_ID)}]")
                If current >= 30 Then
                    ' Server was unavailable longer than the waiting time and the service waits for the end of this command,
                    ' but that can take a lot of time, so the service is stopped.
                    ts.Error($"Action [{actionName}] was not executed because the server is unavailable and the waiting time has expired. Service is stopped. Job: [{Portal.Cache.GetItemTextMedium(JobDefintion_ID)}]")
                    Service.SetStopping(False)
                End If
                ' The loop has no upper bound; it ends only when the action succeeds or throws
                ' something else.
                Thread.Sleep(wait * 1000)
                current = current + wait
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Writes the update in its own committed transaction and, unless stopping, reads back the job
    ''' status in the same script to find out whether the job was cancelled or ended elsewhere.
    ''' </summary>
    Private Sub SaveStatus(sql As String, args As ArrayList)
        Try
            Using dbA As DBScript = Portal.CreateDBScript()
                dbA.AutomaticCacheUpdate = False
                dbA.AddBeginTransaction()
                dbA.AddCommitAllTransactionsOnExecute()
                dbA.AddSQL(sql, args.ToArray)
                ' Read once, so the SELECT and the check after Execute agree even if the flag
                ' changes in between.
                Dim stopping = ServiceStopping
                ' if the stopping is true, then we don't check the status of the job. If the job is send stop signal, then stopping is true and we wait for the job to be completed
                If Not stopping Then
                    dbA.AddSelect("info", "SELECT JobEngineEntry_Status_Dimension_ID FROM terpJobEngineEntries WHERE JobEngineEntry_ID=" & Job_ID)
                End If
                Dim rs As ResultSet = dbA.Execute
                ' if the stopping is true, then we don't check the status of the job. If the job is send stop signal, then stopping is true and we wait for the job to be completed
                If Not stopping Then
                    ' Remember that when Interrupted, the engine is mark as stopping and the we does not update the status of the job because the status keep as Running 
                    ' Whether executing the Scheduled it returns before run that code
                    Dim currentStatus As Long = CLng(rs.GetValue("info", "JobEngineEntry_Status_Dimension_ID"))
                    ' A missing value or any status other than Running means the job should stop;
                    ' m_stopping is set so later writes skip this check.
                    If currentStatus = 0 OrElse currentStatus <> JobStatus.ID.Running Then
                        m_stopping = True
                        ' A command already set to Scheduled is not cancelled, so it can still
                        ' save its next run date.
                        If Status <> ResultCode.Scheduled Then
                            Throw New BW2JobCancelledException("Aborted", Nothing)
                        End If
                    End If
                End If
            End Using
        Catch e As BW2IOException When TypeOf e.InnerException Is Net.WebException
            ' It will cause a deadlock if the server is still down
            Throw
        Catch e As BW2JobCancelledException
            Throw
        Catch ex As Exception
            ' Let all exceptions here abort the job

            Throw New JobStatusUpdateException(ex)
        End Try
        ' Reached only when the write succeeded and the job is still Running, or the command is
        ' Scheduled.
        NoDeadlock()
    End Sub
    ''' <summary>
    ''' Set text in the JobNotificationIcon.
    ''' </summary>
    ''' <param name="JobNotificationIconID"></param>
    ''' <remarks></remarks>
    Protected Sub UpdateJobNotificationIcon(ByVal JobNotificationIconID As Long)
        ' Changes only the icon column and the live tick.
        UpdateJob(Nothing, -1, -1, -1, -1, JobNotificationIconID)
    End Sub


    ''' <summary>
    ''' Holds at most one way of choosing the next run: a fixed delay, a fixed date, or one named
    ''' parameter taken from the configuration.
    ''' </summary>
    Private Class Schedule
        Sub New()
        End Sub


        Private parameterName As String
        Private parameterValue As String
        Private runAt As Nullable(Of DateTime)
        Private runFromNow As Nullable(Of TimeSpan)
        ''' <summary>
        ''' Set by either setter or by ApplyConfiguration finding a schedule parameter; the
        ''' Reschedule properties of the command use this to let the first schedule win.
        ''' </summary>
        Public ReadOnly Property IsSet As Boolean
            Get
                Return runFromNow.HasValue OrElse runAt.HasValue OrElse parameterName IsNot Nothing OrElse parameterValue IsNot Nothing
            End Get
        End Property

        Public Sub Reset()
            runAt = Nothing
            runFromNow = Nothing
            parameterName = Nothing
            parameterValue = Nothing
        End Sub

        ''' <summary>
        ''' Run the next command after specific time from now
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RescheduleFromNow As TimeSpan
            Get
                Return runFromNow.Value
            End Get
            Set(value As TimeSpan)
                ' Reset makes the two setters exclusive and also clears any configured parameter.
                Reset()
                runFromNow = value
            End Set
        End Property

        ''' <summary>
        ''' Run the next command on specific date time
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RescheduleAt As Date
            Get
                Return runAt.Value
            End Get
            Set(value As Date)
                Reset()
                runAt = value
            End Set
        End Property

        ''' <summary>
        ''' Computed each time it is read, in this order: delay from now, fixed date, then the
        ''' configured parameter; Nothing when none is set. Parse failures throw ArgumentException.
        ''' </summary>
        Public ReadOnly Property NextRunDate As Nullable(Of DateTime)
            Get
                If runFromNow.HasValue Then
                    Return DateTime.Now.Add(runFromNow.Value)
                ElseIf runAt.HasValue Then
                    Return runAt
                ElseIf parameterName IsNot Nothing AndAlso parameterValue IsNot Nothing Then
                    If parameterName = "Run.Cron" Then
                        ' NCrontab's TryParse returns Nothing for an invalid expression, which is
                        ' turned into an exception here.
                        Dim cronSchedule = NCrontab.CrontabSchedule.TryParse(parameterValue)
                        If cronSchedule IsNot Nothing Then
                            Return cronSchedule.GetNextOccurrence(DateTime.Now)
                        Else
                            Throw New ArgumentException(String.Format("Failed to parse cron expression {0}", parameterValue))
                        End If
                    ElseIf parameterName = "RunAt.Time" Then
                        ' The value will contains only the time
                        Dim rt As DateTime
                        ' A time-only value such as "14:30" parses as today at 14:30; read at
                        ' 15:00 it gives tomorrow at 14:30, and read at 09:00 it gives today at
                        ' 14:30. A value with a different date throws.
                        If DateTime.TryParse(parameterValue, rt) Then
                            If rt.Date = DateTime.Now.Date Then
                                If DateTime.Now < rt Then
                                    ' If the current time is before the RunAt.Time, then keep the same time for the next run
                                    Return rt
                                Else
                                    ' Advance to the next day because the time of the day has already passed for today
                                    Return rt.AddDays(1)
                                End If
                            Else
                                Throw New ArgumentException("Write only the time")
                            End If
                        Else
                            Throw New ArgumentException($"Failed to parse time {parameterValue}")
                        End If
                    ElseIf parameterName = "RunEvery.Hour" Then
                        Dim rt As Double
                        ' The hours are read with invariant culture and must be above zero; "1.5"
                        ' gives now plus 90 minutes, while "0" or "-2" throws.
                        If Double.TryParse(parameterValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, rt) And rt > 0 Then
                            Return DateTime.Now.AddHours(rt)
                        Else
                            Throw New ArgumentException($"Failed to parse {parameterValue}")
                        End If
                    ElseIf parameterName = "RunEvery" Then
                        Dim rt As TimeSpan
                        ' TimeSpan text such as "01:30:00" gives now plus 90 minutes.
                        If TimeSpan.TryParse(parameterValue, rt) Then
                            Return DateTime.Now.Add(rt)
                        Else
                            Throw New ArgumentException($"Failed to parse {parameterValue}")
                        End If
                    End If
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Takes the first non-empty parameter in the order Run.Cron, RunAt.Time, RunEvery.Hour,
        ''' RunEvery, ignoring the rest; with none present, or a Nothing collection, nothing
        ''' changes.
        ''' </summary>
        Public Sub ApplyConfiguration(configurationParameters As Specialized.NameValueCollection)
            If configurationParameters IsNot Nothing Then
                Dim runCronAt As String = configurationParameters("Run.Cron")
                Dim runAt As String = configurationParameters("RunAt.Time")
                Dim runEveryHours As String = configurationParameters("RunEvery.Hour")
                Dim runEvery As String = configurationParameters("RunEvery")
                If Not String.IsNullOrEmpty(runCronAt) Then
                    parameterName = "Run.Cron"
                    parameterValue = runCronAt
                ElseIf Not String.IsNullOrEmpty(runAt) Then
                    parameterName = "RunAt.Time"
                    parameterValue = runAt
                ElseIf Not String.IsNullOrEmpty(runEveryHours) Then
                    parameterName = "RunEvery.Hour"
                    parameterValue = runEveryHours
                ElseIf Not String.IsNullOrEmpty(runEvery) Then
                    parameterName = "RunEvery"
                    parameterValue = runEvery
                End If
            End If
        End Sub
    End Class
#Region "RescheduleTime"

    ''' <summary>
    ''' One schedule per command instance; Execute fills it from the parameters before OnExecute,
    ''' and the properties below write to the same object.
    ''' </summary>
    Private m_RescheduleConfiguration As New Schedule

    ''' <summary>
    ''' Run the next command on specific date time
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RescheduleAt As Date
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_RescheduleConfiguration.RescheduleAt
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set
            ' The first schedule wins: once any schedule is set, including one from configuration,
            ' a later value is logged and ignored, and Status is left unchanged.
            If IsRescheduled Then
                ts.TraceEvent(TraceEventType.Information, 0, "The RescheduleAt field already been set to applyconfiguration")
                Return
            Else
                m_RescheduleConfiguration.RescheduleAt = Value
            End If
            Me.Status = ResultCode.Scheduled
        End Set
    End Property

    ''' <summary>
    ''' Run the next command after specific time from now
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RescheduleFromNow As TimeSpan
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_RescheduleConfiguration.RescheduleFromNow
        End Get
        <System.Diagnostics.DebuggerStepThrough()>
        Set
            If IsRescheduled Then
                ts.TraceEvent(TraceEventType.Information, 0, "The RescheduleFromNow field already been set to applyconfiguration")
                Return
            Else
                m_RescheduleConfiguration.RescheduleFromNow = Value
            End If
            Me.Status = ResultCode.Scheduled
        End Set
    End Property

    ''' <summary>
    ''' True once a delay, a date or a configuration schedule is set; nothing in this class clears
    ''' it again.
    ''' </summary>
    Public ReadOnly Property IsRescheduled As Boolean
        Get
            Return m_RescheduleConfiguration.IsSet
        End Get
    End Property

    ''' <summary>
    ''' Execute calls this before OnExecute, so parameters such as RunEvery mark every run of the
    ''' command as Scheduled unless OnExecute later changes Status.
    ''' </summary>
    Public Sub RescheduleByConfiguration()
        m_RescheduleConfiguration.ApplyConfiguration(m_params)
        If m_RescheduleConfiguration.IsSet Then
            Me.Status = ResultCode.Scheduled
        End If
    End Sub
#End Region
#Region "Schedule in time frame"

    Protected ReadOnly Property CommandConfigXml As String
        Get
            Return m_configXML
        End Get
    End Property

    Private m_configParams As NameValueCollection = Nothing

    ''' <summary>
    ''' Parsed on first use from the command XML, which is expected to hold Param elements with a
    ''' name attribute under its root; values are HTML-decoded. Nothing or empty XML gives an empty
    ''' collection, since VB compares Nothing as equal to "".
    ''' </summary>
    Public ReadOnly Property ConfigParams As NameValueCollection
        Get
            ' lazy load
            If m_configParams Is Nothing Then
                If m_configXML <> "" Then
                    Try
                        m_configParams = New NameValueCollection
                        Dim doc As New System.Xml.XmlDocument
                        doc.LoadXml(m_configXML)
                        ' An element with no name attribute raises an exception here, which the
                        ' Catch turns into the parse error.
                        For Each node As System.Xml.XmlNode In doc.DocumentElement.SelectNodes("Param")
                            m_configParams.Add(node.Attributes("name").Value, HttpUtility.HtmlDecode(node.InnerText))
                        Next
                    Catch ex As Exception
                        ' The cache is cleared on failure so each later access parses again and
                        ' throws again, instead of returning a partial collection.
                        m_configParams = Nothing
                        Throw New BW2Global.BW2Exception("ConfigXML parse error", ex)
                    End Try
                Else
                    m_configParams = New NameValueCollection
                End If
            End If
            Return m_configParams
        End Get
    End Property

    ''' <summary>
    ''' The command XML takes precedence over the job parameters; Nothing in both returns
    ''' defaultVal. An empty string found in either source is returned as it is.
    ''' </summary>
    Public Function GetConfigValue(name As String, Optional defaultVal As String = Nothing) As String
        Dim ret As String = ConfigParams(name)
        If ret Is Nothing Then
            ' Try to get value from Job params
            ' Let the config file parameters override the params values.
            ret = m_params(name)
            ' Job parameters are read only when the XML has no entry of that name.
            If ret Is Nothing Then
                Return defaultVal
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Missing, empty or unconvertible values give defaultVal; CBool follows VB conversion, so
    ''' "True" or "1" give True and "0" gives False.
    ''' </summary>
    Public Function GetConfigValue(name As String, defaultVal As Boolean) As Boolean
        Dim ret As String = GetConfigValue(name, DirectCast(Nothing, String))
        If ret Is Nothing OrElse ret = "" Then
            Return defaultVal
        End If
        Try
            Return CBool(ret)
        Catch ex As Exception
            Return defaultVal
        End Try
    End Function

    Public Function GetConfigValue(name As String, defaultVal As Integer) As Integer
        Dim ret As String = GetConfigValue(name, DirectCast(Nothing, String))
        If ret Is Nothing OrElse ret = "" Then
            Return defaultVal
        End If
        Try
            Return Integer.Parse(ret, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return defaultVal
        End Try
    End Function

    Public Function GetConfigValue(name As String, defaultVal As Double) As Double
        Dim ret As String = GetConfigValue(name, DirectCast(Nothing, String))
        If ret Is Nothing OrElse ret = "" Then
            Return defaultVal
        End If
        Try
            Return Double.Parse(ret, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return defaultVal
        End Try
    End Function

    ''' <summary>
    ''' TimeSpan.Parse reads "02:30" as two and a half hours, while a bare number such as "4" is
    ''' read as four days; text that fails to parse gives defaultVal.
    ''' </summary>
    Public Function GetConfigValue(name As String, defaultVal As TimeSpan) As TimeSpan
        Dim ret As String = GetConfigValue(name, DirectCast(Nothing, String))
        If ret Is Nothing OrElse ret = "" Then
            Return defaultVal
        End If
        Try
            Return TimeSpan.Parse(ret)
        Catch ex As Exception
            Return defaultVal
        End Try
    End Function

    ''' <summary>
    ''' Default window for IsInTimeFrame, in hours of the day, from 23 to 4, with up to half an hour
    ''' of random delay on the start; subclasses can change these before the check.
    ''' </summary>
    Protected TimeFrameStartH As Double = 23
    Protected TimeFrameEndH As Double = 4
    Protected TimeFrameRandomizeH As Double = 0.5
    Private m_TimeFrameRandomH As Double = -1
    ''' <summary>
    ''' Delay used by RescheduleInTimeFrame, 7200 seconds.
    ''' </summary>
    Protected RescheduleInTwoHoursInSeconds As Integer = 2 * 3600

    ''' <summary>
    ''' Returns True when the current time of day lies in the window from TimeFrame.Start, shifted
    ''' by a random offset, to TimeFrame.End. A command without a scheduled date is always in the
    ''' window.
    ''' </summary>
    Public Function IsInTimeFrame() As Boolean
        ' In VB, Nothing for a Date is Date.MinValue, so this catches a scheduled date that was
        ' never set.
        If ScheduledDate = Nothing Then
            Return True
        End If

        Dim nowH As Double = Date.Now.TimeOfDay.TotalHours

        Try
            Dim startH As Double = GetConfigValue("TimeFrame.Start", TimeSpan.FromHours(TimeFrameStartH)).TotalHours
            Dim endH As Double = GetConfigValue("TimeFrame.End", TimeSpan.FromHours(TimeFrameEndH)).TotalHours
            Dim rndH As Double
            ' The random offset is drawn once per command instance, between zero and
            ' TimeFrame.Randomize, so repeated checks in one run use the same start; a negative
            ' setting falls back to the field default.
            If m_TimeFrameRandomH < 0 Then
                Dim rnd As New Random()
                Dim maxH As Double = GetConfigValue("TimeFrame.Randomize", TimeSpan.FromHours(TimeFrameRandomizeH)).TotalHours
                If maxH < 0 Then
                    maxH = TimeFrameRandomizeH
                End If
                m_TimeFrameRandomH = CDbl(rnd.NextDouble()) * maxH
            End If
            rndH = m_TimeFrameRandomH

            ' Start before end is a window inside one day. Example: start 1, end 5, offset 0.4
            ' gives 1.4, so the time is in the window from 01:24 to 05:00 and outside it at 05:30.
            If startH < endH Then
                rndH = Math.Min(endH - startH, rndH)

                ' The offset was capped at the window length, so the shifted start cannot pass the
                ' end in this branch.
                startH = (startH + rndH) Mod 24.0
                If startH < endH Then
                    If nowH >= startH Then
                        If nowH <= endH Then
                            Return True
                        End If
                    End If
                Else
                    If nowH >= startH OrElse nowH <= endH Then ' cyklus cez datum
                        Return True
                    Else
                        GoTo ExitTimeFrame
                    End If
                End If
            Else
                ' A window that crosses midnight. Example with defaults: start 23, end 4, offset
                ' 0.3 gives a start of 23.3; the time is in the window if it is at or after 23:18
                ' or at or before 04:00.
                rndH = Math.Min(24.0 + endH - startH, rndH)

                startH = (startH + rndH) Mod 24.0
                If startH < endH Then
                    If nowH >= startH AndAlso nowH <= endH Then
                        Return True
                    Else
                        GoTo ExitTimeFrame
                    End If
                Else
                    If nowH >= startH OrElse nowH <= endH Then ' cyklus cez datum
                        Return True
                    Else
                        GoTo ExitTimeFrame
                    End If
                End If
            End If
        Catch ex As Exception
            ' If reading the settings fails, only times from 22:00 onward count as inside the
            ' window.
            Return nowH >= 22
        End Try

ExitTimeFrame:
        Return False
    End Function

    Protected RunAtStartH As Double = 23
    Protected RunAtRandomizeH As Double = 0.5
    Private m_RunAtRandomH As Double = -1

    ''' <summary>
    ''' Returns a time of day: RunAt.Time read as a TimeSpan, default 23 hours, plus a random offset
    ''' fixed per instance, wrapped at 24. Example: "22:00" and an offset of 0.2 give 22.2 hours,
    ''' 22:12.
    ''' </summary>
    Public Function GetDefaultRescheduleTime() As TimeSpan
        Dim nowH As Double = Date.Now.TimeOfDay.TotalHours

        Try
            Dim startH As Double = GetConfigValue("RunAt.Time", TimeSpan.FromHours(RunAtStartH)).TotalHours
            Dim rndH As Double
            If m_RunAtRandomH < 0 Then
                Dim rnd As New Random()
                Dim maxH As Double = GetConfigValue("RunAt.Randomize", TimeSpan.FromHours(RunAtRandomizeH)).TotalHours
                If maxH < 0 Then
                    maxH = RunAtRandomizeH
                End If
                m_RunAtRandomH = CDbl(rnd.NextDouble()) * maxH
            End If
            rndH = m_RunAtRandomH

            ' Mod 24 keeps the result below a full day; 23.8 plus 0.5 gives 0.3 hours, 00:18.
            nowH = (startH + rndH) Mod 24.0
        Catch
            nowH = RunAtStartH
        End Try

        Return TimeSpan.FromHours(nowH)
    End Function

    ''' <summary>
    ''' RunEvery read as a TimeSpan, or three hours when it is missing or invalid.
    ''' </summary>
    Public Function GetDefaultRescheduleFromNow() As TimeSpan
        Return GetConfigValue("RunEvery", TimeSpan.FromHours(3))
    End Function

    ''' <summary>
    ''' Returns True when the command should skip its work this run: outside the window, it shows a
    ''' waiting text with the OK icon and marks the command Scheduled.
    ''' </summary>
    Public Function RescheduleInTimeFrame() As Boolean
        If Not IsInTimeFrame() Then
            UpdateJob("Waiting for time frame.", -1, -1, -1, -1, JobNotificationIcon.ID.OK)
            Status = ResultCode.Scheduled
            ' Asks for a retry in two hours; if a schedule from configuration is already set, the
            ' setter keeps that one and only Status stays Scheduled.
            RescheduleFromNow = TimeSpan.FromSeconds(RescheduleInTwoHoursInSeconds)
            ts.Information($"{Portal.Cache.GetItemTextMedium(m_JobDefintion_ID)} started outside of the time frame. Skipping processing. Rescheduling to run in {RescheduleInTwoHoursInSeconds} seconds")
            Return True
        End If

        Return False
    End Function
#End Region
End Class
End Namespace
