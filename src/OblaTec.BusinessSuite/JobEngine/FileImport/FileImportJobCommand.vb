' Imports account and sales-document data from CSV files found in one configured directory, in a
' fixed order of file kinds per job. Each concrete command checks the directory, lists the
' matching files, and for each one builds an importer through CreateFileImportPlugIn, runs it, and
' logs file-level progress. FileImportJobCommandBase wraps the step in error handling, reschedules
' the job after every run, and turns importer commit callbacks into throttled status updates. Each
' file loop checks IsProcessInterrupted, which lets processing continue only while Status stays
' Completed.
Imports OblaTec.BW2Browser.JobEngine
Imports Nortavex.Business.Financial
Imports OblaTec.BW2Browser.JobEngine.JobCommands
Imports OblaTec.BW2Browser.Configuration
Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Security
Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.QueryBuilder
Imports OblaTec.BusinessSuite.Interfaces.BELLERO.FromFile

Namespace JobEngine.FileImport
    ''' <summary>
    ''' Runs three passes in order: account files, then identifier files, then relation files, each
    ''' with its own importer.
    ''' </summary>
    Public Class AccountsJobCommand
        Inherits FileImportJobCommandBase
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Maps a plug-in name to its importer bound to the given business item. Names not listed
        ''' fall through to the base, which returns Nothing.
        ''' </summary>
        Protected Overrides Function CreateFileImportPlugIn(name As String, BItem As BusinessItem) As ImportBase
            Select Case name
                Case "ImportAccounts"
                    CreateFileImportPlugIn = New ImportAccounts(BItem)
                Case "ImportAccountsIdentifiers"
                    CreateFileImportPlugIn = New ImportAccountsIdentifiers(BItem)
                Case "ImportAccountsRelations"
                    CreateFileImportPlugIn = New ImportAccountsRelations(BItem)
                Case Else
                    CreateFileImportPlugIn = MyBase.CreateFileImportPlugIn(name, BItem)
            End Select
        End Function

        Protected Overrides Sub OnExecuteStep()
            ' Also used as the prefix of every later progress message, so a file line reads
            ' "ACCOUNT: <path>".
            m_MappingObjectName = "ACCOUNT"

            LogJobMessage(m_MappingObjectName, 0, 0, 0, "", JobNotificationIcon.ID.OK)

            ' Because VB's = "" comparison is also True for Nothing, a missing entry and an empty
            ' one both fail the step below.
            Dim sourceDirectory As String = Portal.RegistryEntry("c99448cc-1a95-4061-8bbc-54e1ed56a116")

            If sourceDirectory = "" Then
                LogJobMessage("Please specify the directory where the import-files are located.", 0, 0, 0, m_MappingObjectName, JobNotificationIcon.ID.Error)
                Status = JobCommandBase.ResultCode.Failed
                Exit Sub
            End If

            If Not Directory.Exists(sourceDirectory) Then
                LogJobMessage("The specified directory '" & sourceDirectory & "' doesn't exist.", 0, 0, 0, m_MappingObjectName, JobNotificationIcon.ID.Error)
                Status = JobCommandBase.ResultCode.Failed
                Exit Sub
            End If

            If IsProcessInterrupted() Then
                Exit Sub
            End If

            ' The patterns overlap by substring only, so a file whose name contains both "account"
            ' and "identifier" is listed in both arrays and imported by both importers.
            Dim FilesFound() As String = Directory.GetFiles(sourceDirectory, "*account*.csv")
            Dim FilesIdentifiersFound() As String = Directory.GetFiles(sourceDirectory, "*identifier*.csv")
            Dim FilesRelationsFound() As String = Directory.GetFiles(sourceDirectory, "*relation*.csv")
            ' The total covers all three passes, so the percentage climbs across the whole job
            ' instead of restarting per pass.
            Dim fileScope As Integer = FilesFound.Length
            fileScope += FilesIdentifiersFound.Length
            fileScope += FilesRelationsFound.Length

            Dim fileProgress As Integer = 0

            For i As Integer = 0 To FilesFound.GetUpperBound(0)
                Dim filePath As String = FilesFound(i)

                ' The test runs on the full path, so "_ld" in a directory name skips every file
                ' beneath it. Skipped files still advance fileProgress, so the percentage reaches
                ' the same values as if they had been imported.
                If InStr(filePath, "_ld", CompareMethod.Text) > 0 Then
                    GoTo MoveToNextImportFile
                End If

                ' A new importer is created for every file, so no importer state carries over
                ' between files.
                Dim p As ImportBase = CreateFileImportPlugIn("ImportAccounts", Portal.Application.StartItem)

                p.FilePath = filePath
                p.AsThreadSafe = True
                ' Commit reports from the importer flow into UpdateIntermediateCommitCounters. If
                ' ImportData throws, the delegate stays attached, and the exception ends the whole
                ' step in OnExecute, skipping all remaining files.
                p.ReportIntermediateCommitsDelegate = AddressOf UpdateIntermediateCommitCounters
                p.ImportData()
                p.ReportIntermediateCommitsDelegate = Nothing

                ' fileProgress is read before it is incremented, so the first file logs 0 done.
                ' With fileScope 0, this loop never runs.
                LogJobMessage(filePath, fileProgress, 0, fileScope, m_MappingObjectName, 0)

