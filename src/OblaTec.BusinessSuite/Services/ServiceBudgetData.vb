' Works out how much of a project's hour, cost and revenue budget is still free after the bookings
' of all other services, and how far a new amount would exceed it. Callers create it with the
' service, project, task and employee IDs and call SetCurrencyConversionData. They then call Load
' or LoadAsync. LoadBudgetData puts two named selects into one DBScript via AddQueries, runs it,
' and passes the result to ParseResultSet, which fills the protected remaining-budget fields. The
' GetOverrun functions then compare a requested amount with those remainders. Subclasses that
' override query building or parsing must keep the table names keyed by the service ID on both
' sides.
Imports OblaTec.BusinessSuite.Projects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools

Namespace Services
    ''' <summary>
    ''' Until a load succeeds, every remainder field stays at zero and every flag stays False, so
    ''' each overrun getter returns the full positive amount passed to it.
    ''' </summary>
    Public Class ServiceBudgetData
        Protected m_ServiceId As Long
        Protected m_ProjectId As Long
        Protected m_TaskId As Long
        Protected m_EmployeeId As Long
        ''' <summary>
        ''' Used to create the DB script, to look up the item ID in the services query, and to log
        ''' failures of the async load.
        ''' </summary>
        Protected m_Portal As Portal
        ''' <summary>
        ''' Stays Nothing until SetCurrencyConversionData is called; ConvertToProjectCurrency throws
        ''' while it is Nothing.
        ''' </summary>
        Protected m_ProjectCurrencyCalculator As ProjectCurrencyCalculator
        Protected m_EarliestNextLoadTicks As Long

        Public Sub New(ByVal serviceId As Long, ByVal projectId As Long, ByVal taskId As Long, ByVal employeeId As Long, ByVal portal As Portal)
            m_Portal = portal
            m_ServiceId = serviceId
            m_ProjectId = projectId
            m_TaskId = taskId
            m_EmployeeId = employeeId
        End Sub

        ''' <summary>
        ''' Replaces any earlier calculator. It must run before a load whenever other services have
        ''' rows, because ParseResultSet converts each row's amounts and would otherwise throw
        ''' InvalidOperationException.
        ''' </summary>
        Public Sub SetCurrencyConversionData(ByVal currencyId As Long, ByVal companyId As Long, ByVal rate As Decimal, ByVal inputRate As Decimal)
            ' create project currency calculator
            m_ProjectCurrencyCalculator = New ProjectCurrencyCalculator(currencyId, companyId, rate, inputRate)
        End Sub

        Public ReadOnly Property ProjectId As Long
            Get
                Return m_ProjectId
            End Get
        End Property

        Public ReadOnly Property TaskId As Long
            Get
                Return m_TaskId
            End Get
        End Property

        Public ReadOnly Property EmployeeId As Long
            Get
                Return m_EmployeeId
            End Get
        End Property

        Public Overridable Sub LoadAsync()
            'load budget data
            Dim scheduler As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
            ' The queries run on a pool thread, and the continuation runs on the scheduler
            ' captured above. That scheduler comes from the calling thread's synchronization
            ' context, so the event reaches subscribers on the caller's context.
            Task.Factory.StartNew(Sub()
                                      LoadBudgetData()
                                  End Sub).ContinueWith(Sub(t)
                                                            ' On failure the exception is only logged and
                                                            ' BudgetDataLoaded is not raised, so subscribers
                                                            ' must not wait on it; the fields may be partly
                                                            ' filled.
                                                            If t.IsFaulted Then
                                                                m_Portal.Trace.Log(t.Exception, Me)
                                                                Return
                                                            End If
                                                            RaiseBudgetLoadedEvent()
                                                        End Sub, scheduler)
        End Sub

        ''' <summary>
        ''' Runs on the calling thread, raises no event and lets exceptions from the query or the
        ''' currency conversion reach the caller.
        ''' </summary>
        Public Overridable Sub Load()
            LoadBudgetData()
        End Sub

        Protected Overridable Sub LoadBudgetData()
            ' With no project nothing is loaded and the defaults remain; LoadAsync still raises
            ' the loaded event in this case.
            If m_ProjectId = 0 Then Return
            Using dbs As DBScript = m_Portal.CreateDBScript()
                dbs.AutomaticCacheUpdate = False
                dbs.SuppressServerEvents = True

                ' add queries to db script
                Me.AddQueries(dbs)

                ' execute
                Dim rs As ResultSet = dbs.Execute

                ' parse result set
                Me.ParseResultSet(rs)
            End Using
        End Sub

        ''' <summary>
        ''' Both selects are named with the service ID, and ParseResultSet fetches the tables by
        ''' exactly these names.
        ''' </summary>
        Protected Overridable Sub AddQueries(ByVal dbs As BW2Browser.Database.DBScript)
            'check if currently service is overrun
            Dim query As String = "SELECT ROUND(SUM(Service_Quantity),2) AS Service_Quantity, " &
                "ROUND(SUM(Service_Accounted_Quantity),2) AS Service_Accounted_Quantity, " &
                "ROUND(SUM(Service_Clearable_Quantity),2) AS Service_Clearable_Quantity, " &
                "SUM(Service_CostAmount) AS Service_CostAmount, " &
                "SUM(Service_Clearable_Amount) AS Service_Clearable_Amount, " &
                "ROUND(SUM(CASE WHEN Service_ProjectTask_ID = " & m_TaskId & " THEN Service_Quantity ELSE 0 END),2) AS Service_Quantity_ForTask, " &
                "ROUND(SUM(CASE WHEN Service_ProjectTask_ID = " & m_TaskId & " THEN Service_Accounted_Quantity ELSE 0 END),2) AS Service_Accounted_Quantity_ForTask, " &
                "ROUND(SUM(CASE WHEN Service_ProjectTask_ID = " & m_TaskId & " THEN Service_Clearable_Quantity ELSE 0 END),2) AS Service_Clearable_Quantity_ForTask, " &
                "SUM(CASE WHEN Service_ProjectTask_ID = " & m_TaskId & " AND Service_Personnel_ID = " & m_EmployeeId & " THEN Service_Quantity ELSE 0 END) AS Service_Quantity_ForTaskEmployee, " &
                "Service_Currency_ID " &
                "FROM terpServices (NOLOCK) WHERE Service_Project_ID = " & m_ProjectId &
                " AND Service_BOID = " & m_Portal.GetItemIDbyGUID("faf108a1-c9cc-4d42-9357-e8021cd5dad1") &
                 " AND Service_ID <> " & m_ServiceId &
                " GROUP BY Service_Currency_ID" ' and for all currnecy on which service is reported

            ' Sums the quantities and amounts of every other service of the project (the current
            ' service is left out by its ID) for the business object type found by the GUID. Rows
            ' are grouped by currency, so each row's amounts share one currency and can be
            ' converted. The CASE columns narrow the sums to this task, and to this task and
            ' employee.
            dbs.AddSelect("services_" & m_ServiceId, query)

            'get project budget data
            query = "SELECT Project_BudgetPerTask, Project_Budget, Project_BudgetInternal, Project_Budget_Hours, Project_Budget_AccountedHours, Project_Budget_ClearableHours, ProjectTask_BudgetPerPersonnel, ProjectTask_Budget_Hours, ProjectTask_Budget_AccountedHours, ProjectTask_Budget_ClearableHours, ProjectTaskPersonnel_ID, " &
                "ProjectTaskPersonnel_Budget_Hours, " &
                "(SELECT COUNT(*) FROM terpProjectsTasksPersonnels WHERE ProjectTaskPersonnel_ProjectTask_ID = " & m_TaskId & ") AS TaskEmployeeCount " &
                "FROM terpProjects " &
                "LEFT JOIN terpProjectsTasks ON ProjectTask_Project_ID = Project_ID AND ProjectTask_ID = " & m_TaskId &
                " LEFT JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID AND ProjectTaskPersonnel_Personnel_ID = " & m_EmployeeId &
                " WHERE Project_ID = " & m_ProjectId

            ' The left joins keep the project row even when the task or the employee's assignment
            ' does not match. TaskEmployeeCount counts every person assigned to the task, not just
            ' this employee.
            dbs.AddSelect("budgets_" & m_ServiceId, query)
        End Sub

        ''' <summary>
        ''' Each remainder is the relevant budget minus what other services have already booked
        ''' against it. The budget level (project, task, or task and employee) decides which columns
        ''' are read.
        ''' </summary>
        Protected Overridable Sub ParseResultSet(ByVal rs As ResultSet)
            Dim table As Table = rs.GetTable("budgets_" & m_ServiceId)
            If table IsNot Nothing AndAlso table.RowCount > 0 Then
                'are budgets on task level given
                If CBool(table.GetValue(0, "Project_BudgetPerTask")) Then
                    m_Project_BudgetPerTask = True
                    'is budget also on personnel level
                    If CBool(table.GetValue(0, "ProjectTask_BudgetPerPersonnel")) Then
                        ' At personnel level only the effective-hours budget comes from the
                        ' assignment; the accounted and clearable hours below still use the task
                        ' budget.
                        m_OverrunEffectiveHours = CDec(table.GetValue(0, "ProjectTaskPersonnel_Budget_Hours"))
                        Me.m_ProjectTask_BudgetPerPersonnel = True
                    Else
                        m_OverrunEffectiveHours = CDec(table.GetValue(0, "ProjectTask_Budget_Hours"))
                    End If
                    m_OverrunAccountedHours = CDec(table.GetValue(0, "ProjectTask_Budget_AccountedHours"))
                    m_OverrunClearableHours = CDec(table.GetValue(0, "ProjectTask_Budget_ClearableHours"))
                Else
                    'check if project is overrun
                    m_OverrunEffectiveHours = CDec(table.GetValue(0, "Project_Budget_Hours"))
                    m_OverrunAccountedHours = CDec(table.GetValue(0, "Project_Budget_AccountedHours"))
                    m_OverrunClearableHours = CDec(table.GetValue(0, "Project_Budget_ClearableHours"))
                End If
                ' Costs and revenue always use the project-level budgets, even when hours are
                ' budgeted per task.
                m_OverrunCosts = CDec(table.GetValue(0, "Project_BudgetInternal"))
                m_OverrunRevenue = CDec(table.GetValue(0, "Project_Budget"))
                ' A non-zero assignment ID means the left join found this employee on the task.
                m_EmployeeAssignedOnTask = CLng(table.GetValue(0, "ProjectTaskPersonnel_ID")) <> 0
                m_TaskEmployeeCount = CInt(table.GetValue(0, "TaskEmployeeCount"))
            End If

            'get un-cleared durations on project lvl
            table = rs.GetTable("services_" & m_ServiceId)
            ' One row per reporting currency; hours are summed across rows, while amounts are
            ' converted to the project currency before summing.
            If table IsNot Nothing AndAlso table.RowCount > 0 Then
                Dim netDurationForTask As Decimal = 0
                Dim netBillDurationForTask As Decimal = 0
                Dim netBillDurationClearableForTask As Decimal = 0
                Dim netAmountCostsForTask As Decimal = 0
                Dim netBillAmountCostsForTask As Decimal = 0

                For i As Integer = 0 To table.RowCount - 1
                    'get unbilled amount and duration for task 
                    If m_Project_BudgetPerTask Then
                        ' The booked-hours column must match the budget level. With a
                        ' per-personnel budget, only this employee's hours on this task are
                        ' subtracted from the employee's task budget.
                        If m_ProjectTask_BudgetPerPersonnel Then
                            'depending on hours given
                            netDurationForTask = netDurationForTask + CDec(table.GetValue(i, "Service_Quantity_ForTaskEmployee"))
                        Else
                            netDurationForTask = netDurationForTask + CDec(table.GetValue(i, "Service_Quantity_ForTask"))
                        End If

                        netBillDurationForTask = netBillDurationForTask + CDec(table.GetValue(i, "Service_Accounted_Quantity_ForTask"))
                        netBillDurationClearableForTask = netBillDurationClearableForTask + CDec(table.GetValue(i, "Service_Clearable_Quantity_ForTask"))
                    Else
                        'depending on hours given
                        netDurationForTask = netDurationForTask + CDec(table.GetValue(i, "Service_Quantity"))

                        netBillDurationForTask = netBillDurationForTask + CDec(table.GetValue(i, "Service_Accounted_Quantity"))
                        netBillDurationClearableForTask = netBillDurationClearableForTask + CDec(table.GetValue(i, "Service_Clearable_Quantity"))
                    End If

                    'get costs 
                    Dim reportingCurrencyId As Long = CLng(table.GetValue(i, "Service_Currency_ID"))
                    Dim costAmount As Decimal = CDec(table.GetValue(i, "Service_CostAmount"))
                    Dim clearableAmount As Decimal = CDec(table.GetValue(i, "Service_Clearable_Amount"))

                    ' add costs and costs cleared and not invoiced
                    netAmountCostsForTask = netAmountCostsForTask + ConvertToProjectCurrency(costAmount, reportingCurrencyId)
                    ' Revenue is reduced by the clearable amount, not by the cost amount.
                    netBillAmountCostsForTask = netBillAmountCostsForTask + ConvertToProjectCurrency(clearableAmount, reportingCurrencyId)
                Next

                ' check how other services reporeted processing durations
                m_OverrunEffectiveHours -= netDurationForTask
                ' Example: a task budget of 40 effective hours with 25 hours booked by other
                ' services leaves 15, and GetOverrunEffectiveHours(18) then returns 3.
                m_OverrunAccountedHours -= netBillDurationForTask
                m_OverrunClearableHours -= netBillDurationClearableForTask

                'check how other services impacted costs and revenue
                m_OverrunCosts -= netAmountCostsForTask
                m_OverrunRevenue -= netBillAmountCostsForTask
            End If
        End Sub

        ''' <summary>
        ''' Raised only from the LoadAsync continuation, and only when loading did not fault.
        ''' </summary>
        Public Event BudgetDataLoaded(sender As Object, e As EventArgs)

        Protected Sub RaiseBudgetLoadedEvent()
            RaiseEvent BudgetDataLoaded(Me, EventArgs.Empty)
        End Sub

        Protected m_Project_BudgetPerTask As Boolean
        Protected m_ProjectTask_BudgetPerPersonnel As Boolean
        Protected m_TaskEmployeeCount As Integer
        Protected m_EmployeeAssignedOnTask As Boolean

        Public Overridable ReadOnly Property IsReportingOnTaskAllowed() As Boolean
            Get
                ' When budgets are kept per task, a service without a task (ID 0) cannot be
                ' checked against any task budget, so reporting without a task is refused.
                Return Not (m_Project_BudgetPerTask AndAlso m_TaskId = 0)
            End Get
        End Property

        Public Overridable ReadOnly Property CanEmployeeReportOnTask As Boolean
            Get
                ' False only when a task is set, the task has at least one assigned person, and
                ' this employee is not among them; a task with no assignments is open to everyone.
                Return Not (m_TaskId <> 0 AndAlso m_TaskEmployeeCount > 0 AndAlso Not m_EmployeeAssignedOnTask)
            End Get
        End Property

        Public Overridable Function IsValidForTask(taskId As Long) As Boolean
            ' When budgets are per task, the loaded remainders belong to the loaded task only;
            ' without task budgets they are project-wide and fit any task.
            Return taskId = m_TaskId OrElse Not m_Project_BudgetPerTask
        End Function

        Public Overridable Function IsValidForEmployee(employeeId As Long) As Boolean
            ' An employee other than the loaded one can reuse these figures unless the budget goes
            ' down to personnel level.
            Return employeeId = m_EmployeeId OrElse Not m_Project_BudgetPerTask OrElse Not Me.m_ProjectTask_BudgetPerPersonnel
        End Function

        Protected m_OverrunEffectiveHours As Decimal
        Protected m_OverrunAccountedHours As Decimal
        Protected m_OverrunClearableHours As Decimal
        Protected m_OverrunCosts As Decimal
        Protected m_OverrunRevenue As Decimal

        ''' <summary>
        ''' Delegates the conversion to the calculator, so that each currency row can be added to
        ''' project-currency totals.
        ''' </summary>
        Protected Function ConvertToProjectCurrency(amount As Decimal, fromCurrencyId As Long) As Decimal
            If m_ProjectCurrencyCalculator Is Nothing Then Throw New InvalidOperationException("Project currency data should be initialized before the conversion to the project currency can be invoked")

            'convert to project currency
            Return m_ProjectCurrencyCalculator.ConvertToProjectCurrency(amount, fromCurrencyId)
        End Function

        Public Overridable Function GetOverrunEffectiveHours(amount As Decimal) As Decimal
            Return GetOverrun(m_OverrunEffectiveHours, amount)
        End Function

        Public Overridable Function GetOverrunAccountedHours(amount As Decimal) As Decimal
            Return GetOverrun(m_OverrunAccountedHours, amount)
        End Function

        Public Overridable Function GetOverrunClearableHours(amount As Decimal) As Decimal
            Return GetOverrun(m_OverrunClearableHours, amount)
        End Function

        Public Overridable Function GetOverrunCosts(amount As Decimal) As Decimal
            Return GetOverrun(m_OverrunCosts, amount)
        End Function

        Public Overridable Function GetOverrunRevenue(amount As Decimal) As Decimal
            Return GetOverrun(m_OverrunRevenue, amount)
        End Function

        ''' <summary>
        ''' Returns how far amount exceeds the remainder. For example, 15 left and 18 requested
        ''' gives 3, and -2 left (already overrun) with 5 requested gives 7. Any amount at or below
        ''' the remainder gives 0.
        ''' </summary>
        Protected Function GetOverrun(currentValue As Decimal, amount As Decimal) As Decimal
            'check if currently service is overrun
            If currentValue < amount Then
                Return amount - currentValue
            End If

            Return 0
        End Function
    End Class
End Namespace
