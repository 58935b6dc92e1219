' Formats the project information report. Its header fills four text controls with the designer
' functions inherited from ProjectBase. Group headers 1 to 4 each show one level of the task tree,
' read from the detail table that the data binder builds. AddGroupRow reads the detail row just
' before TableDetailRowIndex and fills that level's TaskCode, TaskName, TaskPerson, TaskStatus and
' TaskDateSpan controls. It collapses the section to zero height when the level is empty. The
' original heights, widths and left positions are cached the first time they are seen, so later
' rows can restore them after a collapse or an activity layout.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Reports.Projects
	Public Class ProjectInformation

		Inherits ProjectBase

		'**************************************************************************************************
		'** Constructor 
		'**************************************************************************************************

		Sub New(ByVal R As ReportEngine)
			MyBase.New(R)
		End Sub

		'**************************************************************************************************
		'** Called before any other BL functionality
		'**************************************************************************************************

		Protected Overrides Sub SortTables()

			' Only the master table is sorted here. The detail table already arrives in tree order
			' from the data binder.
			SortTableMaster()
		End Sub

		'**************************************************************************************************
		'** Called before a section is printed
		'**************************************************************************************************

		Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)

			' Base formatting runs first, so the values set below are not overwritten by it.
			MyBase.OnFormat(Section)

			Select Case Section.Name
				Case "ReportHeader"
					Dim ReportHeaderSection As ReportBase.ARSections.ARSection = Section
					' These function names match the Case labels in ProjectBase.OnInvokeFunction,
					' which writes each returned string into the named control.
					InvokeFunction(ReportHeaderSection.Controls()("AccountAddress"), "GetAccountAddressInfo")
					InvokeFunction(ReportHeaderSection.Controls()("ContactAddress"), "GetContactInfo")
					InvokeFunction(ReportHeaderSection.Controls()("Personnels"), "GetPersonnels")
					InvokeFunction(ReportHeaderSection.Controls()("ProjectPartners"), "GetProjectPartners")

				Case "GroupHeader1"
					Dim GroupHeaderSection As ReportBase.ARSections.ARSection = Section
					' The level is passed as text because it is appended to build names such as
					' "GH1Code" and "TaskCode1".
					AddGroupRow(GroupHeaderSection, "1")

				Case "GroupHeader2"
					Dim GroupHeaderSection As ReportBase.ARSections.ARSection = Section
					AddGroupRow(GroupHeaderSection, "2")

				Case "GroupHeader3"
					Dim GroupHeaderSection As ReportBase.ARSections.ARSection = Section
					AddGroupRow(GroupHeaderSection, "3")

				Case "GroupHeader4"
					Dim GroupHeaderSection As ReportBase.ARSections.ARSection = Section
					AddGroupRow(GroupHeaderSection, "4")


			End Select

		End Sub

		''' <summary>
		''' Any Height of 0 or more collapses the control to zero height. The default of -1 gives
		''' the control back the height it had before it was first collapsed.
		''' </summary>
		Private Sub AddGroupRowInner(s As ReportBase.ARSections.ARSection, TextBoxName As String, Text As String, Optional Height As Single = -1)
			Dim C As ReportBase.ARControls.ARControl = s.Controls()(TextBoxName)
			' The height is stored only on first sight, so it holds the designer height from
			' before any collapse. Later calls restore exactly that value.
			If Not SavedHeights.ContainsKey(C.InnerControl) Then SavedHeights(C.InnerControl) = C.Height
			C.Value = Text
			If Height >= 0 Then
				C.Height = 0F
			Else
				C.Height = SavedHeights(C.InnerControl)
			End If
		End Sub

		''' <summary>
		''' These caches are keyed by the inner section or control objects. Entries are never
		''' removed, so each one keeps the first value seen for the life of this report instance.
		''' </summary>
		Private ReadOnly SavedHeights As New Dictionary(Of Object, Single)
		Private ReadOnly SavedWidths As New Dictionary(Of Object, Single)
		Private ReadOnly SavedLefts As New Dictionary(Of Object, Single)

		Protected Overridable Sub AddGroupRow(s As ReportBase.ARSections.ARSection, Level As String)

			Try
				Dim Table As Table = ReportEngine.ActiveReportDataBinder.TableDetail
				' If the table is missing, or this row index falls outside 0 to RowCount-1, the
				' section is collapsed in the Else branch below.
				Dim Row As Integer = TableDetailRowIndex - 1
				If Not SavedHeights.ContainsKey(s.InnerSection) Then SavedHeights(s.InnerSection) = s.Height
				If Not Table Is Nothing AndAlso Row >= 0 AndAlso Row < Table.RowCount Then
					Dim WBSCode As String = CStr(Table.GetValue(Row, "GH" & Level & "Code"))
					' An empty code means the row has no task at this level. For example, a row
					' for a level-2 task has empty GH3 and GH4 columns, so all five controls and
					' the section shrink to zero.
					If WBSCode = "" Then
						AddGroupRowInner(s, "TaskCode" & Level, "", 0)
						AddGroupRowInner(s, "TaskName" & Level, "", 0)
						AddGroupRowInner(s, "TaskPerson" & Level, "", 0)
						AddGroupRowInner(s, "TaskStatus" & Level, "", 0)
						AddGroupRowInner(s, "TaskDateSpan" & Level, "", 0)
						s.Height = 0F
					Else
						' The section height is restored because an earlier row may have collapsed
						' it.
						s.Height = SavedHeights(s.InnerSection)
						' The type values come from the data binder: 0 for a task and 1 for an
						' activity.
						Select Case CInt(Table.GetValue(Row, "GH" & Level & "Type"))

							Case 0
								' Task -> Point at the end of the WBSCode
								Dim CodeControl As ReportBase.ARControls.ARControl = s.Controls()("TaskCode" & Level)
								Dim NameControl As ReportBase.ARControls.ARControl = s.Controls()("TaskName" & Level)
								' Undoes the narrowed code and shifted name that an earlier
								' activity row may have left on these shared controls. A task code
								' such as "1.2" is shown as "1.2.".
								If SavedWidths.ContainsKey(CodeControl.InnerControl) Then CodeControl.Width = SavedWidths(CodeControl.InnerControl)
								If SavedLefts.ContainsKey(NameControl.InnerControl) Then NameControl.Left = SavedLefts(NameControl.InnerControl)
								AddGroupRowInner(s, "TaskCode" & Level, WBSCode & ".")

							Case 1
								' Activity
								' Dont show a WBSCode. The activity ID would only possible if we add it in the table as a hidden column.
								Dim Control As ReportBase.ARControls.ARControl = s.Controls()("TaskCode" & Level)
								Dim TaskNameControl As ReportBase.ARControls.ARControl = s.Controls()("TaskName" & Level)
								' The original width and left are saved once. The code control is
								' then hidden by giving it zero width, and the name moves to its
								' left position to take its place.
								If Not SavedWidths.ContainsKey(Control.InnerControl) Then SavedWidths(Control.InnerControl) = Control.Width
								If Not SavedLefts.ContainsKey(TaskNameControl.InnerControl) Then SavedLefts(TaskNameControl.InnerControl) = TaskNameControl.Left
								Control.Width = 0
								s.Controls()("TaskName" & Level).Left = Control.Left

						End Select

						' These four fields are filled for both tasks and activities, and they
						' also restore any control heights collapsed by an earlier empty row.
						AddGroupRowInner(s, "TaskName" & Level, CStr(Table.GetValue(Row, "GH" & Level & "Name")))
						AddGroupRowInner(s, "TaskPerson" & Level, CStr(Table.GetValue(Row, "GH" & Level & "Person")))
						AddGroupRowInner(s, "TaskStatus" & Level, CStr(Table.GetValue(Row, "GH" & Level & "Status")))
						AddGroupRowInner(s, "TaskDateSpan" & Level, CStr(Table.GetValue(Row, "GH" & Level & "DateSpan")))
					End If
				Else
					AddGroupRowInner(s, "TaskCode" & Level, "", 0)
					AddGroupRowInner(s, "TaskName" & Level, "", 0)
					AddGroupRowInner(s, "TaskPerson" & Level, "", 0)
					AddGroupRowInner(s, "TaskStatus" & Level, "", 0)
					AddGroupRowInner(s, "TaskDateSpan" & Level, "", 0)
					s.Height = 0F
				End If
			Catch ex As Exception
				' Errors are logged and not rethrown, so report generation continues. The section
				' keeps whatever was set before the failure.
				ReportEngine.Portal.Trace.Log(ex, ReportEngine.BusinessItem)
			End Try

		End Sub

	End Class
End Namespace