MoveToNextImportFile:
                fileProgress += 1

                ' Checked after every file, including skipped ones, so a service stop or a status
                ' change ends the run between files and never inside one.
                If IsProcessInterrupted() Then
                    Exit Sub
                End If

            Next

            ' The progress counter continues from the first pass rather than resetting.
            For i As Integer = 0 To FilesIdentifiersFound.GetUpperBound(0)
                Dim filePath As String = FilesIdentifiersFound(i)

                If InStr(filePath, "_ld", CompareMethod.Text) > 0 Then
                    GoTo MoveToNextIdentifiersFile
                End If

                Dim p As ImportBase = CreateFileImportPlugIn("ImportAccountsIdentifiers", Portal.Application.StartItem)

                p.FilePath = filePath
                p.AsThreadSafe = True
                p.ReportIntermediateCommitsDelegate = AddressOf UpdateIntermediateCommitCounters
                p.ImportData()
                p.ReportIntermediateCommitsDelegate = Nothing

                LogJobMessage(filePath, fileProgress, 0, fileScope, m_MappingObjectName, 0)

MoveToNextIdentifiersFile:
                fileProgress += 1

                If IsProcessInterrupted() Then
                    Exit Sub
                End If

            Next

            ' Last pass. Relations run after accounts and identifiers in the same step.
            For i As Integer = 0 To FilesRelationsFound.GetUpperBound(0)
                Dim filePath As String = FilesRelationsFound(i)

                If InStr(filePath, "_ld", CompareMethod.Text) > 0 Then
                    GoTo MoveToNextRelationsFile
                End If

                Dim p As ImportBase = CreateFileImportPlugIn("ImportAccountsRelations", Portal.Application.StartItem)

                p.FilePath = filePath
                p.AsThreadSafe = True
                p.ReportIntermediateCommitsDelegate = AddressOf UpdateIntermediateCommitCounters
                p.ImportData()
                p.ReportIntermediateCommitsDelegate = Nothing

                LogJobMessage(filePath, fileProgress, 0, fileScope, m_MappingObjectName, 0)

