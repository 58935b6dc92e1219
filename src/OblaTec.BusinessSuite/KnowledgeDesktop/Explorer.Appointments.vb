Imports System.IO

Namespace KnowledgeDesktop
    Partial Public Class Explorer
        ''' <summary>
        ''' Opens a new appointment for each event of an iCalendar pickup file (subject, start, end,
        ''' location and description filled in), as ProcessEMailFile opens the e-mail of a mailto
        ''' file. The pickup file is deleted only after success; on failure it is logged and left.
        ''' </summary>
        Private Sub ProcessAppointmentFile(path As String)
            Try
                For Each calendar As iCal.IICalendar In iCal.iCalendar.LoadFromFile(path)
                    For Each calendarEvent As iCal.IEvent In calendar.Events
                        Dim appointment As BusinessItem = Portal.CreateItem(Nortavex.Business.Constants.Activities.Objects.Appointment.Guid, False)
                        Dim start As Date = calendarEvent.Start.Local
                        appointment.Properties("Activity_Subject").ManagedValue = calendarEvent.Summary
                        appointment.Properties("Activity_DateStart").ManagedValue = start
                        appointment.Properties("Activity_DateEnd").ManagedValue = If(calendarEvent.End Is Nothing, start, calendarEvent.End.Local)
                        appointment.Properties("Activity_Location").ManagedValue = calendarEvent.Location
                        appointment.Properties("Activity_Remarks").ManagedValue = calendarEvent.Description
                        appointment.Show()
                    Next
                Next

                DeleteMailToFileWithAttachments(New FileInfo(path), ".ical")
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub
    End Class
End Namespace
