Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Recurrences
    ''' <summary>
    ''' Block dates: the original dates of a recurrence whose occurrence was moved or deleted, so
    ''' the calendar does not show the recurrence on them. They are rows of the table with the
    ''' prefix BlockDate_ (BlockDate_Date, the recurrence in BlockDate_Recurrence_ID, the stored
    ''' occurrence in BlockDate_Activity_ID). The tree names neither the table nor these two
    ''' columns; the table is looked up by its prefix in the configuration, and without it the
    ''' queries return no rows and nothing is written.
    ''' </summary>
    Public Class RecurrenceBlockDatesService
        Private Const TablePrefix As String = "BlockDate_"
        Private Const RecurrenceColumn As String = "BlockDate_Recurrence_ID"
        Private Const DateColumn As String = "BlockDate_Date"
        Private Const ActivityColumn As String = "BlockDate_Activity_ID"
        Private ReadOnly m_Portal As Portal

        Public Sub New(portal As Portal)
            m_Portal = portal
        End Sub

        ''' <summary>
        ''' The block dates from StartDate up to the end of EndDate of every recurrence, the
        ''' recurrence under idColumn. selectName names the script's recurrence select the rows
        ''' belong to; the rows are matched to it by that column.
        ''' </summary>
        Public Function GetRecurrenceBlockDatesQuerySql(StartDate As Date, EndDate As Date, selectName As String, idColumn As String) As String
            Return GetQuery(StartDate, EndDate, idColumn, "")
        End Function

        ''' <summary>
        ''' As GetRecurrenceBlockDatesQuerySql, for the recurrences (terpRecurrences) that meet
        ''' recurrenceCondition.
        ''' </summary>
        Public Function GetRecurrenceBlockDatesQuerySqlByRecurrenceCondition(StartDate As Date, EndDate As Date, recurrenceCondition As String) As String
            Return GetQuery(StartDate, EndDate, "Recurrence_ID", " AND " & RecurrenceColumn & " IN (SELECT Recurrence_ID FROM terpRecurrences WHERE " & recurrenceCondition & ")")
        End Function

        Private Function GetQuery(StartDate As Date, EndDate As Date, idColumn As String, restriction As String) As String
            Dim table As String = m_Portal.ConfigurationInfo.GetTableFromPrefix(TablePrefix)
            If String.IsNullOrEmpty(table) Then
                Return "SELECT 0 AS " & idColumn & ", NULL AS " & DateColumn & " WHERE 1=0"
            End If
            Return "SELECT " & RecurrenceColumn & " AS " & idColumn & ", " & DateColumn & " FROM " & table &
                " WHERE " & DateColumn & " >= " & BusinessProperty.GetTimeStamp(StartDate.Date, DateFormat.GeneralDate) &
                " AND " & DateColumn & " < " & BusinessProperty.GetTimeStamp(EndDate.Date.AddDays(1), DateFormat.GeneralDate) & restriction
        End Function

        ''' <summary>
        ''' The dates (without time) of a block-dates result by recurrence ID (its first column).
        ''' </summary>
        Public Function LoadBlockedDates(blockDates As Table) As Dictionary(Of Long, HashSet(Of Date))
            Dim result As New Dictionary(Of Long, HashSet(Of Date))
            If blockDates Is Nothing Then Return result
            For i As Integer = 0 To blockDates.RowCount - 1
                Dim recurrenceId As Long = blockDates.GetValueAsInt64(i, 0)
                Dim dates As HashSet(Of Date) = Nothing
                If Not result.TryGetValue(recurrenceId, dates) Then
                    dates = New HashSet(Of Date)
                    result.Add(recurrenceId, dates)
                End If
                dates.Add(blockDates.GetValueAsDateTime(i, 1).Date)
            Next
            Return result
        End Function
        ''' <summary>
        ''' The blocked dates (without time) of one recurrence from the start of the interval up to
        ''' the end of its last day.
        ''' </summary>
        Public Function LoadBlockDates(interval As Nortavex.DateTimeInterval, recurrenceId As Long) As HashSet(Of Date)
            Dim blockDates As Table
            Using dbs As OblaTec.BW2Browser.Database.DBScript = m_Portal.CreateDBScript()
                dbs.AddSelect("blockDates", GetQuery(interval.Start, interval.End, "Recurrence_ID", " AND " & RecurrenceColumn & " = @1"), recurrenceId)
                blockDates = dbs.Execute().GetTable("blockDates")
            End Using
            Dim dates As HashSet(Of Date) = Nothing
            If LoadBlockedDates(blockDates).TryGetValue(recurrenceId, dates) Then Return dates
            Return New HashSet(Of Date)
        End Function

        ''' <summary>
        ''' Blocks the original date of an occurrence in its recurrence, so the pattern no longer
        ''' generates it; the row belongs to the stored occurrence. Items saved in the same script
        ''' (ID 0) are named through their GUIDs. The occurrence's new start and end are not kept:
        ''' the table has no column for them.
        ''' </summary>
        Public Sub BlockDate(dbs As OblaTec.BW2Browser.Database.DBScript, originalStartDate As Date, recurrenceId As Nortavex.ObjectModel.ItemUniqueId, occurrenceId As Nortavex.ObjectModel.ItemUniqueId, startDate As Date, endDate As Date)
            Dim table As String = BlockDatesTable()
            If table Is Nothing Then Return
            Dim args As New List(Of Object) From {originalStartDate}
            Dim recurrence As String = IdOrResolver(dbs, recurrenceId, args)
            Dim occurrence As String = IdOrResolver(dbs, occurrenceId, args)
            dbs.AddSQL("INSERT INTO " & table & " (" & RecurrenceColumn & ", " & ActivityColumn & ", " & DateColumn & ") VALUES (" &
                       recurrence & ", " & occurrence & ", @1)", args.ToArray())
        End Sub

        ''' <summary>Deletes the block date that a stored occurrence (appointment) holds.</summary>
        Public Sub DeleteAppointmentBlockDate(dbs As OblaTec.BW2Browser.Database.DBScript, appointmentId As Long)
            Dim table As String = BlockDatesTable()
            If table Is Nothing Then Return
            dbs.AddSQL("DELETE FROM " & table & " WHERE " & ActivityColumn & " = @1", appointmentId)
        End Sub

        ''' <summary>Deletes the block dates of a recurrence after the day its series ends (none when it has no end).</summary>
        Public Sub DeletetBlockDatesAfterEndDate(dbs As OblaTec.BW2Browser.Database.DBScript, recurrenceId As Long)
            Dim table As String = BlockDatesTable()
            If table Is Nothing Then Return
            dbs.AddSQL("DELETE FROM " & table & " WHERE " & RecurrenceColumn & " = @1 AND EXISTS (SELECT 1 FROM terpRecurrences WHERE Recurrence_ID = " & RecurrenceColumn &
                       " AND Recurrence_NoEndDate = 0 AND CAST(" & DateColumn & " AS DATE) > CAST(Recurrence_DateEnd AS DATE))", recurrenceId)
        End Sub

        Private Function BlockDatesTable() As String
            Dim table As String = m_Portal.ConfigurationInfo.GetTableFromPrefix(TablePrefix)
            If String.IsNullOrEmpty(table) Then Return Nothing
            Return table
        End Function

        ''' <summary>A saved item's ID as the next parameter; an item saved in this script by its resolver.</summary>
        Private Shared Function IdOrResolver(dbs As OblaTec.BW2Browser.Database.DBScript, id As Nortavex.ObjectModel.ItemUniqueId, args As List(Of Object)) As String
            If id.Id <> 0 Then
                args.Add(id.Id)
                Return "@" & args.Count
            End If
            Return OblaTec.BW2Browser.BusinessObjects.ResolveID.FromGuid(dbs, id.Guid)
        End Function
    End Class
End Namespace
