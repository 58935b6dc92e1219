' Business object for one weekday row of a standard work calendar, holding up to two time
' intervals. OnCreate fixes the weekday choices and OnPropertyChanged gives bare times a date.
' OnBeforeSave validates the intervals and derives the day's hours. It then checks weekday
' uniqueness and asks the work-time service whether the calendar change is allowed. Failures from
' the service are raised as BW2CancelledException.
Imports Nortavex
Imports Nortavex.Business.ResourceDisposition

Namespace WorkCalendars.Details
Public Class StandardWorkCalendarDetail
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        With Properties("WorkCalendarDetail_DayOfWeek")
            ' Weekday values are limited to 1 through 7, each captioned by the translation key
            ' daynumber_ plus the number.
            Dim li As New BW2Browser.Tools.ListItems(True)
            For i As Int64 = 1 To 7
                li.Add(i, "daynumber_" & CStr(i))
            Next
            .ListItems = li
            .ListStrict = True
        End With
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name
            Case "WorkCalendarDetail_Start1", "WorkCalendarDetail_End1", "WorkCalendarDetail_Start2", "WorkCalendarDetail_End2"
                Dim d As Date = sender.ValueAsDateTime
                ' A time entered without a date has the default date part. It is moved onto
                ' today's date, keeping hour, minute and second.
                If d.Date = CDate(Nothing) Then
                    sender.Value = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, d.Hour, d.Minute, d.Second)
                End If
        End Select
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
        ' The first interval is mandatory. The second is optional, but its start and end must be
        ' both set or both empty.
        If Not IsDate(Properties("WorkCalendarDetail_Start1").Value) OrElse Not IsDate(Properties("WorkCalendarDetail_End1").Value) Then
            Throw New Exception("Operation cancelled")
        End If
        If IsDate(Properties("WorkCalendarDetail_Start2").Value) <> IsDate(Properties("WorkCalendarDetail_End2").Value) Then
            Throw New Exception("Operation cancelled")
        End If
        Dim start1 As Date = Properties("WorkCalendarDetail_Start1").Value
        Dim end1 As Date = Properties("WorkCalendarDetail_End1").Value
        Dim start2 As Date = Properties("WorkCalendarDetail_Start2").Value
        Dim end2 As Date = Properties("WorkCalendarDetail_End2").Value
        ' Intervals cannot cross midnight: 22:00-06:00 is rejected because the start's time of day
        ' is later than the end's.
        If start1.TimeOfDay > end1.TimeOfDay OrElse start2.TimeOfDay > end2.TimeOfDay Then
            Throw New Exception("Operation cancelled")
        End If
        ' Hours come from the time-of-day difference, for example 08:00-12:00 plus 13:00-17:30
        ' gives 4 + 4.5 = 8.5.
        Dim hs1 As Decimal = end1.TimeOfDay.Subtract(start1.TimeOfDay).TotalHours()
        If IsDate(Properties("WorkCalendarDetail_Start2").Value) Then

            Properties("WorkCalendarDetail_Hours").Value = hs1 + CDec(end2.TimeOfDay.Subtract(start2.TimeOfDay).TotalHours())
        Else
            Properties("WorkCalendarDetail_Hours").Value = hs1
        End If
        ' cancel is not set in this method, so this only reflects the value the caller passed in.
        If Not cancel Then
            ' Checks run only once the calendar reference is a real ID rather than a pending
            ' ResolveID.
            If TypeOf Properties("WorkCalendarDetail_WorkCalendar_ID").Value IsNot BW2Browser.BusinessObjects.ResolveID Then
                ' Runs before the Try, so a duplicate-weekday LocalizableException leaves this
                ' method without being turned into BW2CancelledException.
                AssertDayOfWeekIsAllowedOnCalendar()
                Dim empWorkTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance

                Try
                    Dim weekday As Int32 = Properties("WorkCalendarDetail_DayOfWeek").Value
                    ' Maps 7 to 0 and leaves 1 through 6 unchanged before the value goes to the
                    ' service.
                    weekday = weekday Mod 7
                    empWorkTime.AssertWorkCalendarChangeAllowed(Properties("WorkCalendarDetail_WorkCalendar_ID").Value, weekday, New TimeInterval() {
                       New TimeInterval(start1.TimeOfDay, end1.TimeOfDay),
                           New TimeInterval(start2.TimeOfDay, end2.TimeOfDay)
                   })
                Catch ex As LocalizableException
                    ' Service rejections carrying a localized message are shown translated. Any
                    ' other failure is prefixed with a generic validation text.
                    Throw New BW2Browser.BusinessObjects.BW2CancelledException(BW2Browser.LocalizableMessageTranslator.Translate(ex.LocalizableMessage), Nothing)
                Catch ex As Exception
                    Throw New BW2Browser.BusinessObjects.BW2CancelledException("Employee disposition validation failed: " & ex.Message, Nothing)
                End Try
            End If
        End If
    End Sub

    Private Sub AssertDayOfWeekIsAllowedOnCalendar()
        Dim assertedDublicate As Int32 = Portal.GetSQLValue(GetAssertDayOfWeekIsAllowedOnCalendarQuery())
        ' The query yields 1 when another detail row of the same calendar already uses this
        ' weekday.
        If assertedDublicate = 1 Then
            Throw New Nortavex.LocalizableException("WeekdayDuplicate", "Day of week can not be added more than once")
        End If
    End Sub

    Private Function GetAssertDayOfWeekIsAllowedOnCalendarQuery() As String
        Dim weekday As Int32 = Properties("WorkCalendarDetail_DayOfWeek").ValueAsInt32()
        Dim calendarId As Int64 = Properties("WorkCalendarDetail_WorkCalendar_ID").ValueAsInt64()

        ' Excludes the row's own ID, so re-saving an existing row does not count it as its own
        ' duplicate.
        Return "SELECT TOP 1 1 FROM terpWorkCalendarsDetails 
            WHERE WorkCalendarDetail_WorkCalendar_ID = " & calendarId & " AND WorkCalendarDetail_DayOfWeek = " & weekday & " AND WorkCalendarDetail_ID <> " & ID
    End Function


End Class
End Namespace
