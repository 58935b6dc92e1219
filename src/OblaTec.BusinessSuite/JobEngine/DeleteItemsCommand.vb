' Runs a scheduled clean-up driven by the active rows of terpDeleteEngineEntries, splitting them
' by whether their SQL starts with SELECT. OnExecute wraps one DoProcessingStep, which first
' purges cached attachment documents. It then executes every non-SELECT entry as a direct script,
' and finally runs every SELECT entry to collect item id pairs and hard-deletes them in
' transactions of up to ItemDeleteBatchSize items. One DeleteStatistics instance is passed through
' every step to accumulate total, processed and error counts. Those counts feed job progress and
' the choice of the next run time. Entries run in the sorted order of their codes, and the service
' stop flag is checked before each entry.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.JobEngine
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.ObjectModel
Imports Nortavex.Serialization
Imports Nortavex.Shared

Namespace JobEngine

    Namespace Items
		''' <summary>
		''' Declares no members of its own; all of its behaviour comes from BusinessSuiteBase.
		''' </summary>
		Public Class IndicatorJob
			Inherits BusinessSuiteBase
		End Class
	End Namespace

    Public Class DeleteItemsCommand
        Inherits JobCommandBase

        ''' <summary>
        ''' Pause after an unexpected failure: 4 * 60 * 60 = 14400 seconds, which is four hours.
        ''' </summary>
        Private Const RescheduleOnFailureInSeconds As Integer = 4 * 60 * 60
        ''' <summary>
        ''' Short delay used when the last run processed something, so the next run follows almost
        ''' at once while work may remain.
        ''' </summary>
        Private Const RescheduleHasDataInSeconds As Integer = 10
        ''' <summary>
        ''' Number of items queued into one DBScript transaction; because a failed batch marks all
        ''' of its items as errors, this also bounds how many items one failure affects.
        ''' </summary>
        Private Const ItemDeleteBatchSize As Integer = 20
        Private Shared ReadOnly Trace As TraceSource = New TraceSource("Portal.Service")

        ''' <summary>
        ''' Reports the current counters to the job record, with ErrorText as the status text, so
        ''' callers set ErrorText first. The warning count is always zero, and the icon switches
        ''' from OK to Warning as soon as any item has failed.
        ''' </summary>
        Private Sub UpdateProgress(statistics As DeleteStatistics)
            MyBase.UpdateJob(ErrorText,
                             statistics.CountProcessed,
                             0, ' warning
                             statistics.CountError,
                             statistics.ProgessPercent,
                             If(statistics.CountError = 0, JobNotificationIcon.ID.OK, JobNotificationIcon.ID.Warning))
        End Sub

        Public Overrides Sub OnExecute()
            MyBase.OnExecute()
            Try
                ' When the base class reports that this run should be rescheduled for its time
                ' frame, nothing is processed and no status is set here.
                If MyBase.RescheduleInTimeFrame() Then
                    Return
                End If

                ' The Using block stops the statistics stopwatch however the processing step ends.
                Using statistics As New DeleteStatistics()
                    DoProcessingStep(statistics)
                    MyBase.Status = ResultCode.Completed

                    ' DeletedAny is CountProcessed > 0, and RunSqlQuery also adds affected rows to
                    ' the processed count. So a non-SELECT entry that changed rows also triggers
                    ' the quick rerun. For example, 3 processed and 0 errors gives a rerun in 10
                    ' seconds.
                    Dim nextRunSeconds As Integer = If(statistics.DeletedAny, RescheduleHasDataInSeconds, RescheduleInTwoHoursInSeconds)
                    Trace.Information("Delete engine found {0} items. Processed {1}, failed on {2}. Rescheduling to run in {3} seconds",
                                      statistics.CountTotal, statistics.CountProcessed, statistics.CountError, nextRunSeconds)

                    RescheduleFromNow = TimeSpan.FromSeconds(nextRunSeconds)
                End Using
            Catch cancelledException As BW2CancelledException
                Trace.Information("Delete job has been manually cancelled")
                MyBase.Status = ResultCode.Interrupted
            Catch ex As Exception
                Trace.TraceEvent(TraceEventType.Critical, 1000, "Delete engine failed upexpectedly. The job is paused for {0} seconds: {1}", RescheduleOnFailureInSeconds, ex.Message)
                Trace.TraceEvent(TraceEventType.Error, 1, ex.StackTrace)

                MyBase.UpdateJob("Delete engine failed", 0, 0, 0, 0, JobNotificationIcon.ID.Warning)
                MyBase.Status = ResultCode.Completed

                RescheduleFromNow = TimeSpan.FromSeconds(RescheduleOnFailureInSeconds)
            End Try
        End Sub

        ''' <summary>
        ''' Fixed order: cache clean-up, then direct statements, then collection and deletion, so
        ''' changes made by the non-SELECT entries are already visible to the SELECT queries.
        ''' </summary>
        Protected Sub DoProcessingStep(statistics As DeleteStatistics)
            ' A cache clean-up failure is recorded in Results("LastException") but does not stop
            ' the rest of the step.
            Try
                Portal.Application.FileManager.AttachmentManager.CleanupCachedDocuments(New AttachmentManager.CleanupPolicy(False, TimeSpan.FromDays(1), False))
            Catch clearCacheEx As Exception
                Trace.Error(clearCacheEx, "Failed to cleanup temporary files")
                Results("LastException") = clearCacheEx.Message & vbNewLine & clearCacheEx.StackTrace
            End Try
            RunSqlQueries(statistics)

            ' ToArray materialises the deduplicated id set once, so the queries are not re-run
            ' while batching. Each pass deletes the first 20 ids and narrows the sequence by
            ' skipping them; for example, 45 ids give batches of 20, 20 and 5.
            Dim itemsToDelete As IEnumerable(Of ItemUniqueId) = CollectItemsToDelete(statistics).ToArray()
            While itemsToDelete.Any
                DeleteBatch(itemsToDelete.Take(ItemDeleteBatchSize), statistics)
                itemsToDelete = itemsToDelete.Skip(ItemDeleteBatchSize)
            End While
        End Sub

        ''' <summary>
        ''' Merges the results of all SELECT entries into one HashSet, so an item selected by
        ''' several entries is deleted only once. If the service starts stopping, an empty set is
        ''' returned and nothing is deleted in this run, even for entries already queried.
        ''' </summary>
        Private Function CollectItemsToDelete(statistics As DeleteStatistics) As IEnumerable(Of ItemUniqueId)
            Dim statements As SortedList(Of String, String) = GetSQLStatements(AddressOf IsSQLSelectStatement)

            If Not statements.Any Then
                Return Enumerable.Empty(Of ItemUniqueId)()
            End If

            Dim result As New HashSet(Of ItemUniqueId)

            For Each statement As KeyValuePair(Of String, String) In statements
                If MyBase.ServiceStopping() Then
                    Return Enumerable.Empty(Of ItemUniqueId)()
                End If

                ' ErrorText doubles as the status text that UpdateProgress sends to the job.
                ErrorText = "Quering data: " & statement.Key
                UpdateProgress(statistics)

                ' Placeholders in the stored SQL are expanded through StartItem.ReplaceSQL before
                ' the query runs.
                For Each itemId In CollectItemsToDelete(statement.Key, Portal.Application.StartItem.ReplaceSQL(statement.Value, True, Nothing, False), statistics).ToArray()
                    result.Add(itemId)
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reads column 0 as the item Id and column 1 as the BOid, both converted with CLng. A
        ''' query error is logged and yields an empty set, so one broken entry does not stop the
        ''' others.
        ''' </summary>
        Private Function CollectItemsToDelete(code As String, sql As String, statistics As DeleteStatistics) As IEnumerable(Of ItemUniqueId)
            Dim result As Table = Nothing
            Try
                result = Portal.GetTableNoCacheUpdate(sql)
            Catch ex As Exception
                Trace.Error(ex, "Delete engine for code {0} failed", code)
                Return Enumerable.Empty(Of ItemUniqueId)()
            End Try

            If result.RowCount = 0 Then
                Return Enumerable.Empty(Of ItemUniqueId)()
            End If

            ' The total counts raw rows before deduplication, so CountTotal can exceed the number
            ' of distinct items deleted.
            statistics.IncreaseTotal(result.RowCount)
            Trace.Information("DeleteEngine {0}: {1}", code, result.RowCount, Nothing)

            Dim itemsToDelete As New HashSet(Of ItemUniqueId)
            For row As Integer = 0 To result.RowCount - 1
                itemsToDelete.Add(New ItemUniqueId(CLng(result.GetValue(row, 0)), CLng(result.GetValue(row, 1))))
            Next

            Return itemsToDelete
        End Function

        ''' <summary>
        ''' Stopping ends the loop, but the statements executed before it have already taken effect.
        ''' </summary>
        Private Sub RunSqlQueries(statistics As DeleteStatistics)
            Dim statements As SortedList(Of String, String) = GetSQLStatements(AddressOf IsNotSQLSelectStatement)

            If Not statements.Any Then
                Return
            End If

            For Each statement As KeyValuePair(Of String, String) In statements
                If MyBase.ServiceStopping() Then
                    Exit For
                End If

                ErrorText = "Executing " & statement.Key
                UpdateProgress(statistics)

                RunSqlQuery(statement.Key, Portal.Application.StartItem.ReplaceSQL(statement.Value, True, Nothing, False), statistics)
            Next
        End Sub

        Private Sub RunSqlQuery(code As String, sql As String, statistics As DeleteStatistics)
            Try
                Using scr As DBScript = Portal.CreateDBScript()
                    scr.AutomaticCacheUpdate = False
                    scr.AddCommandTimeout(600000)
                    scr.Timeout += 600000
                    scr.AddSQL(sql)
                    scr.AddSelect("AffectedItemCount", "SELECT @@ROWCOUNT")
                    Dim rowCountTable As Table = scr.Execute().GetTable("AffectedItemCount")
                    ' When no count row comes back, the statistics are left untouched.
                    If rowCountTable Is Nothing OrElse rowCountTable.RowCount <= 0 Then
                        Return
                    End If

                    Dim rowCount As Integer = CInt(rowCountTable.GetValue(0, 0))
                    statistics.IncreaseTotal(rowCount)
                    statistics.IncreaseProcessed(rowCount)
                    Trace.Information("Delete job command {0} affected {1} rows", code, rowCount)
                End Using
            Catch ex As Exception
                Trace.Error(ex, "Unexpected error while executing a script in delete engine. Code {0}", code)
                Trace.TraceEvent(TraceEventType.Critical, 1012, "Unexpected error while executing a script in delete engine. Code {0}: {1}", code, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The prefix test ignores case but does not trim, so SQL with leading whitespace or a
        ''' leading comment is classed as non-SELECT and executed by RunSqlQuery.
        ''' </summary>
        Private Shared Function IsSQLSelectStatement(str As String) As Boolean
            If str.StartsWith("SELECT", StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Shared Function IsNotSQLSelectStatement(str As String) As Boolean
            Return Not IsSQLSelectStatement(str)
        End Function

        ''' <summary>
        ''' Reads the table on every call, and is called once for each kind of entry. The SortedList
        ''' orders entries by code, and a later row with the same code overwrites the earlier one. A
        ''' Nothing condition keeps every active entry.
        ''' </summary>
        Public Function GetSQLStatements(Optional condition As Predicate(Of String) = Nothing) As SortedList(Of String, String)
            Dim t As Table
            Dim result As New SortedList(Of String, String)

            t = Portal.GetTableNoCacheUpdate($"SELECT DeleteEngineEntry_Code, DeleteEngineEntry_SQL FROM terpDeleteEngineEntries WHERE DeleteEngineEntry_Active=1")

            For i As Integer = 0 To t.RowCount - 1
                Dim sqlstatement As String = CStr(t.GetValue(i, 1))
                If condition Is Nothing OrElse condition(sqlstatement) Then
                    result(CStr(t.GetValue(i, 0))) = sqlstatement
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Queues a hard delete for each item into one transactional DBScript and executes it once
        ''' at the end. A dependency failure or other per-item error only counts that item as an
        ''' error while the rest go ahead. A zero Id or BOid throws outside the per-item handler and
        ''' skips Execute. Any exception at that level marks the whole batch failed: for a batch of
        ''' 20, that means 0 processed and 20 errors.
        ''' </summary>
        Private Sub DeleteBatch(itemsToDelete As IEnumerable(Of ItemUniqueId), statistics As DeleteStatistics)
            If Not itemsToDelete.Any Then
                Return
            End If

            Dim itemsProcessed As Integer = 0
            Dim itemsError As Integer = 0
            Try
                Using scr As DBScript = Portal.CreateDBScript
                    scr.AutomaticCacheUpdate = False
                    scr.AddBeginTransaction()
                    scr.AddCommitAllTransactionsOnExecute()

                    For Each i In itemsToDelete
                        If i.Id = 0 OrElse i.BOid = 0 Then
                            Throw New ArgumentException("Item id an boid should be defined for clean up")
                        End If

                        Try
                            Dim d As DeleteInfo = Portal.CreateDeleteInfo(Nothing)
                            d.HardDelete = True
                            d.DeleteItem(i.Id, i.BOid)

                            Portal.PerformDeleteInfo(d, scr)
                            itemsProcessed += 1
                        Catch exDependency As PelriVexException When TypeOf exDependency.Mark Is Portal.Dependency
                            itemsError += 1
                            Dim dep As Portal.Dependency = DirectCast(exDependency.Mark, Portal.Dependency)
                            Trace.Warning(
                                "Dependency check failed. Can't delete: BusinessObject {0} still referenced by {1}",
                                Portal.ConfigurationInfo.BusinessObjectInfos(dep.Parent).CurrentCaption,
                               Portal.ConfigurationInfo.BusinessObjectInfos(dep.Child).CurrentCaption)

                        Catch ex As Exception
                            itemsError += 1
                            Trace.Error(ex, "Unexpected error in delete engine while cleaning up items")
                        End Try
                    Next

                    scr.Execute()
                End Using
            Catch ex As Exception
                Trace.Error(ex, "Unexpected error while deleting a batch in delete engine")
                Trace.TraceEvent(TraceEventType.Critical, 1012, "Unexpected error while deleting a batch in delete engine: {0}", ex.Message)
                ' Counts gathered before the failure are discarded because the batch is treated as
                ' failed as a whole.
                itemsProcessed = 0
                itemsError = itemsToDelete.Count
            End Try

            statistics.IncreaseProcessed(itemsProcessed)
            statistics.IncreaseError(itemsError)
        End Sub

        ''' <summary>
        ''' Accumulates the counters for one run and times it from construction. Dispose stops and
        ''' clears the stopwatch, so Elapsed must not be read after disposal.
        ''' </summary>
        Protected Class DeleteStatistics
            Implements IDisposable

            Property CountTotal As Integer
            Property CountError As Integer
            Property CountProcessed As Integer
            ReadOnly Property DeletedAny() As Boolean
                Get
                    Return CountProcessed > 0
                End Get
            End Property
            ''' <summary>
            ''' Processed as a rounded percentage of total, capped at 100 and 0 when the total is
            ''' zero. For example, 7 processed of 9 gives 77.78, which rounds to 78.
            ''' </summary>
            ReadOnly Property ProgessPercent As Integer
                Get
                    If CountTotal = 0 Then
                        Return 0
                    Else
                        Return CInt(Math.Min(Math.Round(CDec(CountProcessed) / CountTotal * 100), 100D))
                    End If
                End Get
            End Property

            ReadOnly Property Elapsed As TimeSpan
                Get
                    Return stopWatch.Elapsed
                End Get
            End Property
            Private stopWatch As Stopwatch

            Public Sub New()
                stopWatch = Stopwatch.StartNew()
            End Sub

            Public Sub IncreaseTotal(count As Integer)
                CountTotal += count
            End Sub

            Public Sub IncreaseProcessed(count As Integer)
                CountProcessed += count
            End Sub

            Public Sub IncreaseError(count As Integer)
                CountError += count
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                stopWatch.Stop()
                stopWatch = Nothing
            End Sub
        End Class

    End Class

End Namespace
