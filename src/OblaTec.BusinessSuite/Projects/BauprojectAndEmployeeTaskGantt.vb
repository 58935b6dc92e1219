' Shows construction projects with a Gantt controller wired into their form life cycle, and
' provides a Gantt controller that lays out project tasks and calendar appointments by employee.
' Bauproject creates its controller in OnLayout and forwards unhandled GanttControl events to it
' until OnDispose releases it. EmployeeTaskGanttController.LoadData runs a task query and an
' appointment query in one batch. It builds a two-level resource tree: employees, with one child
' row per task assignment. A dictionary of packed employee/task keys then places each appointment
' on a matching assignment row, or else on the employee row.
Imports System.Text

Imports OblaTec
Imports OblaTec.BusinessSuite.Projects
Imports OblaTec.BusinessSuite.Projects.Tasks
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.CallableAction
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Imports Nortavex.Controls.Gantt

Namespace Projects

Public Class Bauproject
	Inherits ProjectBase

	Private m_GanttController As ProjectDetailsGanttController

	''' <summary>
	''' The controller is created here rather than at construction so that the layout, including the
	''' Gantt control, exists before the controller binds to it.
	''' </summary>
	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()
		m_GanttController = New ProjectDetailsGanttController(Me)
	End Sub

	''' <summary>
	''' Only events the base class left unhandled and that come from a Gantt control reach the
	''' controller; before OnLayout or after OnDispose the field is Nothing and the event is
	''' ignored.
	''' </summary>
	Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As ControlEventArg)
		MyBase.OnControlEvent(sender, e)

		If Not e.Handled AndAlso TypeOf sender Is Nortavex.Controls.Gantt.GanttControl Then
			If Not m_GanttController Is Nothing Then
				m_GanttController.OnControlEvent(sender, e)
			End If
		End If
	End Sub

	Public Overrides Sub MoveRelationsTo()
		MoveRelationsTo("fc3995ef-3187-4b80-ad11-2c799f619003", 0, "", "")
	End Sub

	''' <summary>
	''' Project dates are asserted only if the base class did not already cancel the save.
	''' </summary>
	Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
		MyBase.OnBeforeSave(Cancel)

		If Not Cancel Then
			Me.AssertProjectDates()
		End If
	End Sub

	''' <summary>
	''' Only for a new project (ID still 0) and only when sub-requests are not suppressed, personnel
	''' linked through a lookup whose key equals the site postal code and whose value equals the
	''' site city become project members. Their member records are saved into the same script, so
	''' they are written together with the project.
	''' </summary>
	Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
		MyBase.OnSaveInternal(dbs, propertyResolver)

		If Not SuppressSubRequests AndAlso ID = 0 Then
			Dim PostalCode As String = Properties("Baublatt_ConstructionSite_PostalCode").ValueAsString
			Dim City As String = Properties("Baublatt_ConstructionSite_City").ValueAsString

			Dim sql As String = "SELECT DISTINCT Personnel_ID FROM terpPersonnels " & vbCrLf
			sql &= " JOIN terpItemsRelations ON ItemRelation_Second_Item_ID = Personnel_ID " & vbCrLf
			sql &= " JOIN terpLookups ON Lookup_ID = ItemRelation_First_Item_ID " & vbCrLf
			sql &= " WHERE Lookup_Key = " & CDBStr(PostalCode) & " AND Lookup_Value = " & CDBStr(City)

			Dim t As Table = Portal.GetTableNoCacheUpdate(sql)

			For r As Integer = 0 To t.RowCount - 1
				Dim Personnel_ID As Long = t.GetValue(r, "Personnel_ID")
				CreateMember(Personnel_ID, True).SaveAndCloseToDBScript(dbs, False)
			Next
		End If
	End Sub

	''' <summary>
	''' Runs only after the user confirms the prompt. The conversion, the date fill-in and the
	''' deletions are queued in one script that begins a transaction and commits on execute, so they
	''' are applied as one batch.
	''' </summary>
	<CallableAction(CallableActionMode.None)>
	Public Overloads Sub ConvertToOpportunity()
		If ActionCallerInfo.IsToInvokeMsgBox("ConvertToOpportunityQuestion", BusinessObject.CurrentCaption & ": " & CStr(Properties("Project_Name").Value)) Then
			Using dbs As DBScript = Portal.CreateDBScript

				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()

				Dim ProjectBOI As Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35b92f66-a54c-4fc5-adc1-47789c0ad549")
				Dim TaskBOI As Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35d57a62-5a05-4d02-8e3d-84d21c016c66")
				Dim BudgetBOI As Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("db3b3d3f-34f7-48b0-b3e6-37bde2bef636")
				Dim PersonnelTimeBookingBOI As Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("f9ff8e16-2951-4867-8143-a752dffa0702")

				ConvertToOpportunity(dbs, ProjectBOI, TaskBOI)
				' Existing start and end dates are kept; only NULL ones are set to today, so the
				' converted record always has both dates.
				dbs.AddSQL("UPDATE terpProjects SET Project_DateStart = CASE WHEN Project_DateStart IS NULL THEN @1 ELSE Project_DateStart END," & _
						   " Project_DateEnd = CASE WHEN Project_DateEnd IS NULL THEN @2 ELSE Project_DateEnd END WHERE Project_ID = @3", Date.Today, Date.Today, ID)

				' Removes this project's budget rows and its personnel time booking rows; both
				' live in terpBudgets and are told apart by their business object ID.
				dbs.AddDeleteItemsUnchecked("SELECT Budget_ID FROM terpBudgets WHERE Budget_Item_ID = " & ID & " AND Budget_BOID = " & BudgetBOI.ID, BudgetBOI)
				dbs.AddDeleteItemsUnchecked("SELECT Budget_ID FROM terpBudgets WHERE Budget_Item_ID = " & ID & " AND Budget_BOID = " & PersonnelTimeBookingBOI.ID, PersonnelTimeBookingBOI)

				dbs.Execute()

				' The cached item info is dropped after execution so later reads reflect the
				' converted record.
				dbs.Portal.RemoveItemInfoCache(ID, GUID)
			End Using
		End If
	End Sub

	Protected Overrides Sub OnDispose()
		MyBase.OnDispose()

		' The controller is disposed and cleared so the event forwarding above stops reaching it.
		If Not m_GanttController Is Nothing Then
			m_GanttController.Dispose()
			m_GanttController = Nothing
		End If
	End Sub

End Class

''' <summary>
''' Read-only workload Gantt: rows are employees, each with one child row per task assignment, and
''' appointments are placed on those rows.
''' </summary>
Public Class EmployeeTaskGanttController
	Inherits GanttController

	''' <summary>
	''' Held WithEvents so HandleUpdate receives ItemUpdated; clearing it in Dispose detaches that
	''' handler.
	''' </summary>
	Private WithEvents m_Application As BW2Browser.Application

	Public Sub New(biOwner As BusinessObjects.BusinessItem)
		MyBase.New(biOwner)
		TargetControl.DisplayMode = DisplayMode.ProjectTasksByEmployee
		m_Application = biOwner.Application
	End Sub

	Public Overrides ReadOnly Property GanttControlName As String
		Get
			Return "EmployeeTasksGanttControl"
		End Get
	End Property

	''' <summary>
	''' Reads both item kinds for the visible date range and fills refreshingData with items,
	''' resources and an empty dependency list. Both queries use overlap tests (start before range
	''' end, end after range start). For example, a task from the 1st to the 10th is shown in a
	''' range from the 5th to the 20th.
	''' </summary>
	Public Overrides Sub LoadData(refreshingData As GanttControl.RefreshingData)
		Dim items As New List(Of GanttItem)
		Dim resourceItems As New List(Of GanttResourceItem)

		Using wb As DBScript = m_biOwner.Portal.CreateDBScript
			wb.SuppressServerEvents = True
			wb.AutomaticCacheUpdate = False

			Dim FiltersSQL As String = Nothing
			Dim FiltersSQL_Appointments As String = Nothing

			' Filter SQL is built only when filters are set; the two calls pick the filter keys
			' that apply to tasks and to appointments respectively.
			If Not refreshingData.Filters Is Nothing AndAlso refreshingData.Filters.Count > 0 Then
				FiltersSQL = TargetControl.FilterToolbar.SelectedFiltersSQL("Gantt:Timeline:ProjectTask_ID;Gantt:Timeline:Personnel_ID")
				FiltersSQL_Appointments = TargetControl.FilterToolbar.SelectedFiltersSQL("Gantt:Timeline:Activity_ID;Gantt:Timeline:Personnel_ID")
			End If

			Dim sql As New StringBuilder
			sql.AppendLine("SELECT ProjectTask_ID, ProjectTask_BOID, ProjectTask_Parent_ProjectTask_ID, ProjectTask_Previous_ProjectTask_ID")
			' Tasks of projects where the current user is not a member are still listed, but under
			' a translated placeholder instead of their real name.
			sql.AppendLine(", CASE WHEN ProjectMembership_Project_ID IS NOT NULL THEN ProjectTask_Name ELSE [{Translate(PrivateRecord)}] END AS ProjectTask_Name")
			sql.AppendLine(", ProjectTask_StartDate, ProjectTask_EndDate, ProjectTask_Milestone, ProjectTask_Status_Dimension_ID, Dimension_CustomInteger01")
			sql.AppendLine(", ProjectTaskPersonnel_Personnel_ID, ProjectTaskPersonnel_ID")
			sql.AppendLine(" FROM terpProjectsTasks")
			sql.AppendLine(" JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID")
			sql.AppendLine(" JOIN terpPersonnels ON Personnel_ID = ProjectTaskPersonnel_Personnel_ID")

			sql.AppendLine(" JOIN terpProjects ON ProjectTask_Project_ID = Project_ID")
			sql.AppendLine(" LEFT JOIN terpDimensions ON Dimension_ID = ProjectTask_Status_Dimension_ID")
			sql.AppendLine(" LEFT JOIN (SELECT Project_ID AS ProjectMembership_Project_ID FROM terpProjects WHERE [{SQLTemplate.Projects.WhereMember}]) viewProjectMember ON ProjectMembership_Project_ID = Project_ID")

			sql.Append(" WHERE ProjectTask_StartDate < ").Append(BusinessProperty.GetTimeStamp(refreshingData.EndDate))
			sql.Append(" AND ProjectTask_EndDate > ").AppendLine(BusinessProperty.GetTimeStamp(refreshingData.StartDate))

			If Not String.IsNullOrEmpty(FiltersSQL) Then
				sql.Append(" AND ").AppendLine(FiltersSQL)
			End If

			' The ordering by employee is required by the loop below, which adds an employee
			' header only when the employee ID changes. Without it, an employee would get several
			' headers and the duplicate key added to knownResources would throw.
			sql.AppendLine(" ORDER BY ProjectTaskPersonnel_Personnel_ID")

			wb.AddSelect("tasks", m_biOwner.ReplaceSQL(sql.ToString(), True, Nothing, False))

			Dim sqlAppointments As New StringBuilder
			sqlAppointments.Append("[{SQLTemplate.Activities.SelectCalendar}]")
			sqlAppointments.Append(" JOIN terpPersonnels ON Personnel_ID = Activity_AssignedTo_Personnel_ID")
			' Appointments with a NULL show-as dimension, or with the first excluded dimension,
			' are left out. Appointments with the second dimension appear only if the current user
			' is their assignee or their assigner.
			sqlAppointments.Append(" WHERE Activity_ShowTimeAs_Dimension_ID <> [{GetItemIDbyGuid(175af1c0-58c1-4bb7-af50-bb17795ab947)}] AND Activity_ShowTimeAs_Dimension_ID IS NOT NULL")
			sqlAppointments.Append(" AND (Activity_ShowTimeAs_Dimension_ID <> [{GetItemIDbyGuid(7a130ee1-6f0a-4acd-9aa3-bca50f8ce26b)}] OR (Activity_AssignedTo_Personnel_ID = [{CurrentUser.User_ID}] OR Activity_AssignedFrom_Personnel_ID = [{CurrentUser.User_ID}] ))")
			sqlAppointments.Append(" AND Activity_BOID = " & m_biOwner.Portal.GetItemIDbyGUID("7dd6f515-f455-4549-8a74-b4e4f8576d69"))
			sqlAppointments.Append(" AND Activity_DateStart < ").Append(BusinessProperty.GetTimeStamp(refreshingData.EndDate))
			sqlAppointments.Append(" AND Activity_DateEnd > ").Append(BusinessProperty.GetTimeStamp(refreshingData.StartDate))
			If Not String.IsNullOrEmpty(FiltersSQL_Appointments) Then
				sqlAppointments.Append(" AND ").AppendLine(FiltersSQL_Appointments)
			End If

			wb.AddSelect("appointments", m_biOwner.ReplaceSQL(sqlAppointments.ToString(), True, Nothing, False))

			' The batch runs on a separate task, but Result blocks until it finishes, so LoadData
			' returns only once all data has been processed.
			Dim fw As System.Threading.Tasks.Task(Of ResultSet) = New System.Threading.Tasks.Task(Of ResultSet)(Function() wb.Execute)
			fw.Start()
			Dim rs As ResultSet = fw.Result

			Dim tTasks As Table = rs.GetTable("tasks")
			Dim LastResourceId As Long = 0
			' Maps packed employee/task keys to the resource row an appointment should use: key
			' (employee, 0) gives the employee row, and key (employee, task) gives that
			' assignment's row.
			Dim knownResources As New Dictionary(Of ULong, Long)

			For r = 0 To tTasks.RowCount - 1
				Dim ProjectTask_BOID As Long = tTasks.GetValue(r, "ProjectTask_BOID")
				Dim ProjectTask_ID As Long = tTasks.GetValue(r, "ProjectTask_ID")
				Dim ProjectTaskPersonnel_ID As Long = tTasks.GetValue(r, "ProjectTaskPersonnel_ID")
				Dim ProjectTaskPersonnel_Personnel_ID As Long = tTasks.GetValue(r, "ProjectTaskPersonnel_Personnel_ID")
				Dim ProjectTask_Name As String = tTasks.GetValue(r, "ProjectTask_Name")
				Dim ProjectTask_StartDate As Date = tTasks.GetValue(r, "ProjectTask_StartDate")
				Dim ProjectTask_EndDate As Date = tTasks.GetValue(r, "ProjectTask_EndDate")
				Dim ProjectTask_Milestone As Boolean = tTasks.GetValue(r, "ProjectTask_Milestone")
				Dim PercentComplete As Integer = tTasks.GetValue(r, "Dimension_CustomInteger01")

				If LastResourceId <> ProjectTaskPersonnel_Personnel_ID Then
					Dim resourceItem As New GanttResourceItem(ProjectTaskPersonnel_Personnel_ID)
					resourceItem.Title = m_biOwner.Portal.Cache.GetItemTextMedium(ProjectTaskPersonnel_Personnel_ID)
					resourceItems.Add(resourceItem)
					knownResources.Add(CreateMappingKey(ProjectTaskPersonnel_Personnel_ID, 0), ProjectTaskPersonnel_Personnel_ID)
					LastResourceId = ProjectTaskPersonnel_Personnel_ID
				End If

				Dim it As GanttItem = Nothing
				' This view has no subproject layout, so a subproject row aborts the load instead
				' of being drawn.
				If ProjectTask_BOID = m_SubprojectBoid Then
					Throw New InvalidOperationException("Subprojects should not be loaded in the employee task gantt view")
				ElseIf ProjectTask_Milestone Then
					it = New GanttItem(ProjectTask_ID, GanttItemType.Milestone)
				Else
					it = New GanttItem(ProjectTask_ID, GanttItemType.Task)
					it.PercentComplete = PercentComplete
				End If

				it.Title = ProjectTask_Name
				it.StartDate = ProjectTask_StartDate
				it.EndDate = ProjectTask_EndDate
				' The bar is placed on the assignment's own resource row, created just below with
				' the employee as its parent.
				it.ResourceId = ProjectTaskPersonnel_ID
				it.BusinessObjectId = ProjectTask_BOID
				' Dragging and resizing are disabled because nothing in this controller writes
				' changes back.
				it.AllowDrag = False
				it.AllowResize = False

				Dim al As New GanttResourceItem(ProjectTaskPersonnel_ID)
				al.Title = ProjectTask_Name
				al.StartDate = ProjectTask_StartDate
				al.EndDate = ProjectTask_EndDate
				al.ParentId = ProjectTaskPersonnel_Personnel_ID
				resourceItems.Add(al)

				items.Add(it)
				knownResources.Add(CreateMappingKey(ProjectTaskPersonnel_Personnel_ID, ProjectTask_ID), ProjectTaskPersonnel_ID)
			Next

			Dim tAppointments As Table = rs.GetTable("appointments")

			For r = 0 To tAppointments.RowCount - 1
				Dim Personnel_ID As Long = tAppointments.GetValue(r, "Activity_AssignedTo_Personnel_ID")
				Dim ProjectTask_ID As Long = tAppointments.GetValue(r, "Activity_ProjectTask_ID")
				Dim mk As ULong = CreateMappingKey(Personnel_ID, ProjectTask_ID)

				' Falls back from the task-specific row to the employee row. If the employee has
				' no tasks in range, a top-level row is created for them, so every appointment
				' gets a resource.
				If Not knownResources.ContainsKey(mk) Then
					mk = CreateMappingKey(Personnel_ID, 0)

					If Not knownResources.ContainsKey(mk) Then
						Dim rp As New GanttResourceItem(Personnel_ID)
						rp.Title = m_biOwner.Portal.Cache.GetItemTextMedium(Personnel_ID)
						resourceItems.Add(rp)

						knownResources.Add(mk, Personnel_ID)
					End If
				End If

				Dim Activity_ID As Long = tAppointments.GetValue(r, "Activity_ID")
				Dim Activity_Subject As String = tAppointments.GetValue(r, "Activity_Subject")
				Dim Activity_DateStart As Date = tAppointments.GetValue(r, "Activity_DateStart")
				Dim Activity_DateEnd As Date = tAppointments.GetValue(r, "Activity_DateEnd")

				Dim it As New GanttItem(Activity_ID, GanttItemType.Appointment)
				it.Title = Activity_Subject
				it.StartDate = Activity_DateStart
				it.EndDate = Activity_DateEnd
				it.ResourceId = knownResources(mk)
				it.AllowDrag = False
				it.AllowResize = False
				items.Add(it)
			Next

		End Using

		refreshingData.Items = items
		refreshingData.ResourceItems = resourceItems
		' No dependency arrows are drawn in this view.
		refreshingData.ItemDependencies = New List(Of GanttItemDependency)
	End Sub

	Public Overrides Sub GetFilterKeys(args As GanttControl.OnFilterKeys)
		' Lists keys for both queries; LoadData passes only the task keys or only the appointment
		' keys to each query.
		args.FilterKeys = "Gantt:Timeline:Activity_ID;Gantt:Timeline:ProjectTask_ID;Gantt:Timeline:Personnel_ID"
		args.Handled = True
	End Sub

	''' <summary>
	''' Any update to a project task item reloads the whole chart. Failures are logged rather than
	''' thrown so the application's update event is not interrupted.
	''' </summary>
	Private Sub HandleUpdate(ItemID As Long, boi As BusinessObjectInfo) Handles m_Application.ItemUpdated
		If boi.ID = m_TaskBoid Then
			Try
				Dim tg As GanttControl = TargetControl
				If Not tg Is Nothing Then
					tg.RefreshData()
				End If
			Catch ex As Exception
				boi.Portal.Trace.Log(ex, "Failed to update Gantt in the workload view", Nothing)
			End Try
		End If
	End Sub

	''' <summary>
	''' Packs two IDs into one key: the converted employee value fills the upper 32 bits and the
	''' converted task value the lower 32 bits. A task ID of 0 contributes 0, which gives the
	''' per-employee key.
	''' </summary>
	Private Function CreateMappingKey(employeeId As Long, taskId As Long) As ULong
		Dim luemployeeId As ULong = CULng(-employeeId)
		Dim lutaskId As ULong = CULng(-taskId)

		Return ((luemployeeId And &HFFFFFFFFUI) << &H20) + (lutaskId And &HFFFFFFFFUI)
	End Function

	Protected Overrides Sub Dispose(disposing As Boolean)
		MyBase.Dispose(disposing)

		' Setting the WithEvents field to Nothing removes the ItemUpdated handler, so a disposed
		' controller no longer refreshes.
		m_Application = Nothing
		m_biOwner = Nothing
	End Sub

End Class

End Namespace
