Imports System.Collections.Specialized
Imports OblaTec.BusinessSuite.JobEngine

''' <summary>
''' The portal's database size job (DBCalcJobCommand, as the job engine runs it) records the space
''' used per kind and user under the quota keys: the activities with their attachments (the total)
''' under key 0, the activities without attachments and e-mails under key 9, which the personal
''' activities quota reads.
''' </summary>
Public Class DBQuotaTests

    <Fact>
    Public Sub ActivityRowsAreWrittenUnderTheirOwnKeys()
        LoggedInPortal.Begin()
        ' The job engine's objects, teams, and the e-mail kinds the activity query names.
        LoggedInPortal.Known("5cf47ac8-af95-444e-a1d5-f4a0a47a9e19", 7001)
        LoggedInPortal.Known("10509df5-f1d5-493a-bc52-c3dc88eb8e35", 7002)
        LoggedInPortal.Known("a4c1dd60-bc8d-4b51-b832-22b7a4b50101", 7003)
        LoggedInPortal.Known(Nortavex.Business.Constants.Activities.Objects.Email.Guid, 7004)
        LoggedInPortal.Known(Nortavex.Business.Constants.Activities.Objects.CalendarEmail.Guid, 7005)
        ' The job's statuses, and its own status as the engine left it: running.
        Dim statuses = GetType(OblaTec.BW2Browser.JobEngine.JobStatus.GUID).GetFields().Select(Function(f) CStr(f.GetValue(Nothing))).ToArray()
        For i As Integer = 0 To statuses.Length - 1
            LoggedInPortal.Known(statuses(i), 7100 + i)
        Next
        LoggedInPortal.Rows("SELECT JobEngineEntry_Status_Dimension_ID", "JobEngineEntry_Status_Dimension_ID", OblaTec.BW2Browser.JobEngine.JobStatus.ID.Running)
        LoggedInPortal.Rows("FROM terpPersonnels", "Personnel_ID, Personnel_ShortName", 5L, "AB")
        LoggedInPortal.Rows("GROUP BY Document_Personnel_ID", "Document_Personnel_ID, DocumentSizeKB, AttachmentSizeKB, ArchivedDocumentSizeKB, ArchivedAttachmentSizeKB",
            5L, 100D, 20D, 0D, 0D)
        LoggedInPortal.Rows("GROUP BY [Activity_AssignedTo_Personnel_ID]", "Activity_AssignedTo_Personnel_ID, Activity_AssignedTo_Team_ID, ActivitySizeKB, EmailSizeKB, ActivityAttachmentSizeKB, EmailAttachmentSizeKB",
            5L, 0L, 300D, 100D, 50D, 10D)
        LoggedInPortal.Rows("sys.fulltext_index_fragments", "SIZE", 0D)
        LoggedInPortal.Rows("Exec sp_spaceused", "database_size", "10000 KB")
        Using job As New DBCalcJobCommand()
            job.Init(LoggedInPortal.Portal(), 1, 1, "", False, "", New NameValueCollection())
            job.OnExecute()
        End Using
        Dim rows = LoggedInPortal.Statements.Where(Function(s) s.Contains("INSERT INTO twofDBLengths")).Select(Function(s) s.Substring(s.IndexOf("VALUES")).Trim()).ToList()
        ' Activities 300 KB with 50 KB attachments (of them 100 KB e-mails): 350 in all, 200 without.
        Assert.Contains("VALUES (5, '0', 350)", rows)
        Assert.Contains("VALUES (5, '9', 200)", rows)
        Assert.Contains("VALUES (NULL, '0', 350)", rows)
        Assert.Equal(1, rows.Where(Function(r) r.StartsWith("VALUES (5, '9',")).Count())
    End Sub
End Class
