' Defines two project-task business items: StandardTask handles scheduling, milestone rules,
' budget figures and disposition checks, while SumTask only narrows container protection. In
' StandardTask, layout prepares milestone and budget properties and may start an asynchronous
' budget load whose BudgetDataLoaded event fills runtime properties and host warnings. Validation
' and change handlers keep start, end and predecessor dates consistent. OnBeforeSave stores a
' disposition instance in taskDisposition after checking dependencies and overallocation, and
' OnSaveInternal later commits it, so the two must run in that order.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports BW2Global.Project.Disposition
Imports Nortavex.ObjectModel
Imports Nortavex.Business.Projects.Disposition
Imports Nortavex.Business.ResourceDisposition

Namespace Projects.Tasks

	''' <summary>
	''' Task item with dates, milestone flag and budgets; runtime budget properties are display
	''' copies kept in sync with stored ProjectTask_* properties and with asynchronously loaded
	''' budget data.
	''' </summary>
	Public Class StandardTask
		Inherits TaskBase

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Reuses an existing m_BudgetInfo, refreshes whether employee budgets should be loaded,
		''' then starts an asynchronous load; results arrive through OnBudgetDataLoaded. Milestones
		''' get no budget object at all, so later budget updates return early for them.
		''' </summary>
		Protected Overridable Sub LoadBudget()
			If Not IsMilestone Then
				If m_BudgetInfo Is Nothing Then
					m_BudgetInfo = New TaskBudgetData(ID, Portal)
				End If

				m_BudgetInfo.EmployeeBudgetsShouldBeLoaded = CBool(Properties("ProjectTask_BudgetPerPersonnel").Value)
				m_BudgetInfo.LoadAsync()
			End If
		End Sub

		''' <summary>
		''' Clearing the field lets the next LoadBudget build a fresh object with the current ID.
		''' </summary>
		Private Sub DisposeBudget()
			If m_BudgetInfo IsNot Nothing Then
				m_BudgetInfo.Dispose()
				m_BudgetInfo = Nothing
			End If
		End Sub

#Region "Budget"

		Protected ReadOnly Property BudgetPerEmployee As Boolean
			Get
				Return CBool(Properties("ProjectTask_BudgetPerPersonnel").Value)
			End Get
		End Property

		''' <summary>
		''' A missing project setting counts as false.
		''' </summary>
		Protected ReadOnly Property BudgetPerTask As Boolean
			Get
				Return Properties.Exists("Project_BudgetPerTask") AndAlso CBool(Properties("Project_BudgetPerTask").Value)
			End Get
		End Property


		''' <summary>
		''' UpdateBudgetWarnings does nothing unless both per-task budgeting and time budget
		''' monitoring are on.
		''' </summary>
		Protected ReadOnly Property IsBudgetMonitoringActive As Boolean
			Get
				Return BudgetPerTask AndAlso Properties.Exists("Project_TimeBudgetMonitoring") AndAlso CBool(Properties("Project_TimeBudgetMonitoring").Value)
			End Get
		End Property

#End Region

#Region "Milestone"

		Protected ReadOnly Property IsMilestone As Boolean
			Get
				Return CBool(Properties("ProjectTask_Milestone").Value)
			End Get
		End Property