MoveToNextRelationsFile:
                fileProgress += 1

                If IsProcessInterrupted() Then
                    Exit Sub
                End If

            Next

        End Sub
    End Class

    ''' <summary>
    ''' Same flow as AccountsJobCommand, with three passes: orders, then offers, then contracts.
    ''' </summary>
    Public Class SalesDocumentsJobCommand
        Inherits FileImportJobCommandBase
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' As in the account command, unknown names reach the base and yield Nothing.
        ''' </summary>
        Protected Overrides Function CreateFileImportPlugIn(name As String, BItem As BusinessItem) As ImportBase
            Select Case name
                Case "ImportSalesDocOrders"
                    CreateFileImportPlugIn = New ImportSalesDocOrders(BItem)
                Case "ImportSalesDocOffers"
                    CreateFileImportPlugIn = New ImportSalesDocOffers(BItem)
                Case "ImportSalesDocContracts"
                    CreateFileImportPlugIn = New ImportSalesDocContracts(BItem)
                Case Else
                    CreateFileImportPlugIn = MyBase.CreateFileImportPlugIn(name, BItem)
            End Select
        End Function

        Protected Overrides Sub OnExecuteStep()
            ' Prefix for every progress line written by this command.
            m_MappingObjectName = "SALESDOCUMENT"

            LogJobMessage(m_MappingObjectName, 0, 0, 0, "", JobNotificationIcon.ID.OK)

            Dim sourceDirectory As String = Portal.RegistryEntry("c99448cc-1a95-4061-8bbc-54e1ed56a116")

            If sourceDirectory = "" Then
                LogJobMessage("Please specify the directory where the import-files are located.", 0, 0, 0, m_MappingObjectName, JobNotificationIcon.ID.Error)
                Status = JobCommandBase.ResultCode.Failed
                Exit Sub
            End If

            If Not Directory.Exists(sourceDirectory) Then
                LogJobMessage("The specified directory '" & sourceDirectory & "' doesn't exist.", 0, 0, 0, m_MappingObjectName, JobNotificationIcon.ID.Error)
                Status = JobCommandBase.ResultCode.Failed
                Exit Sub
            End If

            If IsProcessInterrupted() Then
                Exit Sub
            End If

            ' A file whose name contains more than one of "orders", "offers" and "contracts"
            ' matches several patterns and is imported once per match.
            Dim FilesFound() As String = Directory.GetFiles(sourceDirectory, "*orders*.csv")
            Dim FilesOffersFound() As String = Directory.GetFiles(sourceDirectory, "*offers*.csv")
            Dim FilesContractsFound() As String = Directory.GetFiles(sourceDirectory, "*contracts*.csv")
            Dim fileScope As Integer = FilesFound.Length
            fileScope += FilesOffersFound.Length
            fileScope += FilesContractsFound.Length

            Dim fileProgress As Integer = 0
            For i As Integer = 0 To FilesFound.GetUpperBound(0)
                Dim filePath As String = FilesFound(i)

                ' Same "_ld" skip rule as the account passes. Skipped files still count toward
                ' progress.
                If InStr(filePath, "_ld", CompareMethod.Text) > 0 Then
                    GoTo MoveToNextImportFile
                End If

                Dim p As ImportBase = CreateFileImportPlugIn("ImportSalesDocOrders", Portal.Application.StartItem)

                p.FilePath = filePath
                p.AsThreadSafe = True
                p.ReportIntermediateCommitsDelegate = AddressOf UpdateIntermediateCommitCounters
                p.ImportData()
                p.ReportIntermediateCommitsDelegate = Nothing

                ' With fileScope 5 and fileProgress 2, LogJobMessage reports 1 + (99 * 2) \ 5 = 40
                ' percent.
                LogJobMessage(filePath, fileProgress, 0, fileScope, m_MappingObjectName, 0)

MoveToNextImportFile:
                fileProgress += 1

                If IsProcessInterrupted() Then
                    Exit Sub
                End If

            Next

            For i As Integer = 0 To FilesOffersFound.GetUpperBound(0)
                Dim filePath As String = FilesOffersFound(i)

                If InStr(filePath, "_ld", CompareMethod.Text) > 0 Then
                    GoTo MoveToNextOffersFile
                End If

                Dim p As ImportBase = CreateFileImportPlugIn("ImportSalesDocOffers", Portal.Application.StartItem)

                p.FilePath = filePath
                p.AsThreadSafe = True
                p.ReportIntermediateCommitsDelegate = AddressOf UpdateIntermediateCommitCounters
                p.ImportData()
                p.ReportIntermediateCommitsDelegate = Nothing

                LogJobMessage(filePath, fileProgress, 0, fileScope, m_MappingObjectName, 0)

MoveToNextOffersFile:
                fileProgress += 1

                If IsProcessInterrupted() Then
                    Exit Sub
                End If

            Next

            For i As Integer = 0 To FilesContractsFound.GetUpperBound(0)
                Dim filePath As String = FilesContractsFound(i)

                If InStr(filePath, "_ld", CompareMethod.Text) > 0 Then
                    GoTo MoveToNextContractsFile
                End If

                Dim p As ImportBase = CreateFileImportPlugIn("ImportSalesDocContracts", Portal.Application.StartItem)

                p.FilePath = filePath
                p.AsThreadSafe = True
                p.ReportIntermediateCommitsDelegate = AddressOf UpdateIntermediateCommitCounters
                p.ImportData()
                p.ReportIntermediateCommitsDelegate = Nothing

                LogJobMessage(filePath, fileProgress, 0, fileScope, m_MappingObjectName, 0)

