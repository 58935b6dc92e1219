' Checks a work time reduction against employee work time and disposition rules before it is saved
' or deleted. Saving builds the interval from the current property values, and for updates also
' from the original ones. Creation runs the assertion and the overallocation validation, while
' updates also ask whether to continue when overallocations are reported. A LocalizableException
' becomes a yes/no question on any thread, and any answer other than yes aborts. Deletion runs
' only the work time assertion before passing on to the base class handling.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports Nortavex
Imports Nortavex.Business.ResourceDisposition
Imports OblaTec.BW2Browser.Infos

Namespace WorkCalendars
Public Class WorkCalendarWorkTimeReduction
    Inherits WorkCalendarExceptionBase

#Region "Overrides Methods"
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        ' This is the same one-of-two rule as for additional work time: exactly one of employee
        ' and calendar must be non-zero, otherwise the save is cancelled.
        If Not Cancel AndAlso Not (CLng(Properties("WorkCalendarException_Personnel_ID").Value) <> 0 Xor CLng(Properties("WorkCalendarException_WorkCalendar_ID").Value) <> 0) Then Throw New BW2CancelledException("WorkCalendarExceptionEmployeeOrCalendar", Nothing)

        If Not Cancel Then
            Dim IEmployeeWorkTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
            Dim IEmployeeDisposition As IEmployeeDisposition = EmployeeDispositionFactory.Instance
            Try
                If ID = 0 Then
                    'Validate work time reduction insertion.
                    IEmployeeWorkTime.AssertWorkTimeReductionCreate(
                        CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))

                    'Validate overallocations after work time reduction insertion.
                    IEmployeeDisposition.ValidateWorkTimeReductionCreate(
                        CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))

                    'No warning when creating work time reduction, because overallocated
                    'days are automatically converted into work time exceptions.
                Else
                    'Validate work time reduction update.
                    IEmployeeWorkTime.AssertWorkTimeReductionUpdate(
                        CType(GetOriginalAssignedDateTimeInterval(), AssignedDateTimeInterval),
                        CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))

                    'Validate overallocations after work time reduction update.
                    Dim Overallocations As IList(Of Overallocation) = IEmployeeDisposition.ValidateWorkTimeReductionUpdate(
                       CType(GetOriginalAssignedDateTimeInterval(), AssignedDateTimeInterval),
                       CType(GetAssignedDateTimeInterval(), AssignedDateTimeInterval))
                    If Overallocations IsNot Nothing AndAlso Overallocations.Count > 0 Then
                        If Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(Me, Overallocations) Then Throw New Exception("Operation cancelled")
                    End If
                End If
            Catch ex As BW2CancelledException
                ' Catch clauses are tried in order, so a cancellation is rethrown as is before the
                ' LocalizableException clause is considered.
                Throw
            Catch oEx As LocalizableException
                ' Unlike the additional work time save, the question here is asked without a
                ' UI-thread check.
                Dim msg As String = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(oEx.LocalizableMessage) & " " & GetCustomizedCaptionByKey("ContinueAnyway") & "?"
                Dim result As YesNoResult
                ExecuteAsInteractive(Of IInteractive)(Sub(i As IInteractive)
                                                          Dim AID As AskInformationInfo(Of YesNoResult) = New AskInformationInfo(Of YesNoResult)
                                                          AID.Message = msg
                                                          result = i.Ask(AID)
                                                      End Sub, Nothing)
                ' result is filled by the lambda run through ExecuteAsInteractive; any answer but
                ' Yes aborts with a plain Exception.
                If result <> YesNoResult.Yes Then Throw New Exception("Operation cancelled")
            End Try
        End If
    End Sub

    Public Shared Shadows Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        Dim IEmployeeWorkTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance

        Try
            ' The shared handler gets only the ID, so the interval is rebuilt from row 0 of the
            ' stored record.
            Dim table As Tools.Table = DeleteInfo.Portal.GetTableNoCacheUpdate("SELECT WorkCalendarException_WorkCalendar_ID, WorkCalendarException_Personnel_ID, WorkCalendarException_DateStart, WorkCalendarException_DateEnd, WorkCalendarException_Name FROM terpWorkCalendarsExceptions WHERE WorkCalendarException_ID = " & ItemID)
            Dim assignedDateTimeInterval As New AssignedDateTimeInterval(ItemID, CLng(table.GetValue(0, "WorkCalendarException_Personnel_ID")), CLng(table.GetValue(0, "WorkCalendarException_WorkCalendar_ID")), CDate(table.GetValue(0, "WorkCalendarException_DateStart")), CDate(table.GetValue(0, "WorkCalendarException_DateEnd")), CStr(table.GetValue(0, "WorkCalendarException_Name")))

            IEmployeeWorkTime.AssertWorkTimeReductionDelete(assignedDateTimeInterval)
        Catch oEx As LocalizableException
            ' Interactive sessions ask whether to delete anyway; elsewhere the violation is only
            ' logged and deletion continues.
            If DeleteInfo.Portal.Application.Interactive Then
                Dim msg As String = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(oEx.LocalizableMessage) & " " & LocalizableMessageTranslator.Translate(New LocalizableMessage("ContinueAnyway")) & "?"

                If OblaTec.BW2Browser.Application.MsgBox(OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem, msg, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.YesNo, Nothing, "") <> MessageBoxButton.Yes Then
                    Throw New BW2CancelledByUserException("User cancelled", Nothing)
                Else
                    DeleteInfo.Portal.Trace.Log(oEx, DeleteInfo)
                End If
            Else
                DeleteInfo.Portal.Trace.Log(oEx, DeleteInfo)
            End If
        End Try

        ' This line is reached whenever no cancellation was thrown, so the base deletion also runs
        ' after a logged or confirmed rule violation.
        Tools.ReflectionInfo.InvokeBaseClass()
    End Sub
#End Region 'Overrides Methods
End Class
End Namespace
