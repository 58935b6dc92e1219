' Builds the detail table for the project information report from the project's task tree. For
' each of levels 1 to 5, every row holds a code, name, person, status, date span and type.
' Ancestor values are copied down, so every group header level can read from the same row. Tasks
' arrive in tree order with BW2Level and BW2HasChildren. Each leaf task gets its activities
' appended, one row each, at the level below. OnAfterGetData replaces TableDetail with this table,
' or with Nothing when the project has no tasks.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Reports.Projects
	Public Class ProjectInformationDataBinder

		Inherits ProjectDataBinderBase

		Protected Overrides Sub OnAfterGetData()

			TableDetail = CalculateDetailTable()

		End Sub

		Protected Overridable Function CalculateDetailTable() As Table

			Dim TasksTable As Table = GetProjectTasksTable()
			' With no tasks, the activity query is skipped and the report gets no detail table.
			If TasksTable.RowCount <= 0 Then Return Nothing

			Dim ActivitiesTable As Table = GetProjectTasksLowestLevelActivitiesTable(TasksTable)

			Dim t As New Table()
			' Levels 1 to 4 hold tasks and level 5 holds activities of level-4 tasks. Activities take the level below their task.
			For l As Integer = 1 To 5
				t.Columns.Add("GH" & l & "Code", BW2Global.DataTypeEnum.tString)
				t.Columns.Add("GH" & l & "Name", BW2Global.DataTypeEnum.tString)
				t.Columns.Add("GH" & l & "Person", BW2Global.DataTypeEnum.tString)
				t.Columns.Add("GH" & l & "Status", BW2Global.DataTypeEnum.tString)
				t.Columns.Add("GH" & l & "DateSpan", BW2Global.DataTypeEnum.tString)
				t.Columns.Add("GH" & l & "Type", BW2Global.DataTypeEnum.tInteger)
			Next

			' Tasks write into the last row. A parent and its first child share one row, because
			' the child fills deeper level columns of that same row.
			t.Rows.Add(1)
			Dim HasActivity As Boolean = False
			For r As Integer = 0 To TasksTable.RowCount - 1
				Dim Level As Integer = CInt(TasksTable.GetValue(r, "BW2Level"))
				Dim HasChild As Boolean = CBool(TasksTable.GetValue(r, "BW2HasChildren"))
				' The previous leaf task started a fresh empty row, so the ancestor levels 1 to
				' Level-1 are copied from the row above. For example, after leaf 1.1 at level 2,
				' task 1.2 copies GH1 from the row above.
				If HasActivity Then
					' Avoid adding a row when the last entry added was an activity
					DuplicateRow(t, t.RowCount - 1, Level - 1)
				End If

				t.SetValue(t.RowCount - 1, "GH" & Level & "Type", 0)
				t.SetValue(t.RowCount - 1, "GH" & Level & "Code", TasksTable.GetValue(r, "BW2WBSCode"))
				t.SetValue(t.RowCount - 1, "GH" & Level & "Name", TasksTable.GetValue(r, "ProjectTask_Name"))
				t.SetValue(t.RowCount - 1, "GH" & Level & "Person", ReportEngine.GetItemText(CLng(TasksTable.GetValue(r, "ProjectTask_Personnel_ID")), "[{Personnel_FirstName}] [{Personnel_LastName}]"))
				t.SetValue(t.RowCount - 1, "GH" & Level & "Status", TasksTable.GetValue(r, "TranslatedProjectTask_Status_Dimension_ID1"))
				' Both dates are turned into text by the default Date-to-String conversion and
				' joined as "start-end".
				t.SetValue(t.RowCount - 1, "GH" & Level & "DateSpan", CDate(TasksTable.GetValue(r, "ProjectTask_StartDate")) & "-" & CDate(TasksTable.GetValue(r, "ProjectTask_EndDate")))
				If HasChild Then
					' Task has a child
					HasActivity = False
				Else
					' A leaf task's activities go one level deeper. For a level-4 task they fill
					' the GH5 columns.
					AddActivities(t, ActivitiesTable, CLng(TasksTable.GetValue(r, "ProjectTask_ID")), Level + 1)
					' A new row is added only when more tasks follow, so the table does not end
					' with an empty row. HasActivity is set even when the task had no activities.
					If r + 1 < TasksTable.RowCount Then
						t.Rows.Add(1)
						HasActivity = True
					End If
				End If

			Next

			Return t

		End Function

		Private Sub AddActivities(t As Table, ActivitiesTable As Table, ProjectTaskID As Long, Level As Integer)

			If ActivitiesTable Is Nothing OrElse ActivitiesTable.RowCount <= 0 Then Return

			Try

				' The filter limits the rows to this task. Finally clears it, even after the early
				' Return or an error, so the next call sees the whole table.
				ActivitiesTable.Filters.Add(ActivitiesTable.Columns.Column("Activity_ProjectTask_ID").Index, FilterOperator.equal, ProjectTaskID, False, False)
				ActivitiesTable.Filters.Filter()
				If ActivitiesTable.RowCount <= 0 Then Return

				' The new rows are appended after the leaf task's row. DuplicateRow therefore
				' copies the task and its ancestors from the row above.
				Dim RowIndex As Integer = t.RowCount
				t.Rows.Add(ActivitiesTable.RowCount)
				For r As Integer = 0 To ActivitiesTable.RowCount - 1
					DuplicateRow(t, RowIndex, Level - 1)

					t.SetValue(RowIndex, "GH" & Level & "Type", 1)
					' The running number r makes the code non-empty, which AddGroupRow needs in
					' order to show the row. AddGroupRow then hides the code column for type 1.
					t.SetValue(RowIndex, "GH" & Level & "Code", r)
					t.SetValue(RowIndex, "GH" & Level & "Name", ActivitiesTable.GetValue(r, "Activity_Subject"))
					t.SetValue(RowIndex, "GH" & Level & "Person", ReportEngine.GetItemText(CLng(ActivitiesTable.GetValue(r, "Activity_AssignedTo_Personnel_ID")), "[{Personnel_FirstName}] [{Personnel_LastName}]"))

					Dim Status As Long = CLng(ActivitiesTable.GetValue(r, "Status"))
					' A status of 0 leaves the status column empty.
					If Status <> 0 Then
						t.SetValue(RowIndex, "GH" & Level & "Status", ReportEngine.GetItemTextMedium(Status))
					End If

					Dim DateSpan As Date = CDate(ActivitiesTable.GetValue(r, "Activity_DateStart"))
					' The date shows a weekday abbreviation, then day.month.year and
					' hours:minutes, in the report's language culture.
					t.SetValue(RowIndex, "GH" & Level & "DateSpan", DateSpan.ToString("ddd dd.MM.yyyy HH:mm", ReportEngine.GetLanguageCulture()))

					RowIndex += 1
				Next

			Finally
				ActivitiesTable.Filters.Clear()
				ActivitiesTable.Filters.Filter()
			End Try

		End Sub

		Private Sub DuplicateRow(t As Table, RowIndex As Integer, Level As Integer)
			' Copies levels Level down to 1 from the row above, and forces the type to 0 because
			' ancestors are always tasks. A Level of 0 copies nothing.
			For l As Integer = Level To 1 Step -1
				t.SetValue(RowIndex, "GH" & l & "Type", 0)
				t.SetValue(RowIndex, "GH" & l & "Code", t.GetValue(RowIndex - 1, "GH" & l & "Code"))
				t.SetValue(RowIndex, "GH" & l & "Name", t.GetValue(RowIndex - 1, "GH" & l & "Name"))
				t.SetValue(RowIndex, "GH" & l & "Person", t.GetValue(RowIndex - 1, "GH" & l & "Person"))
				t.SetValue(RowIndex, "GH" & l & "Status", t.GetValue(RowIndex - 1, "GH" & l & "Status"))
				t.SetValue(RowIndex, "GH" & l & "DateSpan", t.GetValue(RowIndex - 1, "GH" & l & "DateSpan"))
			Next
		End Sub

		Protected Overrides Sub OnAfterAddDataFields()

			MyBase.OnAfterAddDataFields()

			AddDataField(SQLType.Detail, "GH1Code", "", Nothing)
			AddDataField(SQLType.Detail, "GH2Code", "", Nothing)
			AddDataField(SQLType.Detail, "GH3Code", "", Nothing)

			AddDataField(SQLType.Detail, "BW2WBSCode", "", Nothing)

		End Sub

	End Class
End Namespace
