' Job command that indexes the full-text definition whose ID comes from the "id" parameter, using
' the search service taken from the container. It reports start, completion at 100 and failure
' through UpdateJob. Exceptions are traced and reported, not rethrown.
Imports OblaTec.BW2Browser.JobEngine
Imports System.Diagnostics
Imports Nortavex
Imports Nortavex.Diagnostics.Extensions

Public Class FullTextIndexCommand
    Inherits JobCommandBase

    Private Shared ReadOnly ts As New TraceSource("Portal.FTSearch")

    Public Overrides Sub OnExecute()
        MyBase.OnExecute()
        Dim definitionGuid As String = Me.Params("id")
        UpdateJob("Starting indexing " & definitionGuid)
        Try
            Dim ftsearch As IFullTextSearch = Nortavex.ContainerFactory.GetItem(Of IFullTextSearch)()
            ftsearch.IndexDefinition(definitionGuid)
            UpdateJob("Finished indexing " & definitionGuid, -1, -1, -1, 100, JobNotificationIcon.ID.OK)
        Catch ex As Exception
            ts.Error1(ex, $"Failed to index definition [{definitionGuid}]")
            UpdateJob("Failed indexing " & definitionGuid, -1, -1, -1, -1, JobNotificationIcon.ID.[Error])
        End Try
    End Sub

    ''' <summary>
    ''' Always False, so this job is never treated as deadlocked.
    ''' </summary>
    Public Overrides ReadOnly Property IsDeadlocked As Boolean
        Get
            Return False
        End Get
    End Property
End Class