MoveToNextContractsFile:
                fileProgress += 1

                If IsProcessInterrupted() Then
                    Exit Sub
                End If

            Next

        End Sub
    End Class

    ''' <summary>
    ''' Shared base for the file import commands. It holds commit counters that accumulate across
    ''' every file of a run, and nothing here resets them.
    ''' </summary>
    Public Class FileImportJobCommandBase
        Inherits JobCommandBase
        Protected m_MappingInterfaceName As String = "FILEIMPORT"
        Protected m_MappingObjectName As String = ""
        ''' <summary>
        ''' Number of times an importer has reported a commit.
        ''' </summary>
        Private m_CommintReportedCounter As Integer
        ''' <summary>
        ''' Running total of items reported as committed.
        ''' </summary>
        Private m_CommitCounter As Integer
        ''' <summary>
        ''' Value of m_CommitCounter at the last status update. It is used to decide when the next
        ''' update is due.
        ''' </summary>
        Private m_LastUpdatedCommitCounter As Integer
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Any exception from the step is logged as "Error OnExecute: &lt;message&gt;" and not
        ''' rethrown. Rescheduling happens after both success and failure.
        ''' </summary>
        Public Overrides Sub OnExecute()
            Try
                OnExecuteStep()
            Catch exc As Exception
                LogJobErrorMessage(exc, "Error OnExecute", JobNotificationIcon.ID.Error, "")
            End Try
            OnRescheduling()
        End Sub

        ''' <summary>
        ''' Empty by default, so a command that does not override it only reschedules.
        ''' </summary>
        Protected Overridable Sub OnExecuteStep()
        End Sub

        ''' <summary>
        ''' Returns Nothing for every name. Subclasses handle their own names and defer here for the
        ''' rest.
        ''' </summary>
        Protected Overridable Function CreateFileImportPlugIn(name As String, BItem As BusinessItem) As ImportBase
            Return Nothing
        End Function

        Protected Overridable Sub OnRescheduling()
            RescheduleFromNow = GetDefaultRescheduleTime()
        End Sub

        ''' <summary>
        ''' Sets Failed when the service is stopping. In every other case it returns True unless
        ''' Status is Completed, so an earlier failure also halts the file loops.
        ''' </summary>
        Protected Overridable Function IsProcessInterrupted() As Boolean
            If ServiceStopping Then
                Status = JobCommandBase.ResultCode.Failed
                Return True
            Else
                If Status = JobCommandBase.ResultCode.Completed Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' The postfix is appended with no separator. All four counter arguments to UpdateJob are
        ''' -1, the same values used for intermediate commit updates.
        ''' </summary>
        Protected Sub LogJobErrorMessage(e As Exception, ResultCode As String, NotificationIcon As Long, Optional PostfixText As String = "")
            Dim txt As String = e.Message
            If ResultCode <> "" Then
                txt = ResultCode & ": " & txt
            End If

            If PostfixText <> "" Then
                txt += PostfixText
            End If

            UpdateJob(txt, -1, -1, -1, -1, NotificationIcon)
        End Sub

        ''' <summary>
        ''' When ResultCode is set, it is put in front of the text, and callers use it for the
        ''' mapping object name.
        ''' </summary>
        Protected Sub LogJobMessage(Text As String, SuccededCount As Integer, ErrorCount As Integer, Count As Integer, ResultCode As String, NotificationIcon As Long)
            If ResultCode <> "" Then
                Text = ResultCode & ": " & Text
            End If

            ' A Count of zero or less takes this branch and reports 1 percent. This covers the
            ' opening message and an empty directory.
            If Count <= 0 Then
                UpdateJob(Text, 0, 0, 0, 1, NotificationIcon)
            Else
                ' Integer division keeps the result between 1 and 100 when the finished count does
                ' not exceed Count. For example, 4 of 4 gives 1 + 396 \ 4 = 100.
                UpdateJob(Text, SuccededCount, -1, ErrorCount, 1 + (99 * (SuccededCount + ErrorCount) \ Count), NotificationIcon)
            End If
        End Sub

        ''' <summary>
        ''' Receives the number of items an importer committed in one intermediate commit.
        ''' </summary>
        Protected Sub UpdateIntermediateCommitCounters(ByVal count As Integer)
            m_CommintReportedCounter += 1
            m_CommitCounter += count

            ' An update is written when more than 100 items have been committed since the last
            ' update, or on every 100th report. With 40 items per report, updates fall on the 3rd
            ' report (120) and the 6th (240).
            If (m_CommitCounter - m_LastUpdatedCommitCounter) > 100 OrElse (m_CommintReportedCounter Mod 100) = 0 Then
                m_LastUpdatedCommitCounter = m_CommitCounter

                Dim s As String = "Intermediate commit performed on " & m_CommitCounter & " items. Progress reported " & m_CommintReportedCounter & " times."
                Portal.Trace.Log(s, Nothing)
                UpdateJob(s, -1, -1, -1, -1, 0)
            Else
                ' Reports that trigger no status update call NoDeadlock instead.
                NoDeadlock()
            End If
        End Sub

    End Class
End Namespace
