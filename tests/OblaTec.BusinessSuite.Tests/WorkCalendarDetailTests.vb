Imports System.Reflection
Imports OblaTec.BusinessSuite.WorkCalendars.Details
Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' A weekday row of a standard work calendar as its save computes the hours of its time spans.
''' </summary>
Public Class WorkCalendarDetailTests

    <Fact>
    Public Sub HoursComeFromTheTimesOfDayWhenTheEndWasEditedOnALaterDay()
        LoggedInPortal.Begin()
        ' Start stored on Monday, end edited on Wednesday (a time edit lands on the day it is made).
        Dim row = LoggedInPortal.OpenedItem(GetType(StandardWorkCalendarDetail), 1200, 60,
            "WorkCalendarDetail_Start1", New Date(2026, 12, 14, 8, 0, 0), "WorkCalendarDetail_End1", New Date(2026, 12, 16, 12, 0, 0),
            "WorkCalendarDetail_Start2", Nothing, "WorkCalendarDetail_End2", Nothing, "WorkCalendarDetail_Hours", 0D,
            "WorkCalendarDetail_WorkCalendar_ID", New ResolveID(Guid.NewGuid().ToString()))
        GetType(StandardWorkCalendarDetail).GetMethod("OnBeforeSave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row, {False})
        ' 08:00-12:00 is 4 hours, not the 52 hours between the two dates.
        Assert.Equal(4D, CDec(row.Properties("WorkCalendarDetail_Hours").Value))
    End Sub
End Class
