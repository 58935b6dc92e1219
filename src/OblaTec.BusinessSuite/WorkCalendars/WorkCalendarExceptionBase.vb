' Shared base for work calendar exceptions. It keeps start, end and hours consistent while the
' user edits, and it supplies the interval objects that the derived classes validate. Records
' carrying an Activity_ID work on the Activity_DateStart/Activity_DateEnd pair and reset the visum
' status to Requested on each date change. Other records work on the WorkCalendarException_ dates
' and keep employee and calendar mutually exclusive. Validation clamps hours and corrects end
' dates before they are stored, and OnBeforeSave rejects an activity that ends before it starts.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports Nortavex.Business.ResourceDisposition
Imports OblaTec.BW2Browser.Infos

Namespace WorkCalendars
Public Class WorkCalendarExceptionBase
    Inherits BusinessSuiteBase

#Region "Overrides"
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' A new exception created beneath a StandardWorkCalendar is tied to that calendar.
        If ID = 0 AndAlso TypeOf Parent Is StandardWorkCalendar Then
            Properties("WorkCalendarException_WorkCalendar_ID").Value = Parent.ID
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If Not SuppressPropertyChanged Then
            ' The flag stops the assignments below from re-entering this handler when they raise
            ' their own change events; Finally clears it even if a conversion throws.
            SuppressPropertyChanged = True
            Try
                If Properties.Exists("Activity_ID") Then
                    If sender.Name = "Activity_DateStart" Then
                        If sender.IsEmpty Then
                            Properties("Activity_DateEnd").Value = Nothing
                            Properties("WorkCalendarException_Hours").Value = 0
                        Else
                            ' End follows start plus hours: start 08:00 with 4 hours gives end
                            ' 12:00.
                            Properties("Activity_DateEnd").Value = CDate(Properties("Activity_DateStart").Value).AddHours(CDec(Properties("WorkCalendarException_Hours").Value))
                        End If
                        Properties("WorkCalendarException_Visum_Status_Dimension_ID").Value = WorkCalendarExceptionStatus.ID.Requested
                    ElseIf sender.Name = "Activity_DateEnd" Then
                        If sender.IsEmpty OrElse Properties("Activity_DateStart").IsEmpty Then
                            Properties("WorkCalendarException_Hours").Value = 0
                        Else
                            ' Hours follow the span: start 08:00 and end 17:30 give 9.5.
                            Properties("WorkCalendarException_Hours").Value = CDate(Properties("Activity_DateEnd").Value).Subtract(CDate(Properties("Activity_DateStart").Value)).TotalHours
                        End If
                        Properties("WorkCalendarException_Visum_Status_Dimension_ID").Value = WorkCalendarExceptionStatus.ID.Requested
                    End If
                Else
                    If sender.Name = "WorkCalendarException_DateStart" Then
                        If sender.IsEmpty Then
                            Properties("WorkCalendarException_DateEnd").Value = Nothing
                            Properties("WorkCalendarException_Hours").Value = 0
                        Else 'Changed date start ----------------------------
                            Properties("WorkCalendarException_DateEnd").Value = _
                             CDate(Properties("WorkCalendarException_DateStart").Value).AddHours(CDec(Properties("WorkCalendarException_Hours").Value))
                        End If
                    ElseIf sender.Name = "WorkCalendarException_DateEnd" Then
                        If sender.IsEmpty OrElse Properties("WorkCalendarException_DateStart").IsEmpty Then
                            Properties("WorkCalendarException_Hours").Value = 0
                        Else
                            Properties("WorkCalendarException_Hours").Value = _
                             CDate(Properties("WorkCalendarException_DateEnd").Value).Subtract(CDate(Properties("WorkCalendarException_DateStart").Value)).TotalHours
                        End If
                    ElseIf sender.Name = "WorkCalendarException_Hours" Then
                        If Not Properties("WorkCalendarException_DateStart").IsEmpty Then
                            Properties("WorkCalendarException_DateEnd").Value = _
                             CDate(Properties("WorkCalendarException_DateStart").Value).AddHours(CDec(sender.Value))
                        End If
                    ElseIf sender.Name = "WorkCalendarException_Personnel_ID" Then
                        ' Setting one owner clears the other, which supports the one-of-two rule
                        ' checked in the derived classes' OnBeforeSave.
                        Properties("WorkCalendarException_WorkCalendar_ID").Value = Nothing
                    ElseIf sender.Name = "WorkCalendarException_WorkCalendar_ID" Then
                        Properties("WorkCalendarException_Personnel_ID").Value = Nothing
                    End If
                End If
            Finally
                SuppressPropertyChanged = False
            End Try
        End If
    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)
        Select Case sender.Name
            Case "WorkCalendarException_Hours"
                ' With MustWork set, hours are clamped from 0 up to the rest of the start day:
                ' start 20:00 and 6 requested give min(max(6, 0), 4) = 4, so the end never passes
                ' midnight.
                If Not cancel AndAlso CBool(Properties("WorkCalendarException_MustWork").Value) Then
                    If Properties("WorkCalendarException_DateStart").IsEmpty Then
                        NewValue = 0
                    Else
                        Dim DateStart As Date = CDate(Properties("WorkCalendarException_DateStart").Value)
                        NewValue = CDec(Math.Min(Math.Max(CDec(NewValue), 0), 24 - DateStart.TimeOfDay.TotalHours))
                    End If
                End If
            Case "Activity_DateEnd"
                ' Only an end before the start is handled here, and not while SuppressSubRequests
                ' is set.
                If Not SuppressSubRequests AndAlso IsDate(NewValue) AndAlso IsDate(Properties("Activity_DateStart").Value) AndAlso CDate(NewValue) < CDate(Properties("Activity_DateStart").Value) Then
                    If CDate(NewValue).Date < CDate(Properties("Activity_DateStart").Value).Date Then
                        ' show message
                        Try
                            ' Any failure to show the balloon is ignored so that the cancel below
                            ' still applies.
                            sender.FindControl.BalloonBox(GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"), "", "msgbox2", Nothing, Nothing)
                        Catch
                        End Try
                        cancel = True
                    Else
                        ' For the same day with an earlier time, the end is moved to the start's
                        ' time on that day, so start 10:00 and end 09:00 on one day become 10:00.
                        NewValue = CDate(NewValue).Date.AddSeconds(CDate(Properties("Activity_DateStart").Value).TimeOfDay.TotalSeconds)
                    End If
                End If
        End Select
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        If Not Cancel Then
            If Properties.Exists("Activity_DateStart") Then
                ' For activity records, an end before the start aborts the save with a plain
                ' Exception.
                Dim beginDate As Date = CDate(Properties("Activity_DateStart").Value)
                Dim EndDate As Date = CDate(Properties("Activity_DateEnd").Value)
                If EndDate < beginDate Then
                    Throw New Exception("Operation cancelled")
                End If
            End If
        End If
    End Sub
#End Region 'Overrides

#Region "Helpers"
    Protected Function GetAssignedDateTimeInterval() As Object
        ' Current values form the edited interval; the derived classes cast the Object result back
        ' to AssignedDateTimeInterval.
        Return New AssignedDateTimeInterval(ID, CLng(Properties("WorkCalendarException_Personnel_ID").Value), CLng(Properties("WorkCalendarException_WorkCalendar_ID").Value), CDate(Properties("WorkCalendarException_DateStart").Value), CDate(Properties("WorkCalendarException_DateEnd").Value), CStr(Properties("WorkCalendarException_Name").Value))
    End Function

    Protected Function GetOriginalAssignedDateTimeInterval() As Object
        ' OriginalValue gives the state before editing, which the update assertions compare with
        ' the current interval.
        Return New AssignedDateTimeInterval(ID, CLng(Properties("WorkCalendarException_Personnel_ID").OriginalValue), CLng(Properties("WorkCalendarException_WorkCalendar_ID").OriginalValue), CDate(Properties("WorkCalendarException_DateStart").OriginalValue), CDate(Properties("WorkCalendarException_DateEnd").OriginalValue), CStr(Properties("WorkCalendarException_Name").OriginalValue))
    End Function
#End Region 'Helpers
End Class
End Namespace
