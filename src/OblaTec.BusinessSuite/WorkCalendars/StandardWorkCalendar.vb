Imports System.Collections.Generic
Imports System.Linq
Imports Nortavex.Business

Namespace WorkCalendars
''' <summary>
''' CopyCalendar duplicates a saved calendar. It reads the calendar's day rows and holiday
''' exceptions first, then writes a new calendar together with its copied day rows in one script.
''' The new calendar gets a free "name(n)" name from GetUniqueCalendarCopyName and the same hours
''' per day. A second script then writes the holidays under the numeric ID resolved from the first
''' one. OnDeleteItem is a shared delete hook that refuses to delete one calendar, identified by its
''' item GUID.
''' </summary>
Public Class StandardWorkCalendar
    Inherits BusinessSuiteBase

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Overridable Sub CopyCalendar()
        ' A zero ID (unsaved calendar) copies nothing.
        If ID Then
            Dim calendarId As Int64 = 0
            ' Index 0 holds the day-row query and index 1 the holiday query; later code reads
            ' tables(0) as day rows and tables(1) as holidays, so the two must stay in this order.
            Dim sqls(1) As String
            ' The row ID and calendar link are not selected; CopyCalendarDetails replaces the link
            ' with a reference to the new calendar.
            sqls(0) = "SELECT [WorkCalendarDetail_Start1]
      ,[WorkCalendarDetail_End1]
      ,[WorkCalendarDetail_Start2]
      ,[WorkCalendarDetail_End2]
      ,[WorkCalendarDetail_DayOfWeek]
      ,[WorkCalendarDetail_Hours]
FROM terpWorkCalendarsDetails 
    WHERE WorkCalendarDetail_WorkCalendar_ID = " & ID
            ' Only exceptions whose BOID is the holiday object are copied, and their ten caption
            ' columns come from terpCaptions joined on the exception's own ID. Exceptions of any
            ' other object type stay with the source calendar.
            sqls(1) = "SELECT [WorkCalendarException_DateStart]
      ,[WorkCalendarException_Name]
      ,[WorkCalendarException_NeedsCompensation]
      ,[Caption_Caption01]
      ,[Caption_Caption02]
      ,[Caption_Caption03]
      ,[Caption_Caption04]
      ,[Caption_Caption05]
      ,[Caption_Caption06]
      ,[Caption_Caption07]
      ,[Caption_Caption08]
      ,[Caption_Caption09]
      ,[Caption_Caption10]
