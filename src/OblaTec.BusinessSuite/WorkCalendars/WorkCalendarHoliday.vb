Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.ResourceDisposition

Namespace WorkCalendars
	''' <summary>
	''' Handles a holiday in a work calendar. Before an interactive save, it asks the employee
	''' work-time service whether creating or moving the holiday is allowed, and it asks the
	''' disposition service for overallocations. Before a delete on the UI thread, it asserts that
	''' the holiday may be removed. A LocalizableException from these checks becomes a
	''' continue-anyway question. The CopyObject action copies the selected holidays into another
	''' calendar inside one database script transaction.
	''' </summary>
	Public Class WorkCalendarHoliday
		Inherits BusinessSuite.WorkCalendars.WorkCalendarExceptionBase

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)

			' The checks run only when the base class has not cancelled and the application is
			' interactive; other saves skip them entirely.
			If Not Cancel AndAlso Application.Interactive Then
				Try
					Dim employeeWorkCalendar = EmployeeDispositionFactory.Instance
					Dim employeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
					Dim workCalendarNew As Long = CLng(Properties("WorkCalendarException_WorkCalendar_ID").Value)
					Dim dateStartNew As Date = CDate(Properties("WorkCalendarException_DateStart").Value)
					' The original values let the update check compare the old and new calendar
					' and start date.
					Dim workCalendarOld As Long = CLng(Properties("WorkCalendarException_WorkCalendar_ID").OriginalValue)
					Dim dateStartOld As Date = CDate(Properties("WorkCalendarException_DateStart").OriginalValue)
					' ID 0 marks a new item, so only the create check applies.
					If ID = 0 Then
						employeeWorkTime.AssertHolidayCreate(workCalendarNew, dateStartNew)
					Else
						employeeWorkTime.AssertHolidayUpdate(workCalendarOld, workCalendarNew, dateStartOld, dateStartNew)
					End If

					Dim overallocations = employeeWorkCalendar.ValidateHoliday(workCalendarOld, workCalendarNew, dateStartOld, dateStartNew)
					' A plain Exception is not caught by the handlers below, so declining the
					' overallocation warning aborts the save.
					If Not overallocations Is Nothing AndAlso overallocations.Count > 0 AndAlso Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(Me, overallocations) Then Throw New Exception("Operation cancelled")
				Catch ex As BW2CancelledException
					' A cancellation is rethrown as is, so it is never turned into a continue
					' question.
					Throw
				Catch ex As Nortavex.LocalizableException
					' The question text is the translated error, then the translated
					' ContinueAnyway text, then a question mark.
					Dim msg = LocalizableMessageTranslator.Translate(ex.LocalizableMessage) & " " & LocalizableMessageTranslator.Translate(New Nortavex.LocalizableMessage("ContinueAnyway")) & "?"
					Dim answer As YesNoResult
					ExecuteAsInteractive(Of IInteractive)(Sub(i) answer = i.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = msg}), Nothing)
					' Any answer other than Yes aborts the save. On Yes, the error is only logged
					' and saving proceeds.
					If answer <> YesNoResult.Yes Then Throw New Exception("Operation cancelled")
					Portal.Trace.Log(ex, Me)
				End Try
			End If
		End Sub

		Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
			' The delete check runs only on the WinForms UI thread; on other threads deletion goes
			' straight on.
			If DeleteInfo.Portal.Application.OnWinFormsUIThread Then
				Dim employeeWorkTime = EmployeeDispositionFactory.WorkTimeInstance
				Try
					' Reads the calendar and start date of the row being deleted from the
					' database, taking row 0.
					Dim table = DeleteInfo.Portal.GetTableNoCacheUpdate($"SELECT WorkCalendarException_WorkCalendar_ID, WorkCalendarException_DateStart FROM terpWorkCalendarsExceptions WHERE WorkCalendarException_ID = {ItemID}")
					Dim workCalendarID = CLng(table.GetValue(0, "WorkCalendarException_WorkCalendar_ID"))
					Dim dateStart = CDate(table.GetValue(0, "WorkCalendarException_DateStart"))
					employeeWorkTime.AssertHolidayDelete(workCalendarID, dateStart)
				Catch ex As Nortavex.LocalizableException
					Dim msg = LocalizableMessageTranslator.Translate(ex.LocalizableMessage) & " " & LocalizableMessageTranslator.Translate(New Nortavex.LocalizableMessage("ContinueAnyway")) & "?"
					If OblaTec.BW2Browser.Application.MsgBox(OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem, msg, "Prime", Forms.MessageBoxStyle.Question, Forms.MessageBoxButtonStyle.YesNo, Nothing, "") <> Forms.MessageBoxButton.No Then Throw New BW2CancelledByUserException("User cancelled", Nothing)
					DeleteInfo.Portal.Trace.Log(ex, DeleteInfo)
				End Try
			End If
			' This call is reached after the check on every path that does not throw.
			Tools.ReflectionInfo.InvokeBaseClass()
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub CopyObject(aci As ActionCallerInfo)
			Dim result As Forms.MessageBoxButton
			If aci.RelatedItemIDRange.Length > 0 Then
				' The user picks the target calendar. A result of 0 targets exceptions that have
				' no calendar, which is why the IS NULL branch is used.
				Dim workcalendarID = OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem.Browse("2a17d37e-beb6-4116-9277-6d85f4a312d2", 0, "", "", result)
				If result <> Forms.MessageBoxButton.Cancel Then
					Dim sql As New Text.StringBuilder
					sql.Append("SELECT WorkCalendarException_ID, WorkCalendarException_DateStart FROM terpWorkCalendarsExceptions WHERE ")
					If workcalendarID = 0 Then
						sql.Append("WorkCalendarException_WorkCalendar_ID IS NULL")
					Else
						sql.Append("WorkCalendarException_WorkCalendar_ID = ").Append(workcalendarID)
					End If
					' This finds exceptions in the target calendar whose start date matches any
					' selected holiday. For example, if two holidays are selected and the target
					' already holds one of their dates, one row is returned and that date is
					' shown.
					sql.Append(" AND WorkCalendarException_DateStart IN (")
					sql.Append("SELECT WorkCalendarException_DateStart FROM terpWorkCalendarsExceptions WHERE WorkCalendarException_ID IN (")
					sql.Append(String.Join(",", aci.RelatedItemIDRange))
					sql.Append("))")
					Dim tblHolidays = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable(sql.ToString)
					If tblHolidays.RowCount > 0 Then
						Dim params As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
						params("Date") = CDate(tblHolidays.GetValue(0, "WorkCalendarException_DateStart"))
						' Any answer other than No stops the copy before anything is written.
						If OblaTec.BW2Browser.Portal.CurrentInstance.Application.StartItem.MsgBox("HolidayAlreadyExists", "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.YesNo, params, "") <> Forms.MessageBoxButton.No Then
							Exit Sub
						End If
					End If
					Using sqlScript As Database.DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript
						' Each copy is added to the script instead of being saved at once, so all
						' copies are written together when Execute runs.
						sqlScript.AddBeginTransaction()
						sqlScript.AddCommitAllTransactionsOnExecute()
						For Each itemID In aci.RelatedItemIDRange
							Dim item As BusinessItem = Nothing
							Try
								item = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(itemID, BusinessItem.OpenStyle.Normal, Nothing)
								Dim newItem = item.CreateItemCopy()
								newItem.Properties("WorkCalendarException_WorkCalendar_ID").Value = workcalendarID
								newItem.SaveAndCloseToDBScript(sqlScript, False)
							Finally
								' The source item is closed even when copying or queueing it
								' fails.
								If item IsNot Nothing Then item.Close()
							End Try
						Next
						sqlScript.Execute()
					End Using
				End If
			End If
		End Sub

	End Class
End Namespace
