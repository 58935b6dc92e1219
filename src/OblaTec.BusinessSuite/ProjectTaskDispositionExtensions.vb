' Two extensions support project scheduling. CommitDispositionChanges reopens each other task
' whose dates a disposition changed and queues its save with the new start and end in the caller's
' DBScript, without executing it. AssertProjectDates queries the tasks when the start or end of a
' saved project changes and throws a LocalizableException if any task lies outside the new bounds.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports Nortavex
Imports Nortavex.Business.Projects.Disposition
Imports Nortavex.Business
Imports OblaTec.BW2Global
Imports System.Text
Imports OblaTec.BW2Browser.Controls.QueryControl.QueryClauses
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Business.ResourceDisposition
Imports OblaTec.BW2Browser.Controls.QueryControl
Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports OblaTec.BusinessSuite.Projects.Tasks

''' <summary>
''' Extensions methods for disposition of project tasks.
''' </summary>
Public Module ProjectTaskDispositionExtensions

    ''' <summary>
    ''' Takes date changes for other tasks and commits them through <see cref="DBScript"/>.
    ''' </summary>
    ''' <param name="dbs">The <see cref="DBScript"/>.</param>
    ''' <param name="taskDisposition">The disposition logic.</param>
    ''' <param name="taskId">The current task ID.</param>
    <Extension>
    Public Sub CommitDispositionChanges(ByVal dbs As DBScript, ByVal taskDisposition As ITaskDisposition, ByVal taskId As Long)
        ' Without a disposition there is nothing to commit; a Nothing result from GetDateChanges
        ' is also skipped.
        If taskDisposition Is Nothing Then
            Exit Sub
        End If

        Dim dateChanges As IEnumerable(Of Nortavex.Business.Projects.Disposition.TaskInfo) = taskDisposition.GetDateChanges()

        If dateChanges IsNot Nothing Then
            For Each changedTaskInfo In dateChanges
                ' The task given by taskId is skipped here; only the other tasks are opened,
                ' changed and queued in the script.
                If changedTaskInfo.UniqueId.Id <> taskId Then
                    Dim task As TaskBase = dbs.Portal.OpenItem(changedTaskInfo.UniqueId.Id, changedTaskInfo.UniqueId.Boid)
                    task.SuppressDisposition = True
                    task.Properties.Item("ProjectTask_StartDate").Value = changedTaskInfo.Start
                    task.Properties.Item("ProjectTask_EndDate").Value = changedTaskInfo.End
                    task.SaveAndCloseToDBScript(dbs)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Validates that the project dates are within the project date boundaries.
    ''' </summary>
    ''' <param name="bi">The project.</param>
    ''' <exception cref="LocalizableException"></exception>
    <Extension>
    Public Sub AssertProjectDates(ByVal bi As BusinessItem)
        ' A project that has not been saved (Id 0) is not checked.
        If bi.Id = 0 Then Exit Sub

        ' The query runs only when the start or the end changed to a non-null value; clearing a
        ' date or changing nothing skips it. Once it runs, every non-null bound is checked,
        ' whether it changed or not.
        If (bi.Properties("Project_DateStart").HasChanged AndAlso bi.Properties("Project_DateStart").Value IsNot Nothing) OrElse (bi.Properties("Project_DateEnd").HasChanged AndAlso bi.Properties("Project_DateEnd").Value IsNot Nothing) Then
            Dim sbText As New StringBuilder

            sbText.AppendLine("SELECT TOP 1 ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate FROM terpProjectsTasks")

            sbText.Append(" WHERE ProjectTask_Project_ID = ").Append(bi.Id).AppendLine()
            ' Tasks whose BOID belongs to the configured business object group are excluded;
            ' MembersID is inserted into the SQL as the IN list.
            sbText.Append(" AND ProjectTask_BOID NOT IN (").Append(bi.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item("a048a3b5-f60a-44be-92ac-c4724e9b73b9").MembersID).Append(")")

            sbText.AppendLine(" AND (")
            ' A task violates the bounds if its start or end lies before the project start, or
            ' after the project end; when both bounds are set, the two groups are joined with OR.
            ' Example: project from 1 Mar to 31 Mar, task from 25 Mar to 5 Apr, so its end is
            ' after 31 Mar and it matches.
            If bi.Properties("Project_DateStart").Value IsNot Nothing Then
                sbText.Append("(ProjectTask_StartDate < ").Append(GetTimeStamp(CDate(bi.Properties("Project_DateStart").Value), DateFormat.GeneralDate))
                sbText.Append(" OR ProjectTask_EndDate < ").Append(GetTimeStamp(CDate(bi.Properties("Project_DateStart").Value), DateFormat.GeneralDate)).Append(")")
            End If
            If bi.Properties("Project_DateEnd").Value IsNot Nothing Then
                If bi.Properties("Project_DateStart").Value IsNot Nothing Then
                    sbText.AppendLine().AppendLine(" OR ")
                End If
                sbText.Append("(ProjectTask_StartDate > ").Append(GetTimeStamp(CDate(bi.Properties("Project_DateEnd").Value), DateFormat.GeneralDate))
                sbText.Append(" OR ProjectTask_EndDate > ").Append(GetTimeStamp(CDate(bi.Properties("Project_DateEnd").Value), DateFormat.GeneralDate)).Append(")")
            End If
            sbText.AppendLine().Append(")")

            Dim tblTasks As Table = bi.Portal.GetTable(sbText.ToString())
            ' Because of TOP 1, only the first offending task's dates appear in the message, and
            ' the change is rejected by the exception.
            If tblTasks.RowCount > 0 Then
                Dim exc As New LocalizableException("ProjectTaskOusideProjectDates", "Start [{start:g}] or end [{end:g}] of the task are outside of the project dates!")
                exc.LocalizableMessage.SetDateTime("start", CDate(tblTasks.GetValue(0, "ProjectTask_StartDate")))
                exc.LocalizableMessage.SetDateTime("end", CDate(tblTasks.GetValue(0, "ProjectTask_EndDate")))
                Throw exc
            End If
        End If
    End Sub

End Module