FROM terpWorkCalendarsExceptions 
INNER JOIN terpCaptions ON Caption_ID = WorkCalendarException_ID
    WHERE WorkCalendarException_WorkCalendar_ID = " & ID & " AND WorkCalendarException_BOID = " & Nortavex.Business.Constants.Organization.Objects.Holiday.Id
            ' Both source tables are read before anything is written, so the copy reflects the
            ' calendar as it stood before the copy began.
            Dim tables() As BW2Browser.Tools.Table = GetTables(sqls)


            Using dbs As BW2Browser.Database.DBScript = Portal.CreateDBScript()
                ' The new calendar and its day rows are queued inside one begun transaction and
                ' written by the single Execute below.
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                ' Only the name and hours per day are carried over to the new calendar header; its
                ' other fields keep the values a new item gets.
                Dim newCalendar As BW2Browser.BusinessObjects.BusinessItem = CreateItem(Nortavex.Business.Constants.Organization.Objects.WorkCalendar.Guid, False)
                newCalendar.Properties("WorkCalendar_Name").Value = GetUniqueCalendarCopyName(Properties("WorkCalendar_Name").ValueAsString)
                newCalendar.Properties("WorkCalendar_HoursPerDay").Value = CDec(Properties("WorkCalendar_HoursPerDay").Value)
                newCalendar.SaveAndCloseToDBScript(dbs, False)
                ' The GUID is taken before Execute because it is the key GetResolvedID uses to
                ' find the new row's ID.
                Dim guid As String = newCalendar.GUID
                ' Day rows are linked through a ResolveID because the new calendar has no database
                ' ID until this script executes.
                CopyCalendarDetails(dbs, tables(0), New BW2Browser.BusinessObjects.ResolveID(newCalendar.UniqueId))

                Dim resultSet As BW2Browser.Database.ResultSet = dbs.Execute()
                ' The new calendar's numeric ID is read back by its GUID. Holidays need that real
                ' ID.
                calendarId = dbs.GetResolvedID(resultSet, guid)

            End Using

            ' Holidays are written only when an ID came back.
            If calendarId Then

                ' This second script runs after the first has executed, so the holidays are
                ' written separately from the calendar and its day rows.
                Using dbs As BW2Browser.Database.DBScript = Portal.CreateDBScript()

                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    CopyHolidays(dbs, tables(1), calendarId)
                    dbs.Execute()
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each source row becomes a new day item with the same spans, weekday and hours. Hours is
    ''' copied as stored, not recomputed here.
    ''' </summary>
    Private Sub CopyCalendarDetails(dbs As BW2Browser.Database.DBScript, tb As BW2Browser.Tools.Table, calendarId As BW2Browser.BusinessObjects.ResolveID)
        For index As Int32 = 0 To tb.RowCount - 1
            Dim calendarDetail As BW2Browser.BusinessObjects.BusinessItem = CreateItem(Nortavex.Business.Constants.Organization.Objects.WorkCalendarDay.Guid, False)
            calendarDetail.Properties("WorkCalendarDetail_WorkCalendar_ID").Value = calendarId
            calendarDetail.Properties("WorkCalendarDetail_Start1").Value = tb.GetValue(index, "WorkCalendarDetail_Start1")
            calendarDetail.Properties("WorkCalendarDetail_End1").Value = tb.GetValue(index, "WorkCalendarDetail_End1")
            calendarDetail.Properties("WorkCalendarDetail_Start2").Value = tb.GetValue(index, "WorkCalendarDetail_Start2")
            calendarDetail.Properties("WorkCalendarDetail_End2").Value = tb.GetValue(index, "WorkCalendarDetail_End2")
            ' The weekday is read as an integer so the new item gets a numeric list value.
            calendarDetail.Properties("WorkCalendarDetail_DayOfWeek").Value = tb.GetValueAsInt64(index, "WorkCalendarDetail_DayOfWeek")
            calendarDetail.Properties("WorkCalendarDetail_Hours").Value = tb.GetValue(index, "WorkCalendarDetail_Hours")
            calendarDetail.SaveAndCloseToDBScript(dbs, False)
        Next
    End Sub

    ''' <summary>
    ''' Unlike day rows, holidays are linked by the real numeric calendar ID, and their fields are
    ''' read with typed getters.
    ''' </summary>
    Private Sub CopyHolidays(dbs As BW2Browser.Database.DBScript, tb As BW2Browser.Tools.Table, calendarId As Int64)
        For index As Int32 = 0 To tb.RowCount - 1
            Dim holiday As BW2Browser.BusinessObjects.BusinessItem = CreateItem(Nortavex.Business.Constants.Organization.Objects.Holiday.Guid, False)
            holiday.Properties("WorkCalendarException_WorkCalendar_ID").Value = calendarId
            holiday.Properties("WorkCalendarException_DateStart").Value = tb.GetValueAsDateTime(index, "WorkCalendarException_DateStart")
            holiday.Properties("WorkCalendarException_Name").Value = tb.GetValueAsString(index, "WorkCalendarException_Name")
            holiday.Properties("WorkCalendarException_NeedsCompensation").Value = tb.GetValueAsBoolean(index, "WorkCalendarException_NeedsCompensation")
            ' Caption columns are numbered 01 to 10, for example 3 gives "Caption_Caption03".
            For captionIndex As Int32 = 1 To 10
                Dim s As String = "Caption_Caption" & Format(captionIndex, "00")
                holiday.Properties(s).Value = tb.GetValueAsString(index, s)
            Next
            holiday.SaveAndCloseToDBScript(dbs, False)
        Next
    End Sub


    ''' <summary>
    ''' Uses the smallest n from 1 upward whose "name(n)" is not taken, comparing names exactly. For
    ''' example, "Main" with "Main(1)" already present gives "Main(2)".
    ''' </summary>
    Private Function GetUniqueCalendarCopyName(oldName As String) As String

        ' The names are loaded once, so every candidate in the loop is checked against the same
        ' list.
        Dim existingCalendarNames As IEnumerable(Of String) = GetExistingCalendarNames()
        Dim increment As Int32 = 1
        ' The loop ends because the list is finite: at most one more try than the number of
        ' existing names.
        While existingCalendarNames.Contains(FormatCalendarCopyName(oldName, increment))
            increment += 1
        End While
        Return FormatCalendarCopyName(oldName, increment)
    End Function

    ''' <summary>
    ''' No space is inserted: "Main" and 1 give "Main(1)".
    ''' </summary>
    Private Function FormatCalendarCopyName(name As String, increment As Int32) As String
        Return name & "(" & increment & ")"
    End Function


    Private Function GetExistingCalendarNames() As IEnumerable(Of String)
        Dim sql As String = "SELECT WorkCalendar_Name FROM terpWorkCalendars"
        Dim tb As BW2Browser.Tools.Table = Portal.GetTableNoCacheUpdate(sql)
        ' This collects the name of every calendar in the table, not just those that start with
        ' the copied name.
        Dim names As New List(Of String)(tb.RowCount - 1)
        For i As Int32 = 0 To tb.RowCount - 1
            names.Add(tb.GetValueAsString(i, "WorkCalendar_Name"))
        Next
        Return names
    End Function

    ''' <summary>
    ''' Throwing aborts the delete, and only the calendar whose item GUID equals this literal is
    ''' protected.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As BW2Browser.DeleteInfo)

        ' The item GUID is read as text through the portal cache and compared with plain string
        ' equality.
        If DeleteInfo.Portal.Cache.GetItemText(ItemID, "[{Item_Guid}]") = "c65b654e-0a1a-4003-be69-a313c9fcf2ac" Then
            Throw New Exception("The default calendar cannot be deleted")

        End If

    End Sub

End Class
End Namespace
