' Builds the data behind two Gantt views and an employee workload table.
' ProjectSubProjectGanttController runs three SQL templates in one database script and turns the
' results into Gantt resource rows (projects) and task bars (project tasks). GanttWorkLoadView
' creates two controllers in OnLayout, sends each Gantt control event to the controller whose
' GanttControlName matches the sender, and disposes both in OnDispose.
' EmployeeWorkloadQueryDefinition reads a date range and employee filters, falls back to the
' current month and user, then adds up per-employee times in daily or weekly buckets and keeps the
' highest load factor per bucket.
Option Strict Off

Imports LL = LumenWorks.Framework.IO
Imports System.Collections.Generic
Imports Nortavex.Business
Imports Nortavex.Controls.Dashboard.DataSource
Imports Nortavex.Controls.Dashboard
Imports OblaTec.BW2Browser
Imports Nortavex.Business.ResourceDisposition
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Controls.Gantt


Namespace Projects

    ''' <summary>
    ''' Gantt controller that lists projects as resource rows and their tasks as fixed bars,
    ''' filtered by Project_ID.
    ''' </summary>
    Class ProjectSubProjectGanttController
        Inherits GanttController

        ''' <summary>
        ''' Looks up the host control by GanttControlName and casts it, so a GanttControl with that
        ''' name must already exist on the owner's host when the controller is constructed.
        ''' </summary>
        Sub New(ByVal biOwner As BusinessItem)
            MyBase.New(biOwner)
            CType(biOwner.Host.Control(Me.GanttControlName), Nortavex.Controls.Gantt.GanttControl).DisplayMode = Nortavex.Controls.Gantt.DisplayMode.ProjectTasksByEmployee
        End Sub

        ''' <summary>
        ''' The same name is used by the constructor to find the control and by
        ''' GanttWorkLoadView.OnControlEvent to route events here.
        ''' </summary>
        Public Overrides ReadOnly Property GanttControlName As String
            Get
                Return "ProjectsGanttControl"
            End Get
        End Property

        ''' <summary>
        ''' Fills refreshingData with task items, resource rows and an empty dependency list. Filter
        ''' and date placeholders are substituted into the SQL templates before the script runs.
        ''' </summary>
        Public Overrides Sub LoadData(ByVal refreshingData As Nortavex.Controls.Gantt.GanttControl.RefreshingData)

            Dim items = New List(Of Nortavex.Controls.Gantt.GanttItem)
            Dim resourceItems = New List(Of Nortavex.Controls.Gantt.GanttResourceItem)

            Using table = m_biOwner.Portal.CreateDBScript()
                With table
                    ' The script only adds SELECT statements; server events and automatic cache
                    ' updates are switched off for its run.
                    .SuppressServerEvents = True
                    .AutomaticCacheUpdate = False

                    Dim SQLFilter As String = Nothing
                    ' Toolbar filter SQL is built only when the refresh carries filters, on the
                    ' Project_ID column that GetFilterKeys and GetFilterIDColumn also report.
                    If Not IsNothing(refreshingData.Filters) AndAlso refreshingData.Filters.Count > 0 Then
                        SQLFilter = Me.TargetControl.FilterToolbar.SelectedFiltersSQL("Project_ID")
                    End If

                    ' Placeholder values for ReplaceSQL, looked up case-insensitively; the range
                    ' bounds are passed as database timestamps.
                    Dim values As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                    values.Add("GanttStartDate", BusinessProperty.GetTimeStamp(refreshingData.StartDate, DateFormat.GeneralDate))
                    values.Add("GanttEndDate", BusinessProperty.GetTimeStamp(refreshingData.EndDate, DateFormat.GeneralDate))

                    If Not String.IsNullOrEmpty(SQLFilter) Then
                        values.Add("GanttProjectFilter", m_biOwner.ReplaceSQL(SQLFilter, True, Nothing, False))
                    Else
                        ' With no filter the placeholder becomes an always-true condition, so the
                        ' template's WHERE clause stays valid.
                        values.Add("GanttProjectFilter", "(1=1)")
                    End If

                    'Projects
                    .AddSelect("projects", m_biOwner.ReplaceSQL("[{SQLTemplate.Gantt.SelectProjects}]", True, values, False))
                    'Projects with open tasks
                    .AddSelect("projectswithtasks", m_biOwner.ReplaceSQL("[{SQLTemplate.Gantt.SelectProjectsByTask}]", True, values, False))
                    'Projecttasks
                    .AddSelect("subprojects", m_biOwner.ReplaceSQL("[{SQLTemplate.Gantt.SelectSubProjects}]", True, values, False))

                    'Task for Query
                    Dim t = New Task(Of OblaTec.BW2Browser.Database.ResultSet)(AddressOf .Execute)
                    ' Reading Result blocks until Execute finishes, so everything below runs on
                    ' the completed result set; an exception from Execute surfaces here wrapped in
                    ' an AggregateException.
                    t.Start()
                    Dim rs = t.Result

                    Dim table1 = rs.GetTable("projects")

                    ' Each row of "projects" becomes a resource row whose Id is the Project_ID.
                    For intRow = 0 To table1.RowCount - 1
                        Dim iID As Long = table1.GetValue(intRow, "Project_ID")
                        Dim strTitle As String = table1.GetValue(intRow, "Project_Name")
                        Dim dStart As Date = table1.GetValue(intRow, "Project_DateStart")
                        Dim dEnd As Date = table1.GetValue(intRow, "Project_DateEnd")

                        Dim t2 = New Nortavex.Controls.Gantt.GanttResourceItem(iID)
                        t2.Title = strTitle
                        t2.StartDate = dStart
                        t2.EndDate = dEnd
                        resourceItems.Add(t2)
                    Next

                    ' Projects reached through tasks are added only if "projects" did not return
                    ' them. For a project already present whose stored range does not cover this
                    ' row's range, " [Date Error]" is appended to the title. For example, stored
                    ' 1–31 and a row starting on day 0 gives StartDate > dStart. Each mismatching
                    ' duplicate row appends the marker again.
                    table1 = rs.GetTable("projectswithtasks")

                    For intRow = 0 To table1.RowCount - 1
                        Dim lngID As Long = table1.GetValue(intRow, "Project_ID")
                        Dim strTitle As String = table1.GetValue(intRow, "Project_Name")
                        Dim dStart As Date = table1.GetValue(intRow, "Project_DateStart")
                        Dim dEnd As Date = table1.GetValue(intRow, "Project_DateEnd")

                        ' Linear search over the resource rows collected so far.
                        Dim t2 = resourceItems.FirstOrDefault(Function(x) x.Id = lngID)
                        If t2 Is Nothing Then
                            t2 = New Nortavex.Controls.Gantt.GanttResourceItem(lngID)
                            t2.Title = strTitle
                            t2.StartDate = dStart
                            t2.EndDate = dEnd
                            resourceItems.Add(t2)
                        Else
                            If t2.StartDate > dStart OrElse t2.EndDate < dEnd Then
                                t2.Title &= " [Date Error]"
                            End If
                        End If
                    Next


                    ' Each project task becomes a bar that cannot be dragged or resized.
                    Dim table2 = rs.GetTable("subprojects")

                    For intRow = 0 To table2.RowCount - 1
                        Dim lngID As Long = table2.GetValue(intRow, "ProjectTask_ID")
                        Dim strTitle As String = table2.GetValue(intRow, "ProjectTask_Name")
                        Dim dtStart As DateTime = table2.GetValue(intRow, "ProjectTask_StartDate")
                        Dim dtEnd As DateTime = table2.GetValue(intRow, "ProjectTask_EndDate")
                        Dim lngParentTaskID As Long = table2.GetValue(intRow, "ProjectTask_Parent_ProjectTask_ID")

                        Dim lngProjectTaskID As Long = table2.GetValue(intRow, "ProjectTask_Project_ID")

                        Dim t2 = New Nortavex.Controls.Gantt.GanttItem(lngID, Nortavex.Controls.Gantt.GanttItemType.Task)
                        t2.Title = strTitle
                        t2.StartDate = dtStart
                        t2.EndDate = dtEnd
                        t2.AllowDrag = False
                        t2.AllowResize = False
                        ' With ShowSubProjects each task sits on its own resource row, whose Id is
                        ' the task ID. Otherwise the task sits on its project's row.
                        If refreshingData.ShowSubProjects Then
                            t2.ResourceId = lngID
                        Else
                            t2.ResourceId = lngProjectTaskID
                        End If

                        ' Falls back to the project ID when the parent task ID is 0. For example,
                        ' task 42 with parent 0 in project 7 gives 7, and the same task with
                        ' parent 5 gives 5. The value is passed with the item to
                        ' CreateFromGanttItem.
                        Dim lngResourceID As Long = If(lngParentTaskID = 0, lngProjectTaskID, lngParentTaskID)

                        items.Add(t2)
                        If refreshingData.ShowSubProjects Then
                            resourceItems.Add(Nortavex.Controls.Gantt.GanttResourceItem.CreateFromGanttItem(t2, lngResourceID, 0))
                        End If

                    Next

                End With
            End Using

            ' Dependencies are always handed back as an empty list.
            refreshingData.Items = items
            refreshingData.ResourceItems = resourceItems
            refreshingData.ItemDependencies = New List(Of Nortavex.Controls.Gantt.GanttItemDependency)

        End Sub

        ''' <summary>
        ''' Reports Project_ID as the filter key and marks the request handled.
        ''' </summary>
        Public Overrides Sub GetFilterKeys(args As Nortavex.Controls.Gantt.GanttControl.OnFilterKeys)

            args.FilterKeys = "Project_ID"
            args.Handled = True

        End Sub

        ''' <summary>
        ''' Filter ID column is also Project_ID, matching the column passed to SelectedFiltersSQL in
        ''' LoadData.
        ''' </summary>
        Public Overrides Sub GetFilterIDColumn(args As Nortavex.Controls.Gantt.GanttControl.OnFilterIDColumn)

            args.FilterIDColumn = "Project_ID"
            args.Handled = True

        End Sub
    End Class

    ''' <summary>
    ''' Page hosting two Gantt controls, each driven by its own controller.
    ''' </summary>
    Public Class GanttWorkLoadView
        Inherits BusinessSuite.BusinessSuiteBase

        Private m_EmployeeTaskGanttController As EmployeeTaskGanttController
        Private m_ProjectSubProjectGanttController As ProjectSubProjectGanttController

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Controllers are created after MyBase.OnLayout because ProjectSubProjectGanttController's
        ''' constructor looks up its control on the host.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            m_EmployeeTaskGanttController = New EmployeeTaskGanttController(Me)
            m_ProjectSubProjectGanttController = New ProjectSubProjectGanttController(Me)
        End Sub

        ''' <summary>
        ''' Events already handled by the base are skipped. The null checks cover events arriving
        ''' before OnLayout or after OnDispose. Events from Gantt controls matching neither name are
        ''' ignored.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If e.Handled Then Return

            If TypeOf sender Is Nortavex.Controls.Gantt.GanttControl Then
                If Not m_EmployeeTaskGanttController Is Nothing AndAlso sender.Name = m_EmployeeTaskGanttController.GanttControlName Then
                    m_EmployeeTaskGanttController.OnControlEvent(sender, e)
                    Return
                ElseIf Not m_ProjectSubProjectGanttController Is Nothing AndAlso sender.Name = m_ProjectSubProjectGanttController.GanttControlName Then
                    m_ProjectSubProjectGanttController.OnControlEvent(sender, e)
                End If
            End If

        End Sub


        ''' <summary>
        ''' Fields are cleared after disposal, so OnControlEvent ignores later Gantt events instead
        ''' of routing them to disposed controllers.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            MyBase.OnDispose()
            If Not m_EmployeeTaskGanttController Is Nothing Then
                m_EmployeeTaskGanttController.Dispose()
                m_EmployeeTaskGanttController = Nothing
            End If

            If Not m_ProjectSubProjectGanttController Is Nothing Then
                m_ProjectSubProjectGanttController.Dispose()
                m_ProjectSubProjectGanttController = Nothing
            End If

        End Sub

    End Class


    ''' <summary>
    ''' Query definition that returns one workload row per time bucket for the selected employees
    ''' and date range.
    ''' </summary>
    Public Class EmployeeWorkloadQueryDefinition
        Inherits QueryDefinition

        Public Sub New()
            MyBase.New()
        End Sub

