' Weekly background job that measures how much database space belongs to each user, each team and
' each content category, then replaces the rows of twofDBLengths with fresh figures. OnExecute
' refreshes SQL Server's usage counters and brings the per-activity size cache
' tbw2ActivitiesDBSizes up to date. It then builds a single DBScript: one delete, per-owner
' inserts, then whole-database inserts. The per-owner inserts come from a dictionary filled by the
' document query and then the activity query. The totals are field sums of that dictionary, so the
' per-owner pass must run first. Success and general failure both reschedule the job seven days
' ahead; cancellation only marks it Interrupted.
Imports System.Globalization

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.JobEngine
Imports OblaTec.BW2Browser.Tools

Namespace JobEngine
    Public Class DBCalcJobCommand
        Inherits JobCommandBase

        ''' <summary>
        ''' 1,200,000 ms is 20 minutes. Each long-running helper uses it as both the command timeout
        ''' and the script timeout, and OnExecute converts it to seconds for DeadlockTimeSeconds.
        ''' </summary>
        Private Const DbTimeoutMilliseconds As Integer = 1200000

        Public Overrides Sub OnExecute()
            ' 1200000 / 1000.0 gives 1200 seconds. It is assigned before the base implementation
            ' runs.
            DeadlockTimeSeconds = DbTimeoutMilliseconds / 1000.0

            MyBase.OnExecute()

            Try
                '' Update the database usage data.
                ExecuteSqlCommandWithTimeout("DBCC UPDATEUSAGE (0) WITH NO_INFOMSGS")

                UpdateJob("Updating activity sizes...")

                ' The activity size cache must be current before CalcActivitySizePerUser reads it.
                ' It is updated through separate scripts, outside the result script built below.
                UpdateActivitySizePerUser()

                ' Nothing in this script runs until dbs.Execute. A failure while collecting
                ' figures therefore leaves the previous contents of twofDBLengths untouched; only
                ' the final Execute applies the delete and the inserts.
                Using dbs As DBScript = Portal.CreateDBScript()

                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    UpdateDBQuote(dbs)

                    UpdateJob("Data collection completed. Saving results...")
                    dbs.Execute()
                End Using

                UpdateJob("Data collection completed. Results saved.")
                ' Seven days, zero hours, minutes and seconds: the next run is one week after this
                ' one finishes.
                RescheduleFromNow = New TimeSpan(7, 0, 0, 0)
                Status = ResultCode.Completed

            Catch bex As BW2CancelledException
                ' No reschedule interval and no results are set on cancellation, unlike the two
                ' other outcomes.
                Status = ResultCode.Interrupted

            Catch ex As Exception
                Portal.Trace.Log(ex, "Failed to calculate portal db size", Me)

                ' Errors while recording the failure are swallowed, so the reschedule below is
                ' still assigned.
                Try
                    Results.Item("Exception") = ex.ToString
                    Results.Item("Exception.StackTrace") = ex.StackTrace
                    UpdateJob("Failed: " & ex.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error)
                Catch
                End Try

                ' A failed run is still retried one week later rather than left unscheduled.
                RescheduleFromNow = New TimeSpan(7, 0, 0, 0)
            End Try

        End Sub

        ''' <summary>
        ''' The DELETE is queued first, so the inserts that follow replace every earlier row, both
        ''' per-owner and total. The per-owner pass returns the dictionary that UpdateDBSize sums.
        ''' </summary>
        Private Sub UpdateDBQuote(dbs As DBScript)
            dbs.AddSQL("DELETE FROM twofDBLengths")

            Dim dbUsage As Dictionary(Of Long, DbUsageInfo) = UpdateDBSizePerUserOrTeam(dbs)
            UpdateDBSize(dbs, dbUsage)

        End Sub


        ''' <summary>
        ''' Writes whole-database rows; ItemID is left at 0, so each row gets a NULL item id. Misc
        ''' is whatever the measured categories do not explain. Example: database 10,000 KB,
        ''' documents 3,000, activities 2,500, full-text index 500 gives misc 4,000 KB.
        ''' </summary>
        Private Sub UpdateDBSize(dbs As DBScript, dbUsage As Dictionary(Of Long, DbUsageInfo))

            UpdateJob("Calculating size of the major tables...")
            Dim totalUsage As DbUsageInfo = CalculateTotalDbUsage(dbUsage)


            Dim totalDocumentSize As Double = CDbl(totalUsage.DocumentSizeKb + totalUsage.AttachmentSizeKb)
            Dim totalActivitiesSize As Double = CDbl(totalUsage.ActivitiesSizeKb + totalUsage.ActivityAttachmentSizeKb)

            Dim fullTextIndexSizeKB As Double = GetFullTextIndexSize()
            Dim dbSizeKb As Double = 0
            Try
                ' sp_spaceused without arguments reports the whole database, returning
                ' database_size as text with a unit; ConvertSpaceUsedToKb turns it into KB. The
                ' exception is rethrown after logging, so OnExecute records the failure and the
                ' script is never executed.
                dbSizeKb = DBTools.ConvertSpaceUsedToKb(CStr(Portal.GetTable("Exec sp_spaceused").GetValue(0, "database_size")))

            Catch ex As Exception
                Portal.Trace.Log("Failed to retrieve total db size: " & ex.Message, Me)
                Throw
            End Try

            Portal.Trace.Log($"Retrieved size of the major tables. Activities {totalActivitiesSize}, documents {totalDocumentSize}, ftindex {fullTextIndexSizeKB}, total db {dbSizeKb}", Me)

            UpdateJob("Retrieved size of the major tables.")

            Dim dbOtherSizeKB As Double = dbSizeKb - totalDocumentSize - totalActivitiesSize - fullTextIndexSizeKB

            UpdateItemDbInfo(dbs, dbSizeKb, UserDBQuotaTypes.Total)
            UpdateItemDbInfo(dbs, totalActivitiesSize, UserDBQuotaTypes.ActivitiesWithAttachments)
            UpdateItemDbInfo(dbs, totalDocumentSize, UserDBQuotaTypes.Documents)

            ' ActivitiesSizeKb already contains email and calendar-email remarks, and
            ' ActivityAttachmentSizeKb contains their attachments. The email parts are therefore
            ' subtracted to give the non-email Activities and ActivityAttachments rows, so the
            ' categories do not overlap.
            UpdateItemDbInfo(dbs, CDbl(totalUsage.DocumentSizeKb), UserDBQuotaTypes.CrmDocuments)
            UpdateItemDbInfo(dbs, CDbl(totalUsage.AttachmentSizeKb), UserDBQuotaTypes.Attachments)
            UpdateItemDbInfo(dbs, CDbl(totalUsage.ActivityAttachmentSizeKb - totalUsage.EmailAttachmentSizeKb), UserDBQuotaTypes.ActivityAttachments)
            UpdateItemDbInfo(dbs, CDbl(totalUsage.EmailAttachmentSizeKb), UserDBQuotaTypes.EmailAttachments)
            UpdateItemDbInfo(dbs, CDbl(totalUsage.ActivitiesSizeKb - totalUsage.EmailSizeKb), UserDBQuotaTypes.Activities)
            UpdateItemDbInfo(dbs, CDbl(totalUsage.EmailSizeKb), UserDBQuotaTypes.Emails)
            UpdateItemDbInfo(dbs, fullTextIndexSizeKB, UserDBQuotaTypes.FTIndex)
            UpdateItemDbInfo(dbs, dbOtherSizeKB, UserDBQuotaTypes.Misc)
        End Sub

        ''' <summary>
        ''' Adds each size field over every owner, including key 0 for unassigned items. The totals
        ''' therefore include data that gets no per-owner row. PersonnelId and TeamId stay 0. An
        ''' empty dictionary yields all zeros.
        ''' </summary>
        Private Function CalculateTotalDbUsage(dbUsage As Dictionary(Of Long, DbUsageInfo)) As DbUsageInfo
            Dim result As New DbUsageInfo
            For Each info In dbUsage.Values
                result.ActivitiesSizeKb += info.ActivitiesSizeKb
                result.EmailSizeKb += info.EmailSizeKb
                result.DocumentSizeKb += info.DocumentSizeKb
                result.AttachmentSizeKb += info.AttachmentSizeKb
                result.ArchivedDocumentSizeKb += info.ArchivedDocumentSizeKb
                result.ArchivedAttachmentSizeKb += info.ArchivedAttachmentSizeKb
                result.EmailAttachmentSizeKb += info.EmailAttachmentSizeKb
                result.ActivityAttachmentSizeKb += info.ActivityAttachmentSizeKb
            Next

            Return result

        End Function

        ''' <summary>
        ''' Builds the per-owner dictionary. Keys are personnel ids for document rows and for
        ''' activities with a personnel assignee, team ids for activities assigned only to a team,
        ''' and 0 for items with no owner. The user and team tables fetched here are used only for
        ''' the count in the trace log.
        ''' </summary>
        Private Function UpdateDBSizePerUserOrTeam(dbs As DBScript) As Dictionary(Of Long, DbUsageInfo)
            UpdateJob("Calculating size of the user data...")
            '' List of the items for which we will get the statistics
            Dim tables() As Table = Portal.GetTables(New String() {"SELECT Personnel_ID, Personnel_ShortName FROM terpPersonnels",
                                                     "SELECT Team_ID, Team_Name FROM terpTeams WHERE Team_BOID = " & Portal.GetItemIDbyGUID("a4c1dd60-bc8d-4b51-b832-22b7a4b50101")})

            Dim tUsers As Table = tables(0)
            Dim tTeams As Table = tables(1)

            Portal.Trace.Log($"Data size will be calculated for {tUsers.RowCount} users and {tTeams.RowCount} teams", Me)

            Dim dbUsage As New Dictionary(Of Long, DbUsageInfo)


            '' Get info for the documents grouped per user. This is simplest.
            CalcDocumentSizePerUser(dbUsage)

            Portal.Trace.Log($"Retrieved document size grouped by {dbUsage.Count} users/teams", Me)

            UpdateJob($"Retrieved size of documents. Processing activities...")

            '' Get info for the activities grouped per user.
            CalcActivitySizePerUser(dbUsage)

            Portal.Trace.Log($"Retrieved actitivy size grouped by {dbUsage.Count} users/teams", Me)

            UpdateJob($"Retrieved size of activities. Processing results...")

            '' Update the info about total db size per user
            '' Documents/attachments will be slightly larger due to increased table size by indexes which are automatically added by SQL server.
            '' Activities table can contain a big chunk of data not directly related to activities. 
            '' For example for projects and forms it contains substantial amount of data.

            For Each persId As Long In dbUsage.Keys
                ' Each non-zero key produces five activity rows. Email rows are reported
                ' separately and subtracted from the activity rows, as in the totals.
                Dim usage As DbUsageInfo = dbUsage(persId)

                '' persId = 0 for the items not assigned to users (for example email drafts).
                If persId <> 0 Then
                    UpdateItemDbInfo(dbs, CDbl(usage.ActivitiesSizeKb + usage.ActivityAttachmentSizeKb), UserDBQuotaTypes.ActivitiesWithAttachments, persId)
                    UpdateItemDbInfo(dbs, CDbl(usage.EmailSizeKb), UserDBQuotaTypes.Emails, persId)
                    UpdateItemDbInfo(dbs, CDbl(usage.EmailAttachmentSizeKb), UserDBQuotaTypes.EmailAttachments, persId)
                    UpdateItemDbInfo(dbs, CDbl(usage.ActivitiesSizeKb - usage.EmailSizeKb), UserDBQuotaTypes.Activities, persId)
                    UpdateItemDbInfo(dbs, CDbl(usage.ActivityAttachmentSizeKb - usage.EmailAttachmentSizeKb), UserDBQuotaTypes.ActivityAttachments, persId)
                    ' Document entries are created with PersonnelId equal to their key. Team-keyed
                    ' entries from CalcActivitySizePerUser keep PersonnelId 0. For example, the
                    ' entry for team 7 has key 7 and PersonnelId 0, so it gets only activity rows.
                    If usage.PersonnelId = persId Then
                        '' Documents attributable to this user and not to particular team.
                        UpdateItemDbInfo(dbs, CDbl(usage.DocumentSizeKb + usage.AttachmentSizeKb), UserDBQuotaTypes.Documents, persId)
                        UpdateItemDbInfo(dbs, CDbl(usage.AttachmentSizeKb), UserDBQuotaTypes.Attachments, persId)
                        UpdateItemDbInfo(dbs, CDbl(usage.DocumentSizeKb), UserDBQuotaTypes.CrmDocuments, persId)
                        UpdateItemDbInfo(dbs, CDbl(usage.ArchivedDocumentSizeKb + usage.ArchivedAttachmentSizeKb), UserDBQuotaTypes.ArchivedDocuments, persId)
                    End If
                Else
                    Portal.Trace.Log($"Db usage for unassigned items: crmdocuments {usage.DocumentSizeKb}, attachments {usage.AttachmentSizeKb}, activities {usage.ActivitiesSizeKb}", Me)
                End If

            Next

            Return dbUsage
        End Function

        ''' <summary>
        ''' ItemID 0 becomes SQL NULL, which marks a whole-database row; any other value is written
        ''' as the item id. The key is stored as its integer value inside quotes. InvariantCulture
        ''' makes a size of 1234.5 print as 1234.5 and never as 1234,5, so the statement parses
        ''' regardless of the server's culture.
        ''' </summary>
        Private Sub UpdateItemDbInfo(dbs As DBScript, size As Double, key As UserDBQuotaTypes, Optional ItemID As Long = 0)
            Dim sql As String
            sql = String.Format(CultureInfo.InvariantCulture,
                                "INSERT INTO twofDBLengths (DBLength_Item_ID, DBLength_Key, DBLength_Length) VALUES ({0}, '{1}', {2})",
                                CStr(IIf(ItemID = 0, "NULL", ItemID)),
                                CInt(key),
                                size)
            dbs.AddSQL(sql)
        End Sub

        ''' <summary>
        ''' Sizes in bytes are converted to KB per owning person. Each document counts its own size
        ''' plus the sum of all its versions. Example: a 2048-byte document with two 1024-byte
        ''' versions adds 4 KB. The attachment and archived flags decide which of four columns
        ''' receives it.
        ''' </summary>
        Private Sub CalcDocumentSizePerUser(dbUsage As Dictionary(Of Long, DbUsageInfo))

            ' A document is excluded when it is an attachment linked to an existing activity, or
            ' when an activity uses it as its embedded-pictures document. Those bytes are counted
            ' under activities by CalcActivitySizePerUser instead.
            Dim sql As String = "WITH DocumentVersionsSizes (DocumentVersion_Document_ID, DocumentVersion_Size)" & vbCrLf &
                                "AS (SELECT DocumentVersion_Document_ID, SUM(DocumentVersion_Size)" & vbCrLf &
                                "FROM terpDocumentsVersions" & vbCrLf &
                                "GROUP BY DocumentVersion_Document_ID)" & vbCrLf &
                                "SELECT Document_Personnel_ID" & vbCrLf &
                                ", SUM(CASE WHEN Document_IsAttachment = 0 AND Document_IsArchived = 0 THEN CAST(Document_Size AS decimal)+CAST(COALESCE(DocumentVersion_Size, 0) AS decimal) ELSE 0 END) / 1024.0 AS DocumentSizeKB" & vbCrLf &
                                ", SUM(CASE WHEN Document_IsAttachment = 1 AND Document_IsArchived = 0 THEN CAST(Document_Size AS decimal)+CAST(COALESCE(DocumentVersion_Size, 0) AS decimal) ELSE 0 END) / 1024.0 AS AttachmentSizeKB" & vbCrLf &
                                ", SUM(CASE WHEN Document_IsAttachment = 0 AND Document_IsArchived = 1 THEN CAST(Document_Size AS decimal)+CAST(COALESCE(DocumentVersion_Size, 0) AS decimal) ELSE 0 END) / 1024.0 AS ArchivedDocumentSizeKB" & vbCrLf &
                                ", SUM(CASE WHEN Document_IsAttachment = 1 AND Document_IsArchived = 1 THEN CAST(Document_Size AS decimal)+CAST(COALESCE(DocumentVersion_Size, 0) AS decimal) ELSE 0 END) / 1024.0 AS ArchivedAttachmentSizeKB" & vbCrLf &
                                " FROM terpDocuments " & vbCrLf &
                                " LEFT JOIN DocumentVersionsSizes ON DocumentVersion_Document_ID = Document_ID" & vbCrLf &
                                " LEFT JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID AND Document_IsAttachment = 1" & vbCrLf &
                                " LEFT JOIN terpActivities a1 ON a1.Activity_ID = DocumentLink_Item_ID" & vbCrLf &
                                " LEFT JOIN terpActivities a2 ON a2.Activity_EmbeddedPictures_Document_ID = Document_ID" & vbCrLf &
                                " WHERE a1.Activity_ID IS NULL AND a2.Activity_ID IS NULL" & vbCrLf &
                                " GROUP BY Document_Personnel_ID"

            Dim t As Table = GetTableWithTimeout(sql)

            ' A missing result leaves the dictionary as it was, so the activity pass still runs.
            If t Is Nothing Then Return

            For i As Integer = 0 To t.RowCount - 1
                Dim persId As Long = t.GetValueAsInt64(i, "Document_Personnel_ID")
                ' New entries get PersonnelId equal to their key, which later lets
                ' UpdateDBSizePerUserOrTeam write document rows for them.
                If Not dbUsage.ContainsKey(persId) Then
                    dbUsage.Add(persId, New DbUsageInfo With {.PersonnelId = persId})
                End If

                Dim usage As DbUsageInfo = dbUsage(persId)
                usage.DocumentSizeKb += t.GetValueAsDecimal(i, "DocumentSizeKB")
                usage.AttachmentSizeKb += t.GetValueAsDecimal(i, "AttachmentSizeKB")
                usage.ArchivedDocumentSizeKb += t.GetValueAsDecimal(i, "ArchivedDocumentSizeKB")
                usage.ArchivedAttachmentSizeKb += t.GetValueAsDecimal(i, "ArchivedAttachmentSizeKB")
            Next

        End Sub

        ''' <summary>
        ''' Keeps a per-activity cache of remarks size in three statements. The first deletes rows
        ''' whose activity no longer exists. The second recomputes rows whose item version has moved
        ''' past the cached version. The third inserts rows for activities not yet cached. Size is
        ''' DATALENGTH of the remarks in bytes divided by 1024, or 0 when there are no remarks; 5120
        ''' bytes becomes 5.0 KB. Each statement runs in its own script.
        ''' </summary>
        Private Sub UpdateActivitySizePerUser()

            Dim query As String = "DELETE FROM [tbw2ActivitiesDBSizes] " & vbCrLf &
                                  "WHERE [ActivityDBSize_Activity_ID] NOT IN (SELECT [Activity_ID] FROM [terpActivities] WITH (NOLOCK))"
            ExecuteSqlCommandWithTimeout(query)

            ' Only activities whose Item_Version is greater than the stored version are
            ' recomputed, and the new version is stored with the size. An unchanged activity is
            ' skipped on later runs.
            query = "WITH [tbw2ActivitiesDBSizes_CTE] ([ActivityDBSize_ID], [Activity_Version]) " & vbCrLf &
                    "AS (SELECT [ActivityDBSize_Activity_ID], [Item_Version] FROM [tbw2ActivitiesDBSizes] WITH (NOLOCK) " & vbCrLf &
                    "INNER JOIN [tbw2Items] WITH (NOLOCK) ON [ActivityDBSize_Activity_ID]=[Item_ID] " & vbCrLf &
                    "WHERE [Item_Version] > [ActivityDBSize_Item_Version]) " & vbCrLf &
                    "UPDATE [tbw2ActivitiesDBSizes] " & vbCrLf &
                    "SET [ActivityDBSize_Size] = COALESCE((CAST(DataLength([Activity_Remarks]) AS decimal))/1024.0, 0), [ActivityDBSize_Item_Version] = [Activity_Version] " & vbCrLf &
                    "FROM [tbw2ActivitiesDBSizes_CTE] INNER JOIN [terpActivities] WITH (NOLOCK) ON [Activity_ID]=[ActivityDBSize_ID] " & vbCrLf &
                    "WHERE [ActivityDBSize_ID]=[ActivityDBSize_Activity_ID]"
            ExecuteSqlCommandWithTimeout(query)

            ' New rows store the current Item_Version, so the update step leaves them alone until
            ' the activity changes.
            query = "WITH [tbw2Activities_CTE] ([Activity_Add_ID]) " & vbCrLf &
                "AS (SELECT [Activity_ID] FROM [terpActivities] WITH (NOLOCK) WHERE [Activity_ID] NOT IN " & vbCrLf &
                "(SELECT [ActivityDBSize_Activity_ID] FROM [tbw2ActivitiesDBSizes] WITH (NOLOCK))) " & vbCrLf &
                "INSERT [tbw2ActivitiesDBSizes] ([ActivityDBSize_Activity_ID], [ActivityDBSize_Item_Version], [ActivityDBSize_Size]) " & vbCrLf &
                "SELECT [Activity_ID], [Item_Version], COALESCE((CAST(DataLength([Activity_Remarks]) AS decimal))/1024.0, 0) " & vbCrLf &
                "FROM [tbw2Activities_CTE] WITH (NOLOCK) INNER JOIN [terpActivities]  WITH (NOLOCK) ON [Activity_ID]=[Activity_Add_ID] " & vbCrLf &
                "INNER JOIN [tbw2Items]  WITH (NOLOCK) ON [Activity_Add_ID]=[Item_ID]"
            ExecuteSqlCommandWithTimeout(query)

        End Sub

        ''' <summary>
        ''' Sums the cached remarks size and the attachment size for each (assigned personnel,
        ''' assigned team) pair. ActivitySizeKB is already in KB from the cache; attachment sizes
        ''' are bytes divided by 1024. Email and calendar-email activities are also summed into the
        ''' email columns, which stay included in the overall columns.
        ''' </summary>
        Private Sub CalcActivitySizePerUser(dbUsage As Dictionary(Of Long, DbUsageInfo))

            Dim emailBOID As Long = Nortavex.Business.Constants.Activities.Objects.Email.Id
            Dim calendarBOID As Long = Nortavex.Business.Constants.Activities.Objects.CalendarEmail.Id

            ' d1 sums the linked non-archived attachments in a subquery, so an activity with
            ' several attachments still joins as one row. Its cached remarks size is then not
            ' counted once per attachment. d2 adds the embedded-pictures document when it is a
            ' non-archived attachment.
            Dim query As String = "SELECT [Activity_AssignedTo_Personnel_ID], [Activity_AssignedTo_Team_ID]" & vbCrLf &
                                ", SUM([ActivityDBSize_Size]) AS [ActivitySizeKB]" & vbCrLf &
                                ", (SUM(CAST(COALESCE(d1.Document_Size, 0) AS decimal) + CAST(COALESCE(d2.Document_Size, 0) AS decimal) ) / 1024.0 ) AS [ActivityAttachmentSizeKB]" & vbCrLf &
                                ", (SUM(CASE WHEN [Activity_BOID] = " & emailBOID & " OR [Activity_BOID] = " & calendarBOID & " THEN [ActivityDBSize_Size] ELSE 0 END)) AS [EmailSizeKB]" & vbCrLf &
                                ", (SUM(CASE WHEN [Activity_BOID] = " & emailBOID & " OR [Activity_BOID] = " & calendarBOID & " THEN CAST(COALESCE(d1.Document_Size, 0) AS decimal) + CAST(COALESCE(d2.Document_Size, 0) AS decimal) ELSE 0 END) / 1024.0) AS [EmailAttachmentSizeKB]" & vbCrLf &
                                " FROM [tbw2ActivitiesDBSizes] WITH (NOLOCK)" & vbCrLf &
                                " INNER JOIN [terpActivities] WITH (NOLOCK) ON [ActivityDBSize_Activity_ID]=[Activity_ID]" & vbCrLf &
                    " LEFT JOIN (SELECT dl.DocumentLink_Item_ID, SUM(CAST(d.Document_Size AS decimal)) AS Document_Size FROM terpDocumentsLinks dl WITH (NOLOCK)" & vbCrLf &
                    " INNER JOIN terpDocuments d WITH (NOLOCK) ON d.Document_ID = dl.DocumentLink_Document_ID AND d.Document_IsAttachment = 1 AND d.Document_IsArchived = 0 GROUP BY dl.DocumentLink_Item_ID) d1 ON Activity_ID = d1.DocumentLink_Item_ID" & vbCrLf &
                    " LEFT JOIN terpDocuments d2 WITH (NOLOCK) ON d2.Document_ID = Activity_EmbeddedPictures_Document_ID AND d2.Document_IsAttachment = 1 AND d2.Document_IsArchived = 0" & vbCrLf &
                    " GROUP BY [Activity_AssignedTo_Personnel_ID], [Activity_AssignedTo_Team_ID]" & vbCrLf &
                    " ORDER BY [Activity_AssignedTo_Personnel_ID]"

            Dim t As Table = GetTableWithTimeout(query)

            If t Is Nothing Then Return

            For i As Integer = 0 To t.RowCount - 1
                Dim persId As Long = CLng(t.GetValue(i, "Activity_AssignedTo_Personnel_ID"))
                Dim teamId As Long = CLng(t.GetValue(i, "Activity_AssignedTo_Team_ID"))

                Dim activitiesSizeKB As Decimal = CDec(t.GetValue(i, "ActivitySizeKB"))
                Dim emailSizeKB As Decimal = CDec(t.GetValue(i, "EmailSizeKB"))
                Dim activityAttachmentSizeKB As Decimal = CDec(t.GetValue(i, "ActivityAttachmentSizeKB"))
                Dim emailAttachmentSizeKB As Decimal = CDec(t.GetValue(i, "EmailAttachmentSizeKB"))

                Dim dbInfo As DbUsageInfo = Nothing
                ' For a Long, comparing with Nothing is comparing with 0. Row (42, 7) goes to key
                ' 42 and merges with personnel 42's document entry. Row (0, 7) goes to key 7 with
                ' TeamId 7. Row (0, 0) goes to key 0, the unassigned bucket.
                Dim targetId As Long = CLng(IIf(persId <> Nothing, persId, teamId))
                If dbUsage.ContainsKey(targetId) Then
                    dbInfo = dbUsage(targetId)
                Else
                    dbInfo = New DbUsageInfo()
                    dbInfo.PersonnelId = persId
                    If persId = Nothing Then
                        dbInfo.TeamId = teamId
                    End If
                    dbUsage.Add(targetId, dbInfo)
                End If

                ' Several rows can share a key, for example one person assigned together with
                ' different teams. Their sizes therefore accumulate into the same entry.
                dbInfo.ActivitiesSizeKb += activitiesSizeKB
                dbInfo.EmailSizeKb += emailSizeKB
                dbInfo.ActivityAttachmentSizeKb += activityAttachmentSizeKB
                dbInfo.EmailAttachmentSizeKb += emailAttachmentSizeKB

            Next


        End Sub

        ''' <summary>
        ''' Runs one sp_spaceused per name in a single call and sums the reserved column converted
        ''' to KB. The timeout grows with the number of tables: 4 names give 30,000 + 4 × 5,000 =
        ''' 50,000 ms. Only the first name is logged before the exception is rethrown.
        ''' </summary>
        Private Function GetTableUsedSpace(tableNames As String()) As Double
            Dim sqls As String() = (From x As String In tableNames Select String.Format("Exec sp_spaceused '{0}'", x)).ToArray
            Dim size As Double = 0

            Try
                Dim timeoutMS As Integer = 30000 + (tableNames.Length * 5000)
                Dim tb As Table() = Portal.GetTablesNoCacheUpdate(1, timeoutMS, sqls)

                For Each t In tb
                    Dim spaceUsed As String = CStr(t.GetValue(0, "reserved"))
                    size += DBTools.ConvertSpaceUsedToKb(spaceUsed)
                Next
            Catch ex As Exception
                Portal.Trace.Log("Failed to get used space for tables: " & tableNames(0) & ", ....", Me)
                Throw
            End Try

            Return size
        End Function

        ''' <summary>
        ''' Estimates full-text index size in KB. It adds the reserved space of every view whose
        ''' name starts with "search" to the total data_size of sys.fulltext_index_fragments. Both
        ''' queries run in one script with the 20-minute timeouts. Example: 1,048,576 fragment bytes
        ''' add 1024 KB.
        ''' </summary>
        Private Function GetFullTextIndexSize() As Double

            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddCommandTimeout(DbTimeoutMilliseconds)
                dbs.Timeout = DbTimeoutMilliseconds

                dbs.AddSelect("FtFragmentsSize", "select sum(data_size) AS SIZE from sys.fulltext_index_fragments")
                dbs.AddSelect("FtViews", "select TABLE_NAME FROM  INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='VIEW' AND TABLE_NAME LIKE 'search%'")

                Dim rs As ResultSet = dbs.Execute()

                Dim t As Table = rs.GetTable("FtViews")
                ' The array is sized to the row count, with one view name per slot.
                Dim ftviews(0 To t.RowCount - 1) As String
                For i As Integer = 0 To t.RowCount - 1
                    ftviews(i) = CStr(t.GetValue(i, "TABLE_NAME"))
                Next

                Dim indexSizeKb As Double = GetTableUsedSpace(ftviews)

                '' Fragment data size is reported in bytes.
                t = rs.GetTable("FtFragmentsSize")
                Dim ftFragmentsSizeKb As Double = CDbl(t.GetValue("SIZE")) / 1024.0

                Return indexSizeKb + ftFragmentsSizeKb
            End Using
        End Function

        ''' <summary>
        ''' Wraps one SELECT in its own script with the 20-minute timeouts and returns it under the
        ''' result name "Key". Callers test the result for Nothing.
        ''' </summary>
        Private Function GetTableWithTimeout(sql As String) As Table

            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddCommandTimeout(DbTimeoutMilliseconds)
                dbs.Timeout = DbTimeoutMilliseconds

                dbs.AddSelect("Key", sql)

                Dim rs As ResultSet = dbs.Execute()

                Return rs.GetTable("Key")
            End Using

        End Function

        ''' <summary>
        ''' Runs a statement that returns no rows, in its own script with the same 20-minute
        ''' timeouts. Each call commits or fails on its own.
        ''' </summary>
        Private Sub ExecuteSqlCommandWithTimeout(sql As String)

            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddCommandTimeout(DbTimeoutMilliseconds)
                dbs.Timeout = DbTimeoutMilliseconds

                dbs.AddSQL(sql)

                dbs.Execute()
            End Using

        End Sub

        ''' <summary>
        ''' Mutable per-owner accumulator, with every size in KB. Decimal keeps repeated additions
        ''' exact; values become Double only when written. ActivitiesSizeKb includes EmailSizeKb,
        ''' and ActivityAttachmentSizeKb includes EmailAttachmentSizeKb. TeamId is set only for
        ''' entries keyed by a team.
        ''' </summary>
        Private Class DbUsageInfo
            Public PersonnelId As Long
            Public TeamId As Long
            Public ActivitiesSizeKb As Decimal
            Public EmailSizeKb As Decimal
            Public DocumentSizeKb As Decimal
            Public AttachmentSizeKb As Decimal
            Public ArchivedDocumentSizeKb As Decimal
            Public ArchivedAttachmentSizeKb As Decimal
            Public EmailAttachmentSizeKb As Decimal
            Public ActivityAttachmentSizeKb As Decimal
        End Class
    End Class

End Namespace
