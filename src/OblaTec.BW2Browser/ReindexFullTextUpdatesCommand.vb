' A job command that asks the full-text search service which definitions need reindexing, and
' schedules one "FullTextIndex" job per definition ID. All jobs go into one transactional DBScript
' that is executed once. Progress and the outcome are reported through UpdateJob, with the OK or
' Error notification icon.
Imports System.Diagnostics
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.JobEngine
Imports Nortavex.Diagnostics.Extensions

Public Class ReindexFullTextUpdatesCommand
    Inherits JobCommandBase

    Private Shared ReadOnly ts As New System.Diagnostics.TraceSource("Portal.FTSearch")

    Public Overrides Sub OnExecute()
        MyBase.OnExecute()

        UpdateJob("Seeking for updated definitions...", -1, -1, -1, 0, 0L)
        Try
            ' Get tables ordered for update
            Dim keys As String() = Nortavex.ContainerFactory.GetItem(Of IFullTextSearch)(Nothing).GetDefinitionIdsForUpdate().ToArray()

            ts.TraceEvent(TraceEventType.Verbose, 0, "Scheduling indexing for {0} objects...", keys.Length)

            ' Schedule jobs and update definitions
            Using dbs As OblaTec.BW2Browser.Database.DBScript = Portal.CreateTransactionalDBScript
                For Each key As String In keys
                    Dim params As New Specialized.NameValueCollection
                    params("id") = key
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Adding indexing job for definition with key={0}", key)
                    ' A fresh GUID as the external key keeps every scheduled job distinct. The
                    ' single "id" parameter becomes "<Param name="id">key</Param>" in the job's
                    ' XML.
                    OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "FullTextIndex", Guid.NewGuid.ToString, params)
                Next
                dbs.Execute()
            End Using

            ' Both outcomes use the OK icon; an empty key list is a normal result.
            If keys.Length > 0 Then
                UpdateJob("Finished. Scheduled " & keys.Length & " tables for indexing", -1, -1, -1, -1, JobNotificationIcon.ID.OK)
            Else
                UpdateJob("Finished. No tables for reindexing", -1, -1, -1, -1, JobNotificationIcon.ID.OK)
            End If

        Catch ex As Exception
            ' Any failure, from the service lookup through Execute, is traced and reported with
            ' the Error icon, and is not rethrown.
            ts.Error1(ex, "Failed to check fulltext definitions for reindexing")
            UpdateJob("Failed reindexing", -1, -1, -1, -1, JobNotificationIcon.ID.Error)
        End Try
    End Sub
End Class
