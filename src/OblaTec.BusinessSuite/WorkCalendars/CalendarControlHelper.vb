' Fills a calendar control with the signed-in user's work times and holidays for a date range, and
' marks today. Any work range that begins earlier in the day than the control's visible start
' pulls that start earlier.
Imports Nortavex.Business.ResourceDisposition
Imports Nortavex.Controls.Calendar

Namespace WorkCalendars
Public Class CalendarControlHelper

    ''' <summary>
    ''' Clears existing ranges first, so calling again for a new range does not stack markers.
    ''' </summary>
    Public Shared Sub AddWorkingTimesAndHolidays(p As BW2Browser.Portal, c As CalendarControl, StartDate As DateTime, EndDate As DateTime, workTimeColor As Color)
        c.ClearTimeRange()
        Dim calendarInfo As IEmployeeCalendarInfo = EmployeeDispositionFactory.WorkTimeInstance.GetEmployeeCalendar(p.User.ID, StartDate, EndDate)
        If calendarInfo IsNot Nothing Then
            Dim workTimeIntervals As List(Of Nortavex.DateTimeInterval) = calendarInfo.GetWorkTimes(StartDate, EndDate)
            Dim holidayIntervals As List(Of NamedDateTimeInterval) = calendarInfo.GetHolidays(StartDate, EndDate)
            Dim minVisibleTime As DateTime = StartDate.Date.AddHours(c.VisibleAreaStartTime)
            Dim changeVisibleTime As Boolean = False
            For Each ival As Nortavex.DateTimeInterval In workTimeIntervals
                c.AddTimeRange(ival.Start, ival.End, workTimeColor, "", CalendarTimeRange.TimesType.WorkTime)
                ' Only time of day is compared, so with VisibleAreaStartTime 8 a range starting
                ' 06:30 on any day moves the view.
                If ival.Start.TimeOfDay < minVisibleTime.TimeOfDay Then
                    minVisibleTime = ival.Start
                    changeVisibleTime = True
                End If
            Next
            Dim holidayColor As Color = Color.FromArgb(50, Color.Red)
            For Each holiday In holidayIntervals
                c.AddTimeRange(holiday.Start, holiday.End, holidayColor, holiday.Name, CalendarTimeRange.TimesType.Holiday)
            Next

            If changeVisibleTime Then
                ' Hour acts as a Boolean here. A nonzero hour leaves one hour of margin above it,
                ' so 06:30 gives 5, while hour 0 stays 0 instead of going negative.
                If minVisibleTime.Hour Then
                    c.VisibleAreaStartTime = minVisibleTime.Hour - 1
                Else
                    c.VisibleAreaStartTime = minVisibleTime.Hour
                End If
            End If

        End If
        ' Sits outside the null check, so the today marker appears even when the user has no
        ' calendar.
        c.AddTimeRange(Today, Today, Color.FromArgb(50, Color.Green), p.Translation.GetFieldCurrentCaption("today", Nothing), CalendarTimeRange.TimesType.Current)
    End Sub
End Class
End Namespace
