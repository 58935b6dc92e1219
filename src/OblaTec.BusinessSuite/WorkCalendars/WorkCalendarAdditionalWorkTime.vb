' Checks an additional work time entry against employee work time and disposition rules before it
' is saved or deleted. Before saving, the entry becomes an AssignedDateTimeInterval and goes to
' the work time assertions. On update it also goes to the overallocation check, which compares the
' stored values with the edited ones. A rule failure raised as LocalizableException becomes a
' yes/no question, and any answer other than yes aborts. Deletion rebuilds the interval from the
' database row by ID, runs similar checks and then hands on to the base class handling.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports Nortavex
Imports Nortavex.Business.ResourceDisposition
Imports OblaTec.BW2Browser.Infos

Namespace WorkCalendars
Public Class WorkCalendarAdditionalWorkTime
    Inherits WorkCalendarExceptionBase

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        ' Exactly one of employee and calendar must be set: Personnel 5 with Calendar 0 gives True
        ' Xor False, so nothing is thrown; both 0 or both non-zero make the Xor False and the save
        ' is cancelled.
        If Not Cancel AndAlso Not (CLng(Properties("WorkCalendarException_Personnel_ID").Value) <> 0 Xor CLng(Properties("WorkCalendarException_WorkCalendar_ID").Value) <> 0) Then Throw New BW2CancelledException("WorkCalendarExceptionEmployeeOrCalendar", Nothing)

        If Not Cancel Then
            Dim IEmployeeWorkTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
            Dim IEmployeeDisposition As IEmployeeDisposition = EmployeeDispositionFactory.Instance
            Try
                ' ID 0 marks an entry not yet stored, so only the creation assertion applies;
                ' stored entries compare the original property values with the current ones.
                If ID = 0 Then
                    IEmployeeWorkTime.AssertAdditionalWorkTimeCreate(CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))
                Else
                    IEmployeeWorkTime.AssertAdditionalWorkTimeUpdate(
                        CType(GetOriginalAssignedDateTimeInterval(), AssignedDateTimeInterval),
                        CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))
                    Dim Overallocations As IList(Of Overallocation) = IEmployeeDisposition.ValidateAdditionalWorkTimeUpdate(
                       CType(GetOriginalAssignedDateTimeInterval(), AssignedDateTimeInterval),
                       CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))
                    If Overallocations IsNot Nothing AndAlso Overallocations.Count > 0 Then
                        ' A declined warning throws a plain Exception, which neither Catch clause
                        ' below handles, so it leaves OnBeforeSave and stops the save.
                        If Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(Me, Overallocations) Then Throw New Exception("Operation cancelled")
                    End If
                End If
            Catch ex As BW2CancelledException
                Throw ex
            Catch oEx As LocalizableException
                ' The question is only asked on the WinForms UI thread; elsewhere the caught rule
                ' violation is dropped and the save goes on.
                If Portal.Application.OnWinFormsUIThread Then
                    Dim msg As String = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(oEx.LocalizableMessage) & " " & GetCustomizedCaptionByKey("ContinueAnyway") & "?"
                    Dim result As YesNoResult
                    ExecuteAsInteractive(Of IInteractive)(Sub(i As IInteractive)
                                                              Dim AID As AskInformationInfo(Of YesNoResult) = New AskInformationInfo(Of YesNoResult)
                                                              AID.Message = msg
                                                              result = i.Ask(AID)
                                                          End Sub, Nothing)
                    ' result is set inside the lambda passed to ExecuteAsInteractive and read once
                    ' that call returns; anything but Yes aborts the save.
                    If result <> YesNoResult.Yes Then Throw New Exception("Operation cancelled")
                End If
            End Try
        End If

    End Sub


    Public Shared Shadows Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        ' Off the WinForms UI thread all checks are skipped and deletion goes straight to the base
        ' handling.
        If DeleteInfo.Portal.Application.OnWinFormsUIThread Then
            Dim IEmployeeWorkTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
            Dim IEmployeeDisposition As IEmployeeDisposition = EmployeeDispositionFactory.Instance
            Try
                ' Only the ID reaches this shared handler, so the interval is rebuilt from row 0
                ' of the stored record.
                Dim table As Tools.Table = DeleteInfo.Portal.GetTableNoCacheUpdate("SELECT WorkCalendarException_WorkCalendar_ID, WorkCalendarException_Personnel_ID, WorkCalendarException_DateStart, WorkCalendarException_DateEnd, WorkCalendarException_Name FROM terpWorkCalendarsExceptions WHERE WorkCalendarException_ID = " & ItemID)
                Dim assignedDateTimeInterval As New AssignedDateTimeInterval(ItemID, CLng(table.GetValue(0, "WorkCalendarException_Personnel_ID")), CLng(table.GetValue(0, "WorkCalendarException_WorkCalendar_ID")), CDate(table.GetValue(0, "WorkCalendarException_DateStart")), CDate(table.GetValue(0, "WorkCalendarException_DateEnd")), CStr(table.GetValue(0, "WorkCalendarException_Name")))

                IEmployeeWorkTime.AssertAdditionalWorkTimeDelete(assignedDateTimeInterval)
                Dim overallocations = IEmployeeDisposition.ValidateAdditionalWorkTimeDelete(assignedDateTimeInterval)
                If overallocations IsNot Nothing AndAlso overallocations.Count > 0 Then
                    If Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(BOI.Portal.Application.StartItem, overallocations) Then Throw New BW2CancelledByUserException("User cancelled", Nothing)
                End If
            Catch ex As LocalizableException
                Dim message = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(ex.LocalizableMessage) & " " & LocalizableMessageTranslator.Translate(New LocalizableMessage("ContinueAnyway")) & "?"
                ' Yes logs the rule violation and lets the deletion continue; No cancels it as a
                ' user cancellation.
                If OblaTec.BW2Browser.Application.MsgBox(OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem, message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.YesNo, Nothing, "") = MessageBoxButton.Yes Then
                    DeleteInfo.Portal.Trace.Log(ex, DeleteInfo)
                    DeleteInfo.Portal.Trace.Log(ex, DeleteInfo)
                Else
                    Throw New BW2CancelledByUserException("User cancelled", Nothing)
                End If
            End Try
        End If
        Tools.ReflectionInfo.InvokeBaseClass()
    End Sub
End Class
End Namespace
