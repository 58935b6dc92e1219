' Runs every active entry of terpIndicatorEngineEntries by compiling the entry's patch source into
' a type and calling that type's public static SharedInvoke with the portal and the entry's
' property name. Compiled types are kept in the shared CompiledPatches list, keyed by source text,
' which is cleared whenever LastCompileDate lies at least an hour before the run start. OnExecute
' drives the loop and writes a summary, and DoProcessingStep compiles, invokes and updates the
' counters that UpdateProgress pushes to the job. A second command only sets the service's
' stopping flag.
#Region "Imports"
Imports System.Reflection
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.JobEngine
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects.BusinessItems
#End Region
Namespace JobEngine
    Public Class IndicatorItemsCommand
        Inherits JobCommandBase
        ''' <summary>
        ''' These counters are instance fields that OnExecute does not reset, so they carry over if
        ''' the same instance runs again.
        ''' </summary>
        Private m_cntSuccess As Integer = 0
        Private m_cntError As Integer = 0
        Private m_cntWarning As Integer = 0
        Private m_pctProgress As Integer = 0
        Private m_total As Integer = 0
        Private m_totalTime As TimeSpan = TimeSpan.Zero
        ''' <summary>
        ''' Shared by all instances and keyed by the full patch text, so identical patches in
        ''' different entries compile only once.
        ''' </summary>
        Public Shared CompiledPatches As New SortedList(Of String, Type)
        Public Shared LastCompileDate As Date = Date.MinValue
        Public Overrides Sub Dispose()
            MyBase.Dispose()
            On Error Resume Next
        End Sub
        Public Overrides Sub OnExecute()
            MyBase.OnExecute()
            ' Set before any processing, so the one-day interval also applies when an exception is
            ' caught below.
            RescheduleFromNow = TimeSpan.FromDays(1)
            Try
                ErrorText = ""
                Dim ticTime As Date = Date.Now
                ' reset compiles after 1 h
                If LastCompileDate.AddHours(1) <= ticTime Then CompiledPatches.Clear()
                Dim t As Table = Portal.GetTableNoCacheUpdate("SELECT IndicatorEngineEntry_Code, IndicatorEngineEntry_SQL, IndicatorEngineEntry_PropertyName, IndicatorEngineEntry_Patch FROM terpIndicatorEngineEntries WHERE IndicatorEngineEntry_Active=1")

                If t.RowCount > 0 Then
                    m_total = t.RowCount
                    For i As Integer = 0 To t.RowCount - 1
                        Dim code As String = CStr(t.GetValue(i, "IndicatorEngineEntry_Code"))
                        Dim patch As String = CStr(t.GetValue(i, "IndicatorEngineEntry_Patch"))
                        Dim propname As String = CStr(t.GetValue(i, "IndicatorEngineEntry_PropertyName"))
                        DoProcessingStep(code, propname, patch)
                        Portal.Trace.Log("IndicatorEngine " & code & " for " & propname, Nothing)
                        ' Stopping is checked here after each rule;
                        ' DoProcessingStep also checks after each rule.
                        If ServiceStopping() Then
                            Status = ResultCode.Interrupted
                            Return
                        End If
                    Next
                End If

                ' The summary reads, for example: IndicatorEngine updated 5 items , failed for 1
                ' items from total 6 items in 00:00:02.
                Dim ticEndDate As Date = Date.Now
                m_totalTime = m_totalTime.Add(ticEndDate.Subtract(ticTime))
                Dim str As String = "IndicatorEngine "
                If m_cntSuccess > 0 Then
                    str &= "updated " & m_cntSuccess & " items "
                    If m_cntError > 0 Then str &= ", "
                End If
                If m_cntError > 0 Then str &= "failed for " & m_cntError & " items "
                str &= "from total " & m_total & " items "
                str &= "in " & m_totalTime.ToString()
                Results("LastStepText") = str
                ErrorText = str
                Log(str)
                UpdateProgress()
            Catch st As OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
                ErrorText = "Stopped. " & ErrorText
                Try
                    MyBase.UpdateJob(ErrorText, -1, -1, -1, -1, JobNotificationIcon.ID.Error)
                Catch ex As Exception
                End Try
                Throw
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub
        ''' <summary>
        ''' A compile or invocation exception counts as one error. Success is counted only after the
        ''' invocation returns and the stop flag is clear.
        ''' </summary>
        Protected Sub DoProcessingStep(Code As String, PropName As String, Patch As String)
            Try
                ' get from cache
                Dim patchType As Type = Nothing
                If CompiledPatches.ContainsKey(Patch) Then
                    patchType = CompiledPatches(Patch)
                Else
                    Dim cpi As New CompileInfo()
                    cpi.CheckEntryPoint = False
                    patchType = Portal.Application.BusinessItems.CompileCode(Patch, Me.GetType, cpi)

                    CompiledPatches(Patch) = patchType
                End If

                SyncLock SyncObject
                    Dim pars1 As Object() = New Object() {Portal, PropName}
                    Dim types As Type() = New Type() {Portal.GetType(), GetType(String)}
                    ' SharedInvoke is matched on exact parameter types (the runtime portal type
                    ' and String). When no method matches, nothing runs but the entry still counts
                    ' as a success.
                    Dim sharedInvokeMethod As MethodInfo = patchType.GetMethod("SharedInvoke", types)
                    If sharedInvokeMethod IsNot Nothing Then patchType.InvokeMember("SharedInvoke", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.InvokeMethod, Nothing, Nothing, pars1)

                    ' Returning here skips the progress update below.
                    If ServiceStopping() Then
                        Status = ResultCode.Interrupted
                        Return
                    End If

                    m_cntSuccess += 1
                End SyncLock
            Catch ex2 As Exception
                m_cntError += 1
            End Try
            If m_total = 0 Then
                m_pctProgress = 100
            Else
                ' Progress is 1 plus 99 times the finished share: for 3 of 4 entries that is 1 +
                ' 297 / 4 = 75.25, which CInt turns into 75.
                m_pctProgress = CInt(1 + ((99 * (m_cntSuccess + m_cntError)) / m_total))
            End If
            If m_pctProgress > 100 Then m_pctProgress = 100
            UpdateProgress()

        End Sub
        Private Sub UpdateProgress()
            ' Passes -1 for the warning count and 0 as the icon id.
            MyBase.UpdateJob(ErrorText, m_cntSuccess, -1, m_cntError, m_pctProgress, 0)
        End Sub
        Public Sub Log(text As String)
            Portal.Trace.Log(text, Nothing)
        End Sub
    End Class
    Public Class RestartServiceCommand
        Inherits JobCommandBase
        Public Overrides Sub OnExecute()
            MyBase.OnExecute()
            Portal.Trace.Log("RestartServiceCommand stopping Service " & Service.ServiceName, Me)
            ' Sets the service's stopping flag, then reports the job as Finished.
            Service.SetStopping(True)
            MyBase.UpdateJob("Finished", -1, -1, -1, -1, JobNotificationIcon.ID.OK)
        End Sub
    End Class
End Namespace