#Region " Employee Workload table "

        ''' <summary>
        ''' Collects the range and employee IDs from the selected filters, applies defaults, then
        ''' builds the table in CreateTable.
        ''' </summary>
        Public Overrides Function LoadTable(ByVal p As Portal, ByVal filters As QueryDefinition.IFilters) As OblaTec.BW2Browser.Tools.Table

            Dim startDate As Date = Date.MinValue
            Dim endDate As Date = Date.MinValue
            Dim employeeIds = New List(Of Long)

            Dim lstFilters = filters.GetSelectedFilters

            If lstFilters IsNot Nothing Then
                For Each selectedFilter In lstFilters
                    ' A date range filter carries "start;end" as tick counts in ExtKey. An empty
                    ' part leaves that bound at Date.MinValue, which triggers the default range
                    ' below.
                    If selectedFilter.Datatype = FilterDatatype.Date AndAlso selectedFilter.FilterType = FilterType.Range Then
                        Dim dateFilters = If(selectedFilter.ExtKey IsNot Nothing, Split(selectedFilter.ExtKey, ";"), Nothing)
                        If dateFilters IsNot Nothing AndAlso dateFilters.Length = 2 Then
                            If Not String.IsNullOrEmpty(dateFilters(0)) Then
                                startDate = New Date(CLng(dateFilters(0)))
                            End If
                            If Not String.IsNullOrEmpty(dateFilters(1)) Then
                                endDate = New Date(CLng(dateFilters(1)))
                            End If
                        End If
                    ElseIf selectedFilter.Datatype = FilterDatatype.Number AndAlso selectedFilter.FilterType = FilterType.Browse AndAlso String.CompareOrdinal("bf18e7d7-ffc0-4899-bb91-76b7411fdb6e", selectedFilter.BrowseGuid) = 0 Then
                        ' The employee browse filter is identified by a fixed browse GUID. Its
                        ' ExtKey holds ';'-separated IDs, each converted to Long implicitly under
                        ' Option Strict Off, so a non-numeric entry throws.
                        Dim employeeFilters = If(selectedFilter.ExtKey IsNot Nothing, Split(selectedFilter.ExtKey, ";"), Nothing)
                        If employeeFilters IsNot Nothing AndAlso employeeFilters.Length > 0 Then
                            For Each _employeeOwnerId In employeeFilters
                                employeeIds.Add(_employeeOwnerId)
                            Next
                        End If
                    End If
                Next
            End If

            ' If either bound is missing, the range becomes the current calendar month, from the
            ' 1st of this month to the 1st of next month. A full range gets one day added so the
            ' end bound is exclusive and still includes the last selected day.
            If startDate = Date.MinValue OrElse endDate = Date.MinValue Then
                startDate = New Date(Today.Year, Today.Month, 1)
                endDate = startDate.AddMonths(1)
            Else
                endDate = endDate.AddDays(1)    ' Include the last day.
            End If

            ' With no employee filter, the current user's workload is shown.
            If employeeIds.Count = 0 Then
                employeeIds.Add(p.User.ID)
            End If

            Return CreateTable(startDate, endDate, employeeIds)

        End Function

        ''' <summary>
        ''' Buckets are one day long, or seven days when the range spans more than 60 days; 90 days
        ''' gives weekly rows. Needs at least one employee ID, otherwise workTimes stays Nothing and
        ''' building the rows fails.
        ''' </summary>
        Private Function CreateTable(ByVal startDate As Date, ByVal endDate As Date, ByVal employeeIds As IEnumerable(Of Long)) As OblaTec.BW2Browser.Tools.Table

            Dim totalTime As TimeSpan = endDate - startDate
            Dim timeStep As TimeSpan = TimeSpan.FromDays(1)

            If totalTime.TotalDays > 60 Then
                timeStep = TimeSpan.FromDays(7)
            End If

            ' Workload data is loaded once for the whole range and all employees before the
            ' per-employee calls below.
            Dim employeeWorkload As IEmployeeWorkload = EmployeeDispositionFactory.WorkloadInstance
            employeeWorkload.Load(startDate, endDate, employeeIds)

            Dim workTimes As TimeSpan() = Nothing
            Dim workCalenderTimes As TimeSpan() = Nothing
            Dim plannedTimes As TimeSpan() = Nothing
            Dim appointmentTimes As TimeSpan() = Nothing
            Dim maxLoadFactors As Double() = Nothing

            ' The first employee's arrays become the accumulators by reference. Each later
            ' employee is added element by element, and the load factor keeps the highest value
            ' per bucket. The arrays are assumed to have equal lengths.
            For Each employeeId In employeeIds

                Dim totalAppointmentTimes As TimeSpan() = GetTotalAppointmentTimes(startDate, endDate, timeStep, employeeId, employeeWorkload)
                Dim totalPlannedTimes As TimeSpan() = employeeWorkload.GetTotalPlannedTimes(startDate, endDate, timeStep, employeeId)
                Dim maxLoadFactorsEmployee As Double() = employeeWorkload.GetMaxLoadFactors(startDate, endDate, timeStep, employeeId)

                ' The bucket count is taken from the planned-times array. Each bucket gets two
                ' work times, one with the True flag (WorkTime) and one with False
                ' (WorkCalanderTime).
                Dim workTimesEmployee = New TimeSpan(totalPlannedTimes.Length - 1) {}
                Dim workCalanderTimesEmployee = New TimeSpan(totalPlannedTimes.Length - 1) {}

                For i As Integer = 0 To workTimesEmployee.Length - 1
                    ' Bucket i runs from startDate + i×step to one step later.
                    Dim t1 = startDate.AddTicks(timeStep.Ticks * i)
                    Dim t2 = t1.Add(timeStep)
                    workTimesEmployee(i) = employeeWorkload.GetTotalWorkTime(t1, t2, employeeId, True)
                    workCalanderTimesEmployee(i) = employeeWorkload.GetTotalWorkTime(t1, t2, employeeId, False)
                Next

                If workTimes Is Nothing Then
                    workTimes = workTimesEmployee
                    workCalenderTimes = workCalanderTimesEmployee
                    plannedTimes = totalPlannedTimes
                    appointmentTimes = totalAppointmentTimes
                    maxLoadFactors = maxLoadFactorsEmployee
                Else
                    For i As Integer = 0 To workTimes.Length - 1
                        workTimes(i) += workTimesEmployee(i)
                        workCalenderTimes(i) += workCalanderTimesEmployee(i)
                        plannedTimes(i) += totalPlannedTimes(i)
                        appointmentTimes(i) += totalAppointmentTimes(i)
                        If maxLoadFactors(i) < maxLoadFactorsEmployee(i) Then maxLoadFactors(i) = maxLoadFactorsEmployee(i)
                    Next
                End If

            Next

            Dim table = New OblaTec.BW2Browser.Tools.Table

            table.Columns.Add("StartDate", OblaTec.BW2Global.DataTypeEnum.tDate)
            table.Columns.Add("EndDate", OblaTec.BW2Global.DataTypeEnum.tDate)
            table.Columns.Add("WorkTime", OblaTec.BW2Global.DataTypeEnum.tDecimal)
            table.Columns.Add("WorkCalanderTime", OblaTec.BW2Global.DataTypeEnum.tDecimal)
            table.Columns.Add("PlannedTime", OblaTec.BW2Global.DataTypeEnum.tDecimal)
            table.Columns.Add("AvailableWorkTime", OblaTec.BW2Global.DataTypeEnum.tDecimal)
            table.Columns.Add("AppointmentsTime", OblaTec.BW2Global.DataTypeEnum.tDecimal)
            table.Columns.Add("MaxLoadFactor", OblaTec.BW2Global.DataTypeEnum.tDouble)
            table.Columns.Add("InfiniteLoadFactor", OblaTec.BW2Global.DataTypeEnum.tDouble)

            ' One row per bucket; times are written as decimal hours.
            table.Rows.Add(workTimes.Length)

            Dim t = startDate
            For i As Integer = 0 To workTimes.Length - 1
                table.SetValue(i, "StartDate", t)
                table.SetValue(i, "EndDate", t.Add(timeStep))
                table.SetValue(i, "WorkTime", workTimes(i).TotalHours)
                table.SetValue(i, "WorkCalanderTime", workCalenderTimes(i).TotalHours)
                table.SetValue(i, "PlannedTime", plannedTimes(i).TotalHours)
                table.SetValue(i, "AppointmentsTime", appointmentTimes(i).TotalHours)
                ' This value can go negative: 40 work hours against 46 planned gives −6.
                table.SetValue(i, "AvailableWorkTime", workTimes(i).TotalHours - plannedTimes(i).TotalHours)

                ' A load factor is written only above 1. Double.MaxValue is stored as
                ' InfiniteLoadFactor = 2 instead; otherwise both cells stay empty.
                If maxLoadFactors(i) > 1 Then
                    If maxLoadFactors(i) < Double.MaxValue Then
                        table.SetValue(i, "MaxLoadFactor", maxLoadFactors(i))
                    Else
                        table.SetValue(i, "InfiniteLoadFactor", 2)
                    End If
                End If
                t = t.Add(timeStep)
            Next

            Return table

        End Function

        ''' <summary>
        ''' Loads the employee's activities that overlap the range, have no project, belong to the
        ''' business object found by GUID and are not in the recycle bin. Each activity is added to
        ''' a step function as an interval with value 1. Aggregate then splits the range into
        ''' buckets. Spans with a value above 0 count d's work time and other spans count zero. Span
        ''' ticks are summed per bucket.
        ''' </summary>
        Private Function GetTotalAppointmentTimes(ByVal startDate As Date, ByVal endDate As Date, ByVal [step] As TimeSpan, ByVal employeeId As Long,
                                              ByVal d As IEmployeeWorkload) As TimeSpan()

            Dim stepFunctionWork = New IntervalUtility.StepFunctionInt32

            Dim tableWork As Table = Portal.CurrentInstance.GetTable("SELECT Activity_DateStart, Activity_DateEnd, Activity_AssignedTo_Personnel_ID FROM terpActivities WHERE Activity_DateStart < " _
                        & BusinessProperty.GetTimeStamp(endDate, DateFormat.GeneralDate) _
                        & " AND Activity_DateEnd > " & BusinessProperty.GetTimeStamp(startDate, DateFormat.GeneralDate) _
                        & " AND Activity_AssignedTo_Personnel_ID = " & employeeId _
                        & " AND Activity_Project_ID IS NULL" _
                        & " AND Activity_BOID = " & Portal.CurrentInstance.GetItemIDbyGUID("7dd6f515-f455-4549-8a74-b4e4f8576d69") _
                        & " AND Activity_RecycleBin = 0" _
                        & " ORDER BY Activity_AssignedTo_Personnel_ID, Activity_DateStart")

            For i As Integer = 0 To tableWork.RowCount - 1

                Dim t1 As Date = tableWork.GetValue(i, "Activity_DateStart")
                Dim t2 As Date = tableWork.GetValue(i, "Activity_DateEnd")

                stepFunctionWork.Add(New IntervalUtility.Interval(Of Integer)(t1, t2, 1))

            Next

            Dim intervals = IntervalUtility.Aggregate(startDate, endDate, [step],
                                                      stepFunctionWork,
                                                      Function(t As IEnumerable(Of TimeSpan)) New TimeSpan(t.Sum(Function(x) x.Ticks)),
                                                      Function(t1, t2, x) If(x > 0, d.GetTotalWorkTime(t1, t2, employeeId, True), TimeSpan.Zero) _
                                                    )

            Return intervals.ToArray

        End Function

#End Region
    End Class


End Namespace