#End Region

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' These runtime properties start at 0 and are filled by
			' UpdateProjectBudgetRuntimeProperties and UpdateBudgetDisplayValues.
			Properties.Add("Runtime_BudgetHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_ServiceHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_ServiceAccountedHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_ServiceClearableHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)

			' The whole item becomes read-only for users who are not project manager.
			SetReadOnly()
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' When monitoring is off here, budget data is loaded only on demand, once the
			' InputRuntimeEffectiveHours control appears.
			UpdateMilestoneLayout()
			UpdateProjectBudgetRuntimeProperties()

			If Properties.Exists("Project_TimeBudgetMonitoring") AndAlso CBool(Properties("Project_TimeBudgetMonitoring").Value) Then
				LoadBudget()
			End If
		End Sub

		''' <summary>
		''' Setting cancel rejects the new value, while assigning NewValue replaces it.
		''' </summary>
		Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			Select Case sender.Name
				Case "ProjectTask_Milestone"
					If CBool(NewValue) Then
						'validate if other milestone properties are expected to be cleared
						If BudgetPerEmployee OrElse CDec(Properties("ProjectTask_Budget_AccountedHours").Value) > 0 OrElse CDec(Properties("ProjectTask_Budget_ClearableHours").Value) > 0 Then
							cancel = True
						ElseIf ID <> 0 AndAlso CInt(GetSQLValue("SELECT COUNT(*) FROM terpProjectsTasksPersonnels WHERE ProjectTaskPersonnel_ProjectTask_ID = " & ID)) > 0 Then
							cancel = True
						End If
						' Rejections while the item is not visible are silent.
						If cancel AndAlso Visible Then
							MsgBox("ProjectTaskMilestoneRestrictions", "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Exclamation, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
						End If
					End If
				Case "ProjectTask_EndDate"
					'validate end date is not before start date
					If Properties("ProjectTask_StartDate").Value Is Nothing OrElse NewValue Is Nothing Then Return
					Dim start As Date = CDate(Properties("ProjectTask_StartDate").Value)
					If CDate(NewValue) >= start Then Return
					' An end before the start is clamped rather than rejected: start on day 10
					' with end entered as day 8 stores day 10.
					NewValue = start
			End Select
		End Sub

		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			' The base handler still runs, but follow-up changes are skipped while changes are
			' suppressed.
			If Me.SuppressPropertyChanged Then Return
			Select Case sender.Name
				Case "ProjectTask_StartDate"
					If IsMilestone Then
						' A milestone's end date mirrors its start.
						Properties("ProjectTask_EndDate").ManagedValue = sender.Value
					Else
						If sender.Value Is Nothing OrElse Properties("ProjectTask_EndDate").Value Is Nothing Then Return

						Dim newStart As Date = CDate(sender.Value)
						Dim oldEnd As Date = CDate(Properties("ProjectTask_EndDate").Value)
						Dim newEnd = oldEnd
						' Shifting the end by the same amount as the start keeps the duration:
						' start moving from day 3 to day 5 with end day 10 gives end day 12.
						' Without an old start, the end stays and is only clamped.
						If OldValue IsNot Nothing Then
							Dim difference = newStart - CDate(OldValue)
							newEnd = newEnd.Add(difference)
						End If

						If newEnd < newStart Then newEnd = newStart
						' Skipping an unchanged write avoids a needless change event on the end
						' date.
						If newEnd = oldEnd Then Return
						Properties("ProjectTask_EndDate").Value = newEnd
					End If
				Case "ProjectTask_Milestone"
					If IsMilestone Then
						Properties("ProjectTask_EndDate").ManagedValue = Properties("ProjectTask_StartDate").Value
					End If
					UpdateMilestoneLayout()
				Case "Runtime_BudgetHours"
					' With per-employee budgets the runtime value is a computed sum and is not
					' written back.
					If BudgetPerEmployee Then Return

					Dim newValue = CDec(sender.Value)
					' The equality check stops the echo from the ManagedValue copy made in
					' UpdateProjectBudgetRuntimeProperties.
					If CDec(Properties("ProjectTask_Budget_Hours").Value) = newValue Then Return

					Properties("ProjectTask_Budget_Hours").Value = newValue
					UpdateBudgetWarnings()
				Case "ProjectTask_BudgetPerPersonnel"
					UpdateProjectBudgetRuntimeProperties()
					If BudgetPerEmployee Then
						' Per-employee budgeting clears the task-level hours. The reload then
						' picks up the new EmployeeBudgetsShouldBeLoaded flag.
						Properties("ProjectTask_Budget_Hours").Value = Nothing
					End If

					LoadBudget()
				Case "ProjectTask_Budget_AccountedHours", "ProjectTask_Budget_ClearableHours"
					UpdateBudgetWarnings()
				Case "ProjectTask_Previous_ProjectTask_ID"
					Dim previousId = CLng(sender.Value)
					' A predecessor pushes the start forward to its end date but never pulls it
					' back.
					If Not previousId = 0 Then
						Dim previousEndDate = CDate(Portal.GetSQLValue("SELECT ProjectTask_EndDate FROM terpProjectsTasks WHERE ProjectTask_ID = " & previousId))
						If CDate(Properties("ProjectTask_StartDate").Value) < previousEndDate Then
							Properties("ProjectTask_StartDate").Value = previousEndDate
						End If
					End If
			End Select
		End Sub

		''' <summary>
		''' WithEvents is required for OnBudgetDataLoaded to receive BudgetDataLoaded.
		''' </summary>
		Private WithEvents m_BudgetInfo As TaskBudgetData

		''' <summary>
		''' Set in OnBeforeSave and committed in OnSaveInternal.
		''' </summary>
		Private taskDisposition As ITaskDisposition

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)
			' Skipped when the base cancelled, disposition is suppressed, or the project ID is
			' still a ResolveID instead of a number.
			If Cancel OrElse SuppressDisposition OrElse TypeOf Properties("ProjectTask_Project_ID").Value Is BW2Browser.BusinessObjects.ResolveID Then Return

			' Reset first so a save without relevant changes commits Nothing instead of a stale
			' instance from an earlier save.
			taskDisposition = Nothing

			'is there anything to check
			Dim KeysChanged = Properties("ProjectTask_Previous_ProjectTask_ID").HasChanged OrElse Properties("ProjectTask_Parent_ProjectTask_ID").HasChanged
			Dim dateChanged = Properties("ProjectTask_StartDate").HasChanged OrElse Properties("ProjectTask_EndDate").HasChanged
			If Not KeysChanged AndAlso Not dateChanged Then Return

			Dim StartDate = CDate(Properties("ProjectTask_StartDate").Value)
			Dim EndDate = CDate(Properties("ProjectTask_EndDate").Value)
			' One disposition instance per project.
			taskDisposition = TaskDispositionFactory.GetInstance(CLng(Properties("ProjectTask_Project_ID").Value))

			Try
				Dim dispositionTask As New Nortavex.Business.Projects.Disposition.TaskInfo(
				  New ItemUniqueId(ID, BusinessObject.ID, GUID),
				  StartDate,
				  EndDate,
				  CLng(Properties("ProjectTask_Previous_ProjectTask_ID").Value),
				  CLng(Properties("ProjectTask_Parent_ProjectTask_ID").Value),
				  False)
				' Existing tasks are changed and new ones are added, identified by ID, business
				' object ID and GUID.
				If ID <> 0 Then
					taskDisposition.ChangeTask(dispositionTask)
				Else
					taskDisposition.AddTask(dispositionTask)
				End If
			Catch e As TaskDispositionException
				' Disposition errors become BW2CancelledException with a translated message, and
				' any other error gets a generic prefix.
				Throw New BW2CancelledException(BW2Browser.LocalizableMessageTranslator.Translate(e.LocalizableMessage), Nothing)
			Catch e As Exception
				Throw New BW2CancelledException("Unexpected error during task disposition: " & e.Message, Nothing)
			End Try
			If Cancel Then Return

			' The overallocation check needs a user to answer the warning, so it runs only for
			' interactive sessions and only after date changes.
			If dateChanged AndAlso Application.Interactive Then
				Dim dateChanges = taskDisposition.GetDateChanges()
				Dim taskDataToValidate As New List(Of Nortavex.Business.ResourceDisposition.TaskInfo)
				If dateChanges IsNot Nothing Then
					For Each taskDate In dateChanges
						' Entries for unsaved tasks (ID 0) or with unset start or end are left
						' out.
						If taskDate.UniqueId.Id = 0 OrElse taskDate.Start = Nothing OrElse taskDate.End = Nothing Then Continue For

						taskDataToValidate.Add(
							New Nortavex.Business.ResourceDisposition.TaskInfo(taskDate.UniqueId.Id, taskDate.Start, taskDate.End))
					Next
				End If

				If taskDataToValidate.Count > 0 Then
					Dim employeeDispositionService = EmployeeDispositionFactory.Instance
					Try
						Dim overallocations = employeeDispositionService.ValidateTasks(taskDataToValidate)
						If overallocations IsNot Nothing AndAlso overallocations.Count > 0 AndAlso Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(Me, overallocations) Then
							' This plain Exception misses the BW2CancelledException catch and
							' reaches the general one, so declining yields "Employee disposition
							' validation failed: Operation cancelled".
							Throw New Exception("Operation cancelled")
						End If
					Catch e As BW2CancelledException
						Throw e
					Catch e As Exception
						Throw New BW2CancelledException("Employee disposition validation failed: " & e.Message, Nothing)
					End Try
				End If
			End If
		End Sub

		Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
			' Adds the disposition changes stored by OnBeforeSave to the same save script.
			ProjectTaskDispositionExtensions.CommitDispositionChanges(dbs, taskDisposition, ID)
		End Sub

		Private Sub Task_AfterSave(sender As BusinessItem) Handles Me.AfterSave
			'if this was an insert, then properly init m_BudgetInfo
			If m_BudgetInfo IsNot Nothing AndAlso m_BudgetInfo.TaskId = 0 Then
				DisposeBudget()
				LoadBudget()
			End If
		End Sub

		Protected Overrides Sub SetReadOnly()
			[ReadOnly] = Not IsCurrentUserProjectManager
		End Sub

		Protected Overrides Sub SetUserValidationRulesSQL()
			MyBase.SetUserValidationRulesSQL()

			' Predecessor choices are limited to tasks of the same project, excluding this task.
			Properties("ProjectTask_Previous_ProjectTask_ID").UserValidationRuleSQL = "ProjectTask_Project_ID = " & CLng(Properties("ProjectTask_Project_ID").Value) & " AND ProjectTask_ID <> " & ID
		End Sub

#Region "Budget"

		''' <summary>
		''' Without per-task budgeting every budget input is locked. With it, the runtime hours are
		''' editable only when budgets are not per employee, and then they mirror the stored hours.
		''' </summary>
		Protected Overridable Sub UpdateProjectBudgetRuntimeProperties()
			If BudgetPerTask Then
				Properties("Runtime_BudgetHours").ReadOnly = BudgetPerEmployee

				If Not BudgetPerEmployee Then
					'Link budget hours into the managed property
					Properties("Runtime_BudgetHours").ManagedValue = Properties("ProjectTask_Budget_Hours").Value
				End If
			Else
				Properties("ProjectTask_BudgetPerPersonnel").ReadOnly = True
				Properties("Runtime_BudgetHours").ReadOnly = True
				Properties("ProjectTask_Budget_AccountedHours").ReadOnly = True
				Properties("ProjectTask_Budget_ClearableHours").ReadOnly = True
			End If
		End Sub

		Protected Overridable Sub UpdateBudgetDisplayValues()
			' For per-employee budgets the shown hours are the employees' effective budget hours
			' from the loaded data.
			If BudgetPerTask AndAlso m_BudgetInfo IsNot Nothing AndAlso BudgetPerEmployee Then
				Properties("Runtime_BudgetHours").ManagedValue = m_BudgetInfo.EmployeeBudgetEffectiveHours
			End If

			If m_BudgetInfo Is Nothing Then Return

			Properties("Runtime_ServiceHours").ManagedValue = m_BudgetInfo.ServiceEffectiveHours
			Properties("Runtime_ServiceAccountedHours").ManagedValue = m_BudgetInfo.ServiceAccountedHours
			Properties("Runtime_ServiceClearableHours").ManagedValue = m_BudgetInfo.ServiceClearableHours

			UpdateBudgetWarnings()
		End Sub

		Private Sub OnBudgetDataLoaded(ByVal sender As Object, ByVal args As EventArgs) Handles m_BudgetInfo.BudgetDataLoaded
			' The asynchronous load can finish after the item was closed, and its results are then
			' ignored.
			If Not IsClosed Then UpdateBudgetDisplayValues()
		End Sub

		''' <summary>
		''' Collects overrun messages, then adds or removes each of the three host history entries
		''' so fixed overruns disappear. For example, 40 budget hours against 46 effective service
		''' hours produces a warning formatted with 6. Per-employee mode reports the overrun hours
		''' and the number of employees instead, under the same key.
		''' </summary>
		Protected Overridable Sub UpdateBudgetWarnings()
			If m_BudgetInfo Is Nothing OrElse Host Is Nothing OrElse Not IsBudgetMonitoringActive Then Return

			Dim historyEntries As New Dictionary(Of String, String)

			If BudgetPerEmployee Then
				If m_BudgetInfo.AreEmployeeBudgetsLoaded AndAlso
					m_BudgetInfo.EmployeeBudgetOverrunEffectiveHoursCount > 0 Then
					Dim budgetOverrunEffectiveHoursWarning = String.Format(
						GetCaptionByKey("TaskEmployeeBudgetOverrunEffectiveHoursWarning"),
						m_BudgetInfo.EmployeeBudgetOverrunEffectiveHours,
						m_BudgetInfo.EmployeeBudgetOverrunEffectiveHoursCount)
					historyEntries.Add("TaskBudgetEffectiveHoursWarning", budgetOverrunEffectiveHoursWarning)
				End If
			ElseIf m_BudgetInfo.AreServicesLoaded Then
				Dim budgetEffectiveHours = CDec(Properties("ProjectTask_Budget_Hours").Value)
				If m_BudgetInfo.ServiceEffectiveHours > budgetEffectiveHours Then
					Dim budgetOverrunEffectiveHoursWarning = String.Format(
							GetCaptionByKey("TaskBudgetOverrunEffectiveHoursWarning"),
							m_BudgetInfo.ServiceEffectiveHours - budgetEffectiveHours)
					historyEntries.Add("TaskBudgetEffectiveHoursWarning", budgetOverrunEffectiveHoursWarning)
				End If
			End If

			If m_BudgetInfo.AreServicesLoaded Then
				Dim budgetAccountedHours = CDec(Properties("ProjectTask_Budget_AccountedHours").Value)
				If m_BudgetInfo.ServiceAccountedHours > budgetAccountedHours Then
					Dim budgetOverrunAccountedHoursWarning = String.Format(
							 GetCaptionByKey("TaskBudgetOverrunAccountedHoursWarning"),
							 m_BudgetInfo.ServiceAccountedHours - budgetAccountedHours)
					historyEntries.Add("TaskBudgetAccountedHoursWarning", budgetOverrunAccountedHoursWarning)
				End If

				Dim budgetClearableHours = CDec(Properties("ProjectTask_Budget_ClearableHours").Value)
				If m_BudgetInfo.ServiceClearableHours > budgetClearableHours Then
					Dim budgetOverrunClearableHoursWarning = String.Format(
							 GetCaptionByKey("TaskBudgetOverrunClearableHoursWarning"),
							 m_BudgetInfo.ServiceClearableHours - budgetClearableHours)
					historyEntries.Add("TaskBudgetClearableHoursWarning", budgetOverrunClearableHoursWarning)
				End If
			End If

			' A fixed key list, so keys with no current overrun are removed.
			For Each warningKey In {"TaskBudgetEffectiveHoursWarning", "TaskBudgetAccountedHoursWarning", "TaskBudgetClearableHoursWarning"}
				If historyEntries.ContainsKey(warningKey) Then
					Host.AddHistoryEntry(warningKey, historyEntries(warningKey), "msgbox1", 0, "", False, 0, 0)
				Else
					Host.RemoveHistoryEntry(warningKey)
				End If
			Next
		End Sub

		Protected Overrides Sub OnDispose()
			MyBase.OnDispose()
			DisposeBudget()
		End Sub

#End Region

		''' <summary>
		''' The TGServices grid is read-only when custom bit 02 is zero for the task status or for
		''' the project status. The parent's project status is preferred when the parent is this
		''' task's project. Any error leaves the grid as it is.
		''' </summary>
		Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
			MyBase.OnSyncUIState(reason)

			Try
				If reason Is Nothing OrElse reason.Name = "ProjectTask_Status_Dimension_ID" Then
					Dim projectStatusId = CLng(Properties("Project_Status_Dimension_ID").Value)
					If Parent IsNot Nothing AndAlso Parent.ID = CLng(Properties("ProjectTask_Project_ID").Value) AndAlso Parent.Properties.Exists("Project_Status_Dimension_ID") Then
						projectStatusId = CLng(Parent.Properties("Project_Status_Dimension_ID").Value)
					End If

					CType(Host.Control("TGServices"), TreeGrid).ReadOnly =
					 Portal.[Cache].GetItemID(CLng(Properties("ProjectTask_Status_Dimension_ID").Value), "[{Dimension_CustomBit02}]") = 0 OrElse
					 Portal.[Cache].GetItemID(projectStatusId, "[{Dimension_CustomBit02}]") = 0
				End If
			Catch
			End Try
		End Sub

		''' <summary>
		''' Adds status, priority and flag change actions only for project managers. For a tree grid
		''' without a container property, every selected row must have the manager column set, so an
		''' empty selection passes. Any exception denies the actions.
		''' </summary>
		Public Shared Sub OnAddActionsMenu(sharedactions As SharedActions, ItemID As Long, boi As BusinessObjectInfo)
			Dim permission = False
			Try

				Dim pmProperty = "ProjectManagement_IsManager"
				Dim businessitem As BusinessItem = TryCast(sharedactions.CallingObject, BusinessItem)
				If businessitem IsNot Nothing Then
					If businessitem.Properties.Exists(pmProperty) Then
						permission = businessitem.Properties(pmProperty).ValueAsBoolean
					End If
				Else
					Dim tg As TreeGrid = TryCast(sharedactions.CallingObject, TreeGrid)
					If tg IsNot Nothing Then
						If tg.Container.BusinessItem.Properties.Exists(pmProperty) Then
							permission = tg.Container.BusinessItem.Properties(pmProperty).ValueAsBoolean
						ElseIf tg.InnerTable.Columns.Exists(pmProperty) Then
							permission = True
							For Each selectedRowIndex In tg.GetSelectedRowIndexes()
								If Not tg.InnerTable.GetValueAsBoolean(selectedRowIndex, pmProperty) Then
									permission = False
									Exit For
								End If
							Next
						End If
					End If
				End If
			Catch
				permission = False
			End Try

			If permission Then
				Dim actions() As PropertyChangeActionInfo =
				 {
						 New PropertyChangeActionInfo(
						  "ProjectTask_Status_Dimension_ID",
						  PropertyChangeActionInfo.ExpansionMode.None,
						  False
						 ),
						 New PropertyChangeActionInfo,
						 New PropertyChangeActionInfo(
						  "ProjectTask_Priority_Dimension_ID",
						  PropertyChangeActionInfo.ExpansionMode.None,
						  False
						 ),
						 New PropertyChangeActionInfo(
						  "ProjectTask_Flag_Dimension_ID",
						  PropertyChangeActionInfo.ExpansionMode.None,
						  False
						 )
						}

				sharedactions.AddPropertyChangeActions(boi, actions)
			End If
		End Sub

		Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			' Loads the budget lazily the first time the effective-hours input appears.
			If sender.Name = "InputRuntimeEffectiveHours" AndAlso e.Name = "OnAppear" AndAlso m_BudgetInfo Is Nothing Then
				LoadBudget()
			End If
		End Sub

		''' <summary>
		''' Milestones get disabled end date controls and a hidden budget page, and nothing happens
		''' without a host.
		''' </summary>
		Private Sub UpdateMilestoneLayout()
			If Host IsNot Nothing Then
				Dim endDateControls = Properties("ProjectTask_EndDate").GetControls()
				If endDateControls IsNot Nothing Then
					For Each endDateControl In endDateControls
						endDateControl.Enabled = Not IsMilestone
					Next
				End If
				Host.Page("ContainerMain", "PageBudget").Visible = Not IsMilestone
			End If
		End Sub
	End Class

	''' <summary>
	''' Summary task that downgrades the manager and budget containers to read access when the item
	''' is read-only or the user is not manager, unless full protection is already set.
	''' </summary>
	Public Class SumTask
		Inherits TaskBase

		Public Sub New()
			MyBase.New()
		End Sub

		Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			If e.Name = "CheckContainerVisibility" AndAlso (e.StringArgument("ContainerName") = "ContainerManager" OrElse e.StringArgument("ContainerName") = "ContainerBudget") Then
				If [ReadOnly] OrElse Not CBool(Properties("ProjectManagement_IsManager").Value) Then
					If CByte(e.Argument("ProtectionLevel")) <> RoleProtector.ProtectionLevel.FullProtection Then
						e.Argument("ProtectionLevel") = RoleProtector.ProtectionLevel.Read
					End If
				End If
			End If
		End Sub
	End Class
End Namespace
