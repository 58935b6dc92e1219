' Defines a business item for a job engine entry that acts as a parent job over child entries
' linked through JobEngineEntry_Job_JobEngineEntry_ID. Drag-and-drop onto a tree grid is forced to
' drop after the target. Each callable action saves the item, then builds one DBScript. That
' script opens a transaction, captures the affected child IDs into the "cmds" result set, updates
' the status of the children and of the entry itself, and posts update server events for the entry
' and each captured child before everything executes at once.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects

Namespace JobEngine
    Public Class JobEngineEntry
        Inherits BusinessItem

#Region "EventHandlers"

        ''' <summary>
        ''' Drag-enter and drop events from a TreeGrid are both switched to DropAfter, but only the
        ''' drag-enter event is marked handled here.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If TypeOf sender Is Controls.TreeGrid Then
                If TypeOf e Is Controls.TreeGrid.DragEnter Then
                    ' Both event types are cast to DragDropBase, which exposes DropIntention.
                    DirectCast(e, Controls.TreeGrid.DragDropBase).DropIntention = Tools.DropIntention.DropAfter
                    e.Handled = True
                ElseIf TypeOf e Is Controls.TreeGrid.DragDropEvent Then
                    DirectCast(e, Controls.TreeGrid.DragDropBase).DropIntention = Tools.DropIntention.DropAfter
                End If
            End If
        End Sub

#End Region

#Region "CallableActions"

        ''' <summary>
        ''' Resetea las tareas para reprocesarlas desde el comienzo
        ''' </summary>
        <CallableAction(CallableActionMode.SaveBeforeInvoke Or CallableActionMode.DisableJobEngine)>
        Public Sub RestartFromBeginning()
            Save()
            Dim scpt As DBScript = Portal.CreateDBScript()
            ' The transaction begins here and is committed when Execute runs, so the select, both
            ' updates and the event posts go through one execution.
            scpt.AddBeginTransaction()
            scpt.AddCommitAllTransactionsOnExecute()

            ' Automatic cache update is off, so the update events posted below are the explicit
            ' notice of the changed rows.
            scpt.AutomaticCacheUpdate = False
            ' This select must stay before the updates. It records children that are not yet
            ' Pending; after the first update every child would be Pending and the set would come
            ' back empty. The name "cmds" is referenced by the ForEach placeholders below.
            scpt.AddSelect("cmds", "SELECT JobEngineEntry_ID, JobEngineEntry_BOID FROM terpJobEngineEntries WHERE JobEngineEntry_Status_Dimension_ID<>" & JobStatus.ID.Pending & " AND JobEngineEntry_Job_JobEngineEntry_ID=" & ID)
            ' Every child returns to Pending with end date, error text and result cleared. With
            ' children Failed, Completed and Pending, all three end Pending, and only the first
            ' two appear in cmds.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Pending & ", JobEngineEntry_DateEnd=NULL, JobEngineEntry_ErrorText='', JobEngineEntry_ResultXML='' WHERE JobEngineEntry_Job_JobEngineEntry_ID=" & ID)
            ' The parent itself goes to Scheduled with its live tick, scheduled, start and end
            ' dates cleared.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_DateLiveTick=NULL, JobEngineEntry_ScheduledDate=NULL, JobEngineEntry_DateStart=NULL, JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Scheduled & ", JobEngineEntry_DateEnd=NULL, JobEngineEntry_ErrorText='', JobEngineEntry_ResultXML='' WHERE JobEngineEntry_ID=" & ID)

            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, ID, BusinessObject.ID, Portal.User.ID, Long.MaxValue, "", "")
            ' The placeholders expand to one update event per row of cmds, pairing each child ID
            ' with its BOID; children that were already Pending get no event.
            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.cmds.JobEngineEntry_ID}]", "[{ForEachOther.JobEngineEntry_BOID}]", Portal.User.ID, Long.MaxValue, "", "")
            scpt.Execute()
        End Sub

        ''' <summary>
        ''' Resetea las tareas solo si fallaron para reprocesarlas
        ''' </summary>
        <CallableAction(CallableActionMode.SaveBeforeInvoke Or CallableActionMode.DisableJobEngine)>
        Public Sub RestartFromLastFailed()
            Save()
            Dim scpt As DBScript = Portal.CreateDBScript()
            scpt.AddBeginTransaction()
            scpt.AddCommitAllTransactionsOnExecute()

            scpt.AutomaticCacheUpdate = False
            ' Only Failed children are captured, and this must run before the update below resets
            ' them.
            scpt.AddSelect("cmds", "SELECT JobEngineEntry_ID, JobEngineEntry_BOID FROM terpJobEngineEntries WHERE JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Failed & " AND JobEngineEntry_Job_JobEngineEntry_ID=" & ID)
            ' The extra status filter leaves Completed, Warning and other children untouched. With
            ' children Failed and Completed, only the Failed one returns to Pending.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Pending & ", JobEngineEntry_DateEnd=NULL, JobEngineEntry_ErrorText='', JobEngineEntry_ResultXML='' WHERE JobEngineEntry_Job_JobEngineEntry_ID=" & ID & " AND JobEngineEntry_Status_Dimension_ID = " & JobStatus.ID.Failed)
            ' As with a full restart, the job goes to Scheduled with all timing fields cleared.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_DateLiveTick=NULL, JobEngineEntry_ScheduledDate=NULL, JobEngineEntry_DateStart=NULL, JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Scheduled & ", JobEngineEntry_DateEnd=NULL, JobEngineEntry_ErrorText='', JobEngineEntry_ResultXML='' WHERE JobEngineEntry_ID=" & ID)

            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, ID, BusinessObject.ID, Portal.User.ID, Long.MaxValue, "", "")
            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.cmds.JobEngineEntry_ID}]", "[{ForEachOther.JobEngineEntry_BOID}]", Portal.User.ID, Long.MaxValue, "", "")
            scpt.Execute()
        End Sub

        ''' <summary>
        ''' Setea el estado como completado solo si no fallo
        ''' </summary>
        <CallableAction(CallableActionMode.SaveBeforeInvoke Or CallableActionMode.DisableJobEngine)>
        Public Sub SetStatusCompleted()
            Save()
            Dim scpt As DBScript = Portal.CreateDBScript()
            scpt.AddBeginTransaction()
            scpt.AddCommitAllTransactionsOnExecute()

            scpt.AutomaticCacheUpdate = False
            ' Captures children that are not Pending for the per-child events.
            scpt.AddSelect("cmds", "SELECT JobEngineEntry_ID, JobEngineEntry_BOID FROM terpJobEngineEntries WHERE  JobEngineEntry_Status_Dimension_ID<>" & JobStatus.ID.Pending & " AND JobEngineEntry_Job_JobEngineEntry_ID=" & ID)
            ' The entry itself is marked Completed with the current server time as end date,
            ' whatever its prior status.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Completed & ", JobEngineEntry_DateEnd = GETDATE() WHERE JobEngineEntry_ID = " & ID)
            ' Children in Failed, Warning or Running keep their status, and any other child,
            ' Pending included, becomes Completed. With children Pending, Running and Failed, only
            ' the Pending one changes.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Completed & ", JobEngineEntry_DateEnd = GETDATE() WHERE JobEngineEntry_Job_JobEngineEntry_ID=" & ID & " AND JobEngineEntry_Status_Dimension_ID NOT IN (" & JobStatus.ID.Failed & "," & JobStatus.ID.Warning & "," & JobStatus.ID.Running & ")")

            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, ID, BusinessObject.ID, Portal.User.ID, Long.MaxValue, "", "")
            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.cmds.JobEngineEntry_ID}]", "[{ForEachOther.JobEngineEntry_BOID}]", Portal.User.ID, Long.MaxValue, "", "")
            scpt.Execute()
        End Sub

        ''' <summary>
        ''' Setea el estado de cancelado
        ''' </summary>
        <CallableAction(CallableActionMode.SaveBeforeInvoke Or CallableActionMode.DisableJobEngine)>
        Public Sub SetStatusCancelled()
            Save()
            Dim scpt As DBScript = Portal.CreateDBScript()
            scpt.AddBeginTransaction()
            scpt.AddCommitAllTransactionsOnExecute()
            scpt.AutomaticCacheUpdate = False
            ' Only Pending or Scheduled children are captured for the per-child events.
            scpt.AddSelect("cmds", "SELECT JobEngineEntry_ID, JobEngineEntry_BOID FROM terpJobEngineEntries WHERE  JobEngineEntry_Status_Dimension_ID IN (" & JobStatus.ID.Pending & "," & JobStatus.ID.Scheduled & ") AND JobEngineEntry_Job_JobEngineEntry_ID=" & ID)
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Cancelled & ", JobEngineEntry_DateEnd = GETDATE() WHERE JobEngineEntry_ID = " & ID)
            ' The filter is the same as in SetStatusCompleted, so a Completed child is also set to
            ' Cancelled, while Failed, Warning and Running children keep their status.
            scpt.AddSQL("UPDATE terpJobEngineEntries SET JobEngineEntry_Status_Dimension_ID=" & JobStatus.ID.Cancelled & ", JobEngineEntry_DateEnd = GETDATE() WHERE JobEngineEntry_Job_JobEngineEntry_ID=" & ID & " AND JobEngineEntry_Status_Dimension_ID NOT IN (" & JobStatus.ID.Failed & "," & JobStatus.ID.Warning & "," & JobStatus.ID.Running & ")")

            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, ID, BusinessObject.ID, Portal.User.ID, Long.MaxValue, "", "")
            Portal.PostServerEvent(scpt, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.cmds.JobEngineEntry_ID}]", "[{ForEachOther.JobEngineEntry_BOID}]", Portal.User.ID, Long.MaxValue, "", "")
            ' Nothing reaches the database before Execute; the parent update, child update and
            ' event posts all run from this one script.
            scpt.Execute()
        End Sub

#End Region

    End Class
End Namespace
