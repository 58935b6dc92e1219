' Queues the database work that creates job engine entries in a caller's DBScript; nothing runs
' until that script executes. A job code is resolved to its definition's command rows, and these
' rows are cached per code in a shared Hashtable. One entry item is written with status Scheduled,
' plus one command item per definition row with status Pending, linked to the entry through a
' ResolveID. The shorter overloads only wrap their arguments in an AddJobInfo.
' AddJobToDBScriptViaInterface instead inserts a raw row into the interface table.
Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace JobEngine
Public Class JobEngine
    Inherits BusinessItem

    ''' <summary>
    ''' Shared for the process: code -&gt; Table of command rows. Entries are never removed here, so
    ''' a code whose lookup returned no rows keeps returning none until the process restarts.
    ''' </summary>
    Private Shared sm_htJobInfos As New Hashtable

    ''' <summary>
    ''' Adds job via DBScript to JobEngine
    ''' </summary>
    ''' <param name="dbs">DBScript instance were to add job</param>
    ''' <param name="jobcode">Job code</param>
    ''' <param name="extkey">External key (Typically GUID, this key is used to overwrite pending jobs with same extkey)</param>
    ''' <param name="paramsXML">Parameters for job in XML format</param>
    ''' <remarks></remarks>
    Public Shared Sub AddJobToDBScriptViaInterface(ByVal dbs As DBScript, ByVal jobcode As String, ByVal extkey As String, ByVal paramsXML As String, Optional ByVal userID As Long = 0)
        ' A userID of 0 leaves the user column out of the insert, so the database default applies.
        If userID = 0 Then
            dbs.AddSQL("INSERT INTO terpJobEngineInterface (JobEngineInterface_JobCode,JobEngineInterface_ExtKey,JobEngineInterface_ParamsXML) VALUES (@1,@2,@3)", jobcode, extkey, paramsXML)
        Else
            dbs.AddSQL("INSERT INTO terpJobEngineInterface (JobEngineInterface_JobCode,JobEngineInterface_ExtKey,JobEngineInterface_ParamsXML, JobEngineInterface_User_ID) VALUES (@1,@2,@3,@4)", jobcode, extkey, paramsXML, userID)
        End If
    End Sub

    Public Shared Sub AddJobForItemToDBScript(ByVal dbs As DBScript, ByVal jobcode As String, ByVal extkey As String, ByVal params As Specialized.NameValueCollection, Optional ByVal userID As Long = 0, Optional captionKey As String = "", Optional ByVal itemID As Long = 0)
        AddJobForItemToDBScript(New AddJobInfo(params) With {.Script = dbs, .Code = jobcode, .ExtKey = extkey, .UserId = userID, .CaptionKey = captionKey, .ItemId = itemID})
    End Sub

    Public Shared Sub AddJobToDBScript(ByVal dbs As DBScript, ByVal jobcode As String, ByVal extkey As String, ByVal params As Specialized.NameValueCollection, Optional ByVal userID As Long = 0, Optional captionKey As String = "")
        ' Same as the item overload, but ItemId stays 0, so no item link is written.
        AddJobForItemToDBScript(New AddJobInfo(params) With {.Script = dbs, .Code = jobcode, .ExtKey = extkey, .UserId = userID, .CaptionKey = captionKey})
    End Sub

    Public Shared Sub AddJobForItemToDBScript(ByVal dbs As DBScript, ByVal jobcode As String, ByVal extkey As String, ByVal paramsXML As String, Optional ByVal userID As Long = 0, Optional captionKey As String = "", Optional ByVal itemID As Long = 0)
        AddJobForItemToDBScript(New AddJobInfo(paramsXML) With {.Script = dbs, .Code = jobcode, .ExtKey = extkey, .UserId = userID, .CaptionKey = captionKey, .ItemId = itemID})
    End Sub

    Public Shared Sub AddJobForItemToDBScript(ByVal info As AddJobInfo)
        ' The cache is read without the lock and written under it. Two threads may both run the
        ' query for the same code, and the later write wins.
        Dim job As OblaTec.BW2Browser.Tools.Table = CType(sm_htJobInfos(info.Code), OblaTec.BW2Browser.Tools.Table)
        If job Is Nothing Then
            ' Selects the commands of the processor job whose ID is the dimension with this code
            ' under the BOID looked up by GUID. The code is quoted with CDBStr, and rows are
            ' ordered by command order, then by ID.
            job = info.Script.Portal.GetTableNoCacheUpdate("SELECT terpProcessorJobsCommands.*, ProcessorJob_ProcessingGroup " & vbCrLf & _
                    "FROM terpProcessorJobsCommands " & vbCrLf & _
                    "INNER JOIN terpProcessorJobs ON ProcessorJobCommand_ProcessorJob_ID=ProcessorJob_ID " & vbCrLf & _
                    "WHERE ProcessorJob_ID=(" & vbCrLf & _
                    "    SELECT Dimension_ID " & vbCrLf & _
                    "    FROM terpDimensions " & vbCrLf & _
                    "    WHERE Dimension_BOID=" & info.Script.Portal.GetItemIDbyGUID("a9f994b7-cbba-414e-9b3b-67d0d153b07c") & " " & vbCrLf & _
                    "    AND Dimension_Code=" & CDBStr(info.Code) & ") " & vbCrLf & _
                    "ORDER BY ProcessorJobCommand_Order, ProcessorJobCommand_ID")
            SyncLock sm_htJobInfos.SyncRoot
                sm_htJobInfos(info.Code) = job
            End SyncLock
        End If


        ' With no rows, a second query tells an unknown code apart from a job that has no
        ' commands. Either way, the reason is only written to the trace: nothing is added to the
        ' script and no exception is raised.
        If job.RowCount = 0 Then
            Dim t As Table = info.Script.Portal.GetTableNoCacheUpdate("SELECT Dimension_ID " & vbCrLf & _
                    "    FROM terpDimensions" & vbCrLf & _
                    "    WHERE Dimension_BOID = " & info.Script.Portal.GetItemIDbyGUID("a9f994b7-cbba-414E-9b3b-67d0d153b07c") & " " & vbCrLf & _
                    "    AND Dimension_Code=" & CDBStr(info.Code))
            If t.RowCount = 0 Then
                info.Script.Portal.Trace.Log(String.Format("Failed to create job engine entry by code [{0}]. The code is wrong or job definition is missing.", info.Code), Nothing)
            Else
                info.Script.Portal.Trace.Log(String.Format("Failed to create job engine entry by code [{0}]. No commands in job definition.", info.Code), Nothing)
            End If
        Else
            ' The job ID and processing group are taken from the first row; the join gives every
            ' row the same job, so any row would do.
            Dim processorjob_id As Long = CLng(job.GetValue(0, "ProcessorJobCommand_ProcessorJob_ID"))
            Dim job_engine_row As BusinessItem = info.Script.Portal.CreateItem("5cf47ac8-af95-444e-a1d5-f4a0a47a9e19", True)
            job_engine_row.Properties("JobEngineEntry_ProcessorJob_ID").Value = processorjob_id
            job_engine_row.Properties("JobEngineEntry_ExtKey").Value = info.ExtKey
            job_engine_row.Properties("JobEngineEntry_ProcessingGroup").Value = CStr(job.GetValue(0, "ProcessorJob_ProcessingGroup"))
            job_engine_row.Properties("JobEngineEntry_ParamsXML").Value = info.XmlParams
            job_engine_row.Properties("JobEngineEntry_Status_Dimension_ID").Value = JobStatus.ID.Scheduled
            job_engine_row.Properties("JobEngineEntry_User_ID").Value = info.UserId
            job_engine_row.Properties("JobEngineEntry_CaptionKey").Value = info.CaptionKey
            If info.ItemId <> 0 Then
                job_engine_row.Properties("JobEngineEntry_Item01_Item_ID").Value = info.ItemId
            End If
            ' The Nullable is assigned as is only when it has a value, so an unset date leaves the
            ' property untouched.
            If info.ScheduledDateTime.HasValue Then
                job_engine_row.Properties("JobEngineEntry_ScheduledDate").Value = info.ScheduledDateTime
            End If
            ' Only queued into the script; the caller must execute it.
            job_engine_row.SaveAndCloseToDBScript(info.Script, False)

            ' The script variable keeps just the last entry's GUID, so when several jobs share one
            ' script, each call overwrites it.
            info.Script("JobGuid") = job_engine_row.GUID 'note: this guid is known only in transaction and we cannot ResolveID

            ' One command item per definition row, in the query's order. Each links to the entry
            ' through ResolveID(UniqueId) because the entry's database ID exists only once the
            ' script runs.
            For i As Integer = 0 To job.RowCount - 1

                Dim cmd_row As BusinessItem = info.Script.Portal.CreateItem("10509df5-f1d5-493a-bc52-c3dc88eb8e35", True)
                cmd_row.Properties("JobEngineEntry_Job_JobEngineEntry_ID").Value = New ResolveID(job_engine_row.UniqueId)
                cmd_row.Properties("JobEngineEntry_ExtKey").Value = info.ExtKey
                cmd_row.Properties("JobEngineEntry_GroupIdent").Value = CStr(job.GetValue(i, "ProcessorJobCommand_GroupIdent"))
                cmd_row.Properties("JobEngineEntry_ContinueOnError").Value = CBool(job.GetValue(i, "ProcessorJobCommand_ContinueOnError"))
                cmd_row.Properties("JobEngineEntry_ProcessorCommand_ID").Value = CLng(job.GetValue(i, "ProcessorJobCommand_ProcessorCommand_ID"))
                cmd_row.Properties("JobEngineEntry_Status_Dimension_ID").Value = JobStatus.ID.Pending
                cmd_row.SaveAndCloseToDBScript(info.Script, False)

            Next i

        End If

    End Sub

End Class
End Namespace
