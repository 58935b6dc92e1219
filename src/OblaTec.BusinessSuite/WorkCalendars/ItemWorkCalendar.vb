' Business object that assigns a work calendar to an employee from a start date. OnBeforeSave runs
' the work-time service's create or update assertion, then an overallocation check that lets the
' user confirm warnings. OnDeleteItem does the same for deletions, using values read back from the
' database. Both paths turn localized service errors into a continue-anyway prompt on the UI
' thread and other failures into cancellation. OnCreate adds a read-only currency property.
Imports Nortavex.Business.Constants
Imports Nortavex.Business.ResourceDisposition

Namespace WorkCalendars
Public Class ItemWorkCalendar
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Runtime property preset to the base currency reported by the container's currency
        ' calculator and locked against edits.
        Dim runtimeCurrencyId As BW2Browser.BusinessObjects.BusinessProperty = Properties.Add("Runtime_Currency_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, Finance.Objects.Currency.Guid, "", 0)
        runtimeCurrencyId.Value = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.ICurrencyCalculator)(Nothing).BaseCurrency.Id
        runtimeCurrencyId.ReadOnly = True
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        ' Stops if the base class already cancelled. Checks are also skipped outside interactive
        ' sessions.
        If Cancel Then Return
        If (Not Application.Interactive) Then Return
        Dim employeeId As Int64 = 0
        ' A pending ResolveID leaves employeeId at 0, which skips validation just like an empty
        ' item.
        If TypeOf Properties("ItemWorkCalendar_Item_ID").Value IsNot BW2Browser.BusinessObjects.ResolveID Then
            employeeId = Properties("ItemWorkCalendar_Item_ID").Value
        End If

        If employeeId = 0 Then
            Return
        End If

        Dim calendarId As Int64 = Properties("ItemWorkCalendar_WorkCalendar_ID").Value
        Dim dateStart As Date = Properties("ItemWorkCalendar_DateStart").Value
        Dim empTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
        Dim empDisp As IEmployeeDisposition = EmployeeDispositionFactory.Instance

        Try
            Dim calAsg As New WorkCalendarAssignmentInfo(ID, employeeId, calendarId, dateStart)
            ' ID 0 means a new record. An existing record passes its original calendar and start
            ' date, so the service can compare the old and new assignments.
            If ID = 0 Then
                empTime.AssertWorkCalendarAssignmentCreate(calAsg)
            Else
                Dim oldCalAsg As New WorkCalendarAssignmentInfo(ID, employeeId, Properties("ItemWorkCalendar_WorkCalendar_ID").OriginalValue, Properties("ItemWorkCalendar_DateStart").OriginalValue)
                empTime.AssertWorkCalendarAssignmentUpdate(oldCalAsg, calAsg)
            End If

            ' The create validation is used for both new and changed assignments.
            Dim overalloc As Overallocation = empDisp.ValidateWorkCalendarAssignmentCreate(calAsg)
            If overalloc IsNot Nothing Then
                ' A declined warning throws a plain Exception, which the last Catch wraps as a
                ' BW2CancelledException.
                If (Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(Me, overalloc)) Then Throw New Exception("Operation cancelled")
            End If
        Catch ex As AmbiguousCalendarAssignmentException
            Throw New BW2Browser.BusinessObjects.BW2CancelledException(BW2Browser.LocalizableMessageTranslator.Translate(ex.LocalizableMessage), Nothing)
        Catch ex As Nortavex.LocalizableException
            ' Off the UI thread the localized error is swallowed and the save goes on. On it, any
            ' answer but Yes cancels.
            If (Application.OnWinFormsUIThread) Then
                Dim message As String = BW2Browser.LocalizableMessageTranslator.Translate(ex.LocalizableMessage) & " " & GetCaptionByKey("ContinueAnyway") & "?"
                Dim answer As BW2Browser.YesNoResult = Ask(Of BW2Browser.IInteractive)(BW2Browser.YesNoResult.Yes, message, "Prime", False, Nothing, Nothing)
                If (answer <> BW2Browser.YesNoResult.Yes) Then Throw New Exception("Operation cancelled")
            End If
        Catch ex As BW2Browser.BusinessObjects.BW2CancelledException
            ' Rethrown unchanged, so the general handler below does not wrap it again.
            Throw
        Catch ex As Exception
            Throw New BW2Browser.BusinessObjects.BW2CancelledException("Employee disposition validation failed: " & ex.Message, Nothing)
        End Try
    End Sub

    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As BW2Browser.DeleteInfo)
        ' Without the UI thread the delete proceeds with no checks.
        If Not DeleteInfo.Portal.Application.OnWinFormsUIThread Then Return
        Dim empTime As IEmployeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
        Dim empDisp As IEmployeeDisposition = EmployeeDispositionFactory.Instance
        Try
            ' Reads the stored employee, calendar and start date. Row 0 is taken as the record
            ' being deleted.
            Dim dateTable As BW2Browser.Tools.Table = DeleteInfo.Portal.GetTableNoCacheUpdate("SELECT ItemWorkCalendar_Item_ID, ItemWorkCalendar_WorkCalendar_ID, ItemWorkCalendar_DateStart FROM terpItemsWorkCalendars WHERE ItemWorkCalendar_ID = " & ItemID)
            Dim calAsg As New WorkCalendarAssignmentInfo(ItemID, dateTable.GetValue(0, "ItemWorkCalendar_Item_ID"), dateTable.GetValue(0, "ItemWorkCalendar_WorkCalendar_ID"), dateTable.GetValue(0, "ItemWorkCalendar_DateStart"))
            empTime.AssertWorkCalendarAssignmentDelete(calAsg)

            Dim overalloc As Overallocation = empDisp.ValidateWorkCalendarAssignmentDelete(calAsg)
            If overalloc IsNot Nothing Then
                ' Declining the overallocation warning cancels the delete as a user cancellation.
                If (Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(BOI.Portal.Application.StartItem, overalloc)) Then Throw New BW2Browser.BusinessObjects.BW2CancelledByUserException("User cancelled", Nothing)
            End If
        Catch ex As Nortavex.LocalizableException
            If (DeleteInfo.Portal.Application.OnWinFormsUIThread) Then
                Dim msg As String = BW2Browser.LocalizableMessageTranslator.Translate(ex.LocalizableMessage) & " " & DeleteInfo.Portal.Translation.GetFieldCurrentCaption("ContinueAnyway", Nothing) & "?"
                ' Any answer but Yes cancels, and Yes lets the deletion continue despite the
                ' error.
                If BW2Browser.Application.MsgBox(BW2Browser.Portal.CurrentInstance.Application.StartItem, msg, "Prime", BW2Browser.Forms.MessageBoxStyle.Information Or BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") <> BW2Browser.Forms.MessageBoxButton.yes Then Throw New BW2Browser.BusinessObjects.BW2CancelledByUserException("User cancelled", Nothing)
            End If
        End Try
    End Sub

End Class
End Namespace
