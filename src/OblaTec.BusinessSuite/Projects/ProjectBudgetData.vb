' Keeps the budget totals of one project for a budget diagram, and loads only the value groups a
' caller has asked for. Each group (task budgets, services, expenses, sales amounts, purchase
' amounts) has a load state; the ShouldBeLoaded setters change it, and AddQueries builds a SELECT
' only for groups in NotLoaded. LoadAsync runs the batch on a pool thread, and ParseResultSet
' writes the fields, converting money through the calculator set by SetCurrencyConversionData. The
' BudgetDataLoaded event is then raised on the constructing thread's synchronization context. Item
' change events from the portal application put loaded groups back to NotLoaded and trigger a
' throttled reload.
Namespace Projects
    ''' <summary>
    ''' Contains all project budget data used by the project budget diagram
    ''' </summary>
    Public Class ProjectBudgetData
        Implements IDisposable
        ''' <summary>
        ''' These GUIDs are compared with the business object GUID of a changed item in ItemChanged
        ''' to decide which loaded group is outdated; task and task-employee changes both invalidate
        ''' task budgets.
        ''' </summary>
        Private Const ProjectTaskBOGuid As String = "35b92f66-a54c-4fc5-adc1-47789c0ad549"
        Private Const ProjectTaskEmployeeBOGuid As String = "b3aba05e-00d8-4de0-af97-a5c690aa9e2c"
        Private Const ServiceBOGuid As String = "faf108a1-c9cc-4d42-9357-e8021cd5dad1"
        Private Const ExpenseBOGuid As String = "1d30186d-9b85-4f60-9bd6-d68241c3ef4a"

        ''' <summary>
        ''' Each group moves between three states: DoNotLoad (not wanted, values zeroed), NotLoaded
        ''' (wanted, a query is added on the next load) and Loaded (set by ParseResultSet once a
        ''' table with rows was read).
        ''' </summary>
        Protected m_TaskBudgetsState As BudgetValueLoadState
        Protected m_ServicesState As BudgetValueLoadState
        Protected m_ExpensesState As BudgetValueLoadState
        Protected m_SalesAmountsState As BudgetValueLoadState
        Protected m_PurchaseAmountsState As BudgetValueLoadState

        Protected m_ProjectId As Long
        ''' <summary>
        ''' Stays Nothing until SetCurrencyConversionData is called; any parse of services,
        ''' expenses, sales or purchase amounts then throws in ConvertToProjectCurrency.
        ''' </summary>
        Protected m_ProjectCurrencyCalculator As ProjectCurrencyCalculator
        Protected m_Portal As BW2Browser.Portal
        ''' <summary>
        ''' Holds the earliest time, in ticks, at which LoadAsync may start another load.
        ''' Date.MaxValue.Ticks marks a load that is running, so no new load starts until the
        ''' continuation writes a real time back. It starts at 0, so the first call always passes.
        ''' </summary>
        Protected m_EarliestNextLoadTicks As Long
        ''' <summary>
        ''' Scheduler on which the load continuation runs, so BudgetDataLoaded subscribers are
        ''' called on the thread that created this object.
        ''' </summary>
        Protected m_TaskScheduler As System.Threading.Tasks.TaskScheduler

        ''' <summary>
        ''' Must be called on a thread with a synchronization context, because
        ''' TaskScheduler.FromCurrentSynchronizationContext throws InvalidOperationException when
        ''' there is none. All groups start in DoNotLoad, so nothing is queried until a
        ''' ShouldBeLoaded setter is set to True.
        ''' </summary>
        Public Sub New(projectId As Long, portal As BW2Browser.Portal)
            m_ProjectId = projectId
            m_Portal = portal
            ' The same handler serves update, create and delete; the subscriptions keep this
            ' object reachable from the application until Dispose removes them.
            AddHandler m_Portal.Application.ItemUpdated, AddressOf ItemChanged
            AddHandler m_Portal.Application.ItemCreated, AddressOf ItemChanged
            AddHandler m_Portal.Application.ItemDelete, AddressOf ItemChanged
            m_TaskBudgetsState = BudgetValueLoadState.DoNotLoad
            m_ServicesState = BudgetValueLoadState.DoNotLoad
            m_ExpensesState = BudgetValueLoadState.DoNotLoad
            m_SalesAmountsState = BudgetValueLoadState.DoNotLoad
            m_PurchaseAmountsState = BudgetValueLoadState.DoNotLoad
            m_TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
        End Sub


        ''' <summary>
        ''' Replaces the calculator each time; call it before the first LoadAsync whenever a
        ''' money-bearing group is requested, because conversion happens while parsing on the
        ''' background thread.
        ''' </summary>
        Public Sub SetCurrencyConversionData(currencyId As Long, companyId As Long, rate As Decimal, inputRate As Decimal)
            m_ProjectCurrencyCalculator = New ProjectCurrencyCalculator(currencyId, companyId, rate, inputRate)
        End Sub
#Region " Budget Values to load or already loaded"

#Region "  Task Budget values"

        ''' <summary>
        ''' True only after ParseResultSet found at least one row in the task budget table; an empty
        ''' result leaves the state at NotLoaded.
        ''' </summary>
        Public ReadOnly Property AreTaskBudgetsLoaded As Boolean
            Get
                Return m_TaskBudgetsState = BudgetValueLoadState.Loaded
            End Get
        End Property

        ''' <summary>
        ''' True always sets NotLoaded, even from Loaded, which forces a fresh query on the next
        ''' LoadAsync. False sets DoNotLoad and zeroes values so the diagram shows nothing stale.
        ''' </summary>
        Public WriteOnly Property TaskBudgetsShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_TaskBudgetsState = BudgetValueLoadState.NotLoaded
                Else
                    ' Only the effective-hour and employee overrun values are zeroed here; the
                    ' accounted and clearable task values keep their last loaded numbers.
                    m_TaskBudgetsState = BudgetValueLoadState.DoNotLoad
                    m_TaskBudgetEffectiveHours = 0
                    m_TaskBudgetOverrunEffectiveHours = 0
                    m_TaskBudgetOverrunEffectiveHoursCount = 0
                    m_EmployeeBudgetOverrunEffectiveHours = 0
                    m_EmployeeBudgetOverrunEffectiveHoursCount = 0
                End If
            End Set
        End Property

#End Region

#Region " Service Values"

        Public ReadOnly Property AreServicesLoaded As Boolean
            Get
                Return m_ServicesState = BudgetValueLoadState.Loaded
            End Get
        End Property
        Public ReadOnly Property AreExpensessLoaded As Boolean
            Get
                Return m_ExpensesState = BudgetValueLoadState.Loaded
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as the task setter: True requests a (re)load, False stops loading and
        ''' zeroes all five service values.
        ''' </summary>
        Public WriteOnly Property ServicesShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_ServicesState = BudgetValueLoadState.NotLoaded
                Else
                    m_ServicesState = BudgetValueLoadState.DoNotLoad
                    m_ServiceAccountedHours = 0
                    m_ServiceClearableHours = 0
                    m_ServiceCosts = 0
                    m_ServiceEffectiveHours = 0
                    m_ServiceRevenue = 0
                End If
            End Set
        End Property

        ''' <summary>
        ''' False zeroes both expense values; True makes AddQueries include the expense select on
        ''' the next load.
        ''' </summary>
        Public WriteOnly Property ExpensesShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_ExpensesState = BudgetValueLoadState.NotLoaded
                Else
                    m_ExpensesState = BudgetValueLoadState.DoNotLoad
                    m_ExpenseCosts = 0
                    m_ExpenseRevenue = 0
                End If
            End Set
        End Property

#End Region

#Region " Sales amount  Values"
        Public ReadOnly Property AreSalesAmountsLoaded As Boolean
            Get
                Return m_SalesAmountsState = BudgetValueLoadState.Loaded
            End Get
        End Property

        ''' <summary>
        ''' Setting True only makes AddQueries add the invoice and offer selects; False zeroes both
        ''' sales amounts.
        ''' </summary>
        Public WriteOnly Property SalesAmountsShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_SalesAmountsState = BudgetValueLoadState.NotLoaded
                Else
                    m_SalesAmountsState = BudgetValueLoadState.DoNotLoad
                    m_SalesInvoicesAmount = 0
                    m_SalesOffersAmount = 0
                End If
            End Set
        End Property

#End Region

#Region " Purchase amount  Values"

        Public ReadOnly Property ArePurchaseAmountsLoaded As Boolean
            Get
                Return m_PurchaseAmountsState = BudgetValueLoadState.Loaded
            End Get
        End Property

        ''' <summary>
        ''' Setting True only makes AddQueries add the purchase invoice select; False zeroes the
        ''' purchase amount.
        ''' </summary>
        Public WriteOnly Property PurchaseAmountsShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_PurchaseAmountsState = BudgetValueLoadState.NotLoaded
                Else
                    m_PurchaseAmountsState = BudgetValueLoadState.DoNotLoad
                    m_PurchaseInvoicesAmount = 0
                End If
            End Set
        End Property

#End Region
#End Region

        Public ReadOnly Property ProjectId As Long
            Get
                Return m_ProjectId
            End Get
        End Property

        ''' <summary>
        ''' Throttled, single-flight load. Example: the first call reads 0, which is earlier than
        ''' now, swaps in MaxValue and starts a load; a second call during the load reads MaxValue
        ''' and returns. After the continuation writes now + 500 ms (5,000,000 ticks), a call 200 ms
        ''' later returns too, and one 600 ms later loads. A skipped call is not queued; groups
        ''' marked NotLoaded stay so, and the next successful call picks them up.
        ''' </summary>
        Public Overridable Sub LoadAsync()
            Dim loadTicks As Long = m_EarliestNextLoadTicks
            ' Checks before the CompareExchange, so a running load (MaxValue) or an unexpired
            ' throttle window returns without touching the field.
            If loadTicks < Date.Now.Ticks Then
                ' CompareExchange succeeds only if no other thread changed the value since it was
                ' read, so of two callers that both passed the time check, only one starts a load.
                If loadTicks = System.Threading.Interlocked.CompareExchange(m_EarliestNextLoadTicks, Date.MaxValue.Ticks, loadTicks) Then
                    ' LoadBudgetData runs on a thread pool thread; the fields it writes are read
                    ' by the diagram only after BudgetDataLoaded is raised.
                    System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                     'only load data for the loaded budget diagram
                                                                     LoadBudgetData()
                                                                 End Sub).ContinueWith(Sub()
                                                                                           ' ContinueWith without options runs whether the load
                                                                                           ' completed or faulted, so the event is raised and
                                                                                           ' the throttle is reset even if a query or a
                                                                                           ' conversion threw.
                                                                                           RaiseBudgetLoadedEvent()
                                                                                           ' Reopens loading 500 ms after completion; without
                                                                                           ' this write, the MaxValue marker would block every
                                                                                           ' later LoadAsync.
                                                                                           System.Threading.Interlocked.Exchange(m_EarliestNextLoadTicks, Date.Now.AddMilliseconds(500).Ticks)
                                                                                       End Sub, m_TaskScheduler)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds one database script from the requested groups, runs it as one batch and parses
        ''' the result; it is called from LoadAsync on a background thread.
        ''' </summary>
        Protected Overridable Sub LoadBudgetData()
            ' The Long is converted to Boolean, so a project id of 0 skips all queries, and the
            ' states and values stay as they are.
            If m_ProjectId Then
                Using dbs As BW2Browser.Database.DBScript = m_Portal.CreateDBScript()
                    ' The script holds only SELECT statements; automatic cache update and server
                    ' events are turned off for it.
                    dbs.AutomaticCacheUpdate = False
                    dbs.SuppressServerEvents = True
                    ' The order is needed: all selects must be added before Execute, and
                    ' ParseResultSet looks tables up by the same names AddQueries gave them.
                    AddQueries(dbs)
                    Dim rs As BW2Browser.Database.ResultSet = dbs.Execute()
                    ParseResultSet(rs)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Adds one named select per group in NotLoaded (two for sales). Names are a prefix plus
        ''' the project id, and they must match the names read in ParseResultSet exactly.
        ''' </summary>
        Protected Overridable Sub AddQueries(dbs As BW2Browser.Database.DBScript)
            If m_TaskBudgetsState = BudgetValueLoadState.NotLoaded Then
                Dim sql As String = m_Portal.TextElements.SQLReplacement("SQLTemplate.ProjectBudget.SelectTaskBudgetsWithOverruns")
                ' The template's [{Item_ID}] token is replaced with the project id before the text
                ' goes through StartItem.ReplaceSQL.
                sql = sql.Replace("[{Item_ID}]", m_ProjectId.ToString)
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, False, Nothing, False)
                dbs.AddSelect("taskbudgets_" & m_ProjectId, sql)
            End If

            If m_ServicesState = BudgetValueLoadState.NotLoaded Then
                Dim sql As String = m_Portal.TextElements.SQLReplacement("SQLTemplate.ProjectBudget.SelectServices")
                sql = sql.Replace("[{Item_ID}]", m_ProjectId.ToString)
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, False, Nothing, False)
                dbs.AddSelect("services_" & m_ProjectId, sql)
            End If

            If m_ExpensesState = BudgetValueLoadState.NotLoaded Then
                Dim sql As String = m_Portal.TextElements.SQLReplacement("SQLTemplate.ProjectBudget.SelectExpenses")
                sql = sql.Replace("[{Item_ID}]", m_ProjectId.ToString)
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, False, Nothing, False)
                dbs.AddSelect("expenses_" & m_ProjectId, sql)
            End If

            ' Sales invoices and offers are two separate selects under one state, each returning a
            ' single SUM of net amounts (total minus tax) in the base-currency columns.
            If m_SalesAmountsState = BudgetValueLoadState.NotLoaded Then
                Dim sql As String = "SELECT SUM("
                ' Documents in the first group count positive and all others negative; the WHERE
                ' clause limits rows to the first and second groups. Example: net 1000 in the
                ' first group and net 200 in the second give 1000 - 200 = 800.
                sql &= " (CASE WHEN SalesDocument_BOID IN ([{GetBusinessObjectGroupMemberIDs(66290d02-35d2-44c4-b41b-4be250008eb1)}]) THEN 1 ELSE -1 END) * "
                sql &= " (SalesDocument_AmountTotalBC - SalesDocument_AmountTaxBC)"
                sql &= ") FROM terpSalesDocuments"
                sql &= " WHERE SalesDocument_Project_ID = " & m_ProjectId
                sql &= " AND SalesDocument_Edit_Status_Dimension_ID IN ("
                ' Only documents in the Released or Closed edit status are summed.
                sql &= OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Released & ", " & OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Closed
                sql &= ") AND SalesDocument_BOID IN ([{GetBusinessObjectGroupMemberIDs(66290d02-35d2-44c4-b41b-4be250008eb1)}],"
                sql &= "[{GetBusinessObjectGroupMemberIDs(a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104)}])"
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, True, Nothing, False)
                dbs.AddSelect("salesinvoices_" & m_ProjectId, sql)

                ' Offers are summed only when Released, of the single business object resolved by
                ' GetItemIDbyGUID, and flagged as budget relevant.
                sql = "SELECT SUM(SalesDocument_AmountTotalBC - SalesDocument_AmountTaxBC) FROM terpSalesDocuments"
                sql &= " WHERE SalesDocument_Project_ID = " & m_ProjectId
                sql &= " AND SalesDocument_Edit_Status_Dimension_ID IN ("
                sql &= OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Released
                sql &= ") AND SalesDocument_BOID = " & m_Portal.GetItemIDbyGUID("eb55afa4-b8e9-4e7f-904a-01f8ed52baed")
                sql &= " AND SalesDocument_Offer_BudgetRelevant = 1"
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, True, Nothing, False)
                dbs.AddSelect("salesoffers_" & m_ProjectId, sql)
            End If

            ' Purchase invoices: net amounts of Released or Closed purchase documents in one
            ' business object group, summed in base currency.
            If m_PurchaseAmountsState = BudgetValueLoadState.NotLoaded Then
                Dim sql As String = "SELECT SUM(PurchaseDocument_AmountTotalBC - PurchaseDocument_AmountTaxBC) FROM terpPurchaseDocuments"
                sql &= " WHERE PurchaseDocument_Project_ID = " & m_ProjectId
                sql &= " AND PurchaseDocument_Edit_Status_Dimension_ID IN ("
                sql &= OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Released & ", " & OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Closed
                sql &= ") AND PurchaseDocument_BOID IN ([{GetBusinessObjectGroupMemberIDs(0c3e8197-97e8-4700-8c40-8b5be4c422b4)}])"
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, True, Nothing, False)
                dbs.AddSelect("purchaseinvoices_" & m_ProjectId, sql)
            End If
        End Sub

        ''' <summary>
        ''' Copies query results into the fields and marks groups as loaded. A group whose table is
        ''' absent or has no rows keeps its previous values and its state. Money is converted to the
        ''' project currency, so the calculator must be set first.
        ''' </summary>
        Protected Overridable Sub ParseResultSet(rs As BW2Browser.Database.ResultSet)
            Dim t As BW2Browser.Tools.Table

            t = rs.GetTable("taskbudgets_" & m_ProjectId)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                ' The task budget select returns one aggregated row; only row 0 is read, by column
                ' name.
                m_TaskBudgetEffectiveHours = CDec(t.GetValue(0, "ProjectTask_Budget_Hours"))
                m_TaskBudgetOverrunEffectiveHours = CDec(t.GetValue(0, "TaskEffectiveBudgetOverrun"))
                m_TaskBudgetOverrunEffectiveHoursCount = CInt(t.GetValue(0, "TaskEffectiveBudgetOverrunCount"))
                m_EmployeeBudgetOverrunEffectiveHours = CDec(t.GetValue(0, "EmployeeBudgetOverrun"))
                m_EmployeeBudgetOverrunEffectiveHoursCount = CInt(t.GetValue(0, "EmployeeBudgetOverrunCount"))
                m_TaskBudgetAccountedHours = CDec(t.GetValue(0, "ProjectTask_Budget_AccountedHours"))
                m_TaskBudgetOverrunAccountedHours = CDec(t.GetValue(0, "TaskAccountedBudgetOverrun"))
                m_TaskBudgetOverrunAccountedHoursCount = CInt(t.GetValue(0, "TaskAccountedBudgetOverrunCount"))
                m_TaskBudgetClearableHours = CDec(t.GetValue(0, "ProjectTask_Budget_ClearableHours"))
                m_TaskBudgetOverrunClearableHours = CDec(t.GetValue(0, "TaskClearableBudgetOverrun"))
                m_TaskBudgetOverrunClearableHoursCount = CInt(t.GetValue(0, "TaskClearableBudgetOverrunCount"))
                ' State becomes Loaded only after every column was read; if a cast throws, the
                ' group stays NotLoaded.
                m_TaskBudgetsState = BudgetValueLoadState.Loaded
            End If

            t = rs.GetTable("services_" & m_ProjectId)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                ' Totals build up in locals and are copied to the fields after the loop, so
                ' readers never see a half-summed value.
                Dim ServiceEffectiveHours As Decimal = 0
                Dim ServiceAccountedHours As Decimal = 0
                Dim ServiceClearableHours As Decimal = 0
                Dim CostAmount As Decimal = 0
                Dim RevenueAmount As Decimal = 0
                For i As Integer = 0 To t.RowCount - 1
                    ServiceEffectiveHours += CDec(t.GetValue(i, "Service_Quantity"))
                    ServiceAccountedHours += CDec(t.GetValue(i, "Service_Accounted_Quantity"))
                    ServiceClearableHours += CDec(t.GetValue(i, "Service_Clearable_Quantity"))
                    ' Each row is converted with its own currency before summing. Example: 100 in
                    ' currency A plus 50 in currency B add up to convert(100, A) + convert(50, B).
                    Dim currencyID As Long = CLng(t.GetValue(i, "Service_Currency_ID"))
                    Dim costAmountRow As Decimal = CDec(t.GetValue(i, "Service_CostAmount"))
                    Dim revenueAmountRow As Decimal = CDec(t.GetValue(i, "Service_Clearable_Amount"))
                    CostAmount += ConvertToProjectCurrency(costAmountRow, currencyID)
                    RevenueAmount += ConvertToProjectCurrency(revenueAmountRow, currencyID)
                Next
                m_ServiceEffectiveHours = ServiceEffectiveHours
                m_ServiceAccountedHours = ServiceAccountedHours
                m_ServiceClearableHours = ServiceClearableHours
                m_ServiceCosts = CostAmount
                m_ServiceRevenue = RevenueAmount
                ' A project with no service rows never reaches this line, so its services stay
                ' NotLoaded and are queried again on each load.
                m_ServicesState = BudgetValueLoadState.Loaded
            End If

            t = rs.GetTable("expenses_" & m_ProjectId)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                Dim CostAmount As Decimal = 0
                Dim RevenueAmount As Decimal = 0
                For i As Integer = 0 To t.RowCount - 1
                    ' Expense rows are read with the same column names as service rows and
                    ' converted per row in the same way; expense hours are not summed.
                    Dim currencyID As Long = CLng(t.GetValue(i, "Service_Currency_ID"))
                    Dim costAmountRow As Decimal = CDec(t.GetValue(i, "Service_CostAmount"))
                    Dim revenueAmountRow As Decimal = CDec(t.GetValue(i, "Service_Clearable_Amount"))
                    CostAmount += ConvertToProjectCurrency(costAmountRow, currencyID)
                    RevenueAmount += ConvertToProjectCurrency(revenueAmountRow, currencyID)
                Next
                m_ExpenseCosts = CostAmount
                m_ExpenseRevenue = RevenueAmount
                m_ExpensesState = BudgetValueLoadState.Loaded
            End If

            t = rs.GetTable("salesinvoices_" & m_ProjectId)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                ' The single SUM in base currency is converted from the base currency's id to the
                ' project currency.
                Dim dec = CDec(t.GetValue(0, 0))
                m_SalesInvoicesAmount = ConvertToProjectCurrency(dec, Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id)
            End If

            t = rs.GetTable("salesoffers_" & m_ProjectId)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                Dim dec = CDec(t.GetValue(0, 0))
                m_SalesOffersAmount = ConvertToProjectCurrency(dec, Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id)
            End If

            t = rs.GetTable("purchaseinvoices_" & m_ProjectId)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                Dim dec = CDec(t.GetValue(0, 0))
                m_PurchaseInvoicesAmount = ConvertToProjectCurrency(dec, Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id)
            End If
        End Sub

        ''' <summary>
        ''' Throws InvalidOperationException when SetCurrencyConversionData was never called;
        ''' otherwise the conversion is left to the calculator.
        ''' </summary>
        Protected Function ConvertToProjectCurrency(amount As Decimal, fromCurrencyId As Long) As Decimal
            If m_ProjectCurrencyCalculator Is Nothing Then Throw New System.InvalidOperationException("Project currency data should be initialized before the conversion to the project currency can be invoked")
            Return m_ProjectCurrencyCalculator.ConvertToProjectCurrency(amount, fromCurrencyId)
        End Function

        ''' <summary>
        ''' Raised after every load attempt, on the scheduler captured in the constructor, including
        ''' attempts that failed.
        ''' </summary>
        Public Event BudgetDataLoaded(sender As Object, e As EventArgs)

        Protected Sub RaiseBudgetLoadedEvent()
            RaiseEvent BudgetDataLoaded(Me, EventArgs.Empty)
        End Sub

        '' Budget Data to be displayed

#Region " Properties to Get Data"

        ''' <summary>
        ''' Task budget results, written by ParseResultSet on the background thread and read through
        ''' the properties below.
        ''' </summary>
        Protected m_TaskBudgetEffectiveHours As Decimal
        Protected m_TaskBudgetOverrunEffectiveHours As Decimal
        Protected m_TaskBudgetOverrunEffectiveHoursCount As Integer
        Protected m_EmployeeBudgetOverrunEffectiveHours As Decimal
        Protected m_EmployeeBudgetOverrunEffectiveHoursCount As Integer
        Protected m_TaskBudgetAccountedHours As Decimal
        Protected m_TaskBudgetOverrunAccountedHours As Decimal
        Protected m_TaskBudgetOverrunAccountedHoursCount As Integer
        Protected m_TaskBudgetClearableHours As Decimal

        Protected m_TaskBudgetOverrunClearableHours As Decimal
        Protected m_TaskBudgetOverrunClearableHoursCount As Integer
        Public ReadOnly Property TaskBudgetEffectiveHours As Decimal
            Get
                Return m_TaskBudgetEffectiveHours
            End Get
        End Property

        Public ReadOnly Property TaskBudgetOverrunEffectiveHours As Decimal
            Get
                Return m_TaskBudgetOverrunEffectiveHours
            End Get
        End Property

        ''' <summary>
        ''' Count of tasks with effective budget overrun
        ''' </summary>
        Public ReadOnly Property TaskBudgetOverrunEffectiveHoursCount As Integer
            Get
                Return m_TaskBudgetOverrunEffectiveHoursCount
            End Get
        End Property

        Public ReadOnly Property EmployeeBudgetOverrunEffectiveHours As Decimal
            Get
                Return m_EmployeeBudgetOverrunEffectiveHours
            End Get
        End Property

        Public ReadOnly Property EmployeeBudgetOverrunEffectiveHoursCount As Integer
            Get
                Return m_EmployeeBudgetOverrunEffectiveHoursCount
            End Get
        End Property

        Public ReadOnly Property TaskBudgetAccountedHours As Decimal
            Get
                Return m_TaskBudgetAccountedHours
            End Get
        End Property

        Public ReadOnly Property TaskBudgetOverrunAccountedHours As Decimal
            Get
                Return m_TaskBudgetOverrunAccountedHours
            End Get
        End Property

        ''' <summary>
        ''' Count of tasks with accounted budget overrun
        ''' </summary>
        Public ReadOnly Property TaskBudgetOverrunAccountedHoursCounter As Decimal
            Get
                ' The count is stored as Integer but exposed as Decimal.
                Return New Decimal(m_TaskBudgetOverrunAccountedHoursCount)
            End Get
        End Property

        Public ReadOnly Property TaskBudgetClearableHours As Decimal
            Get
                Return m_TaskBudgetClearableHours
            End Get
        End Property

        Public ReadOnly Property TaskBudgetOverrunClearableHours As Decimal
            Get
                Return m_TaskBudgetOverrunClearableHours
            End Get
        End Property

        ''' <summary>
        ''' Count of tasks with clearable budget overrun
        ''' </summary>
        Public ReadOnly Property TaskBudgetOverrunClearableHoursCounter As Decimal
            Get
                Return New Decimal(m_TaskBudgetOverrunClearableHoursCount)
            End Get
        End Property

        ''' <summary>
        ''' Service and expense results; the money values are already in the project currency.
        ''' </summary>
        Protected m_ServiceEffectiveHours As Decimal
        Protected m_ServiceAccountedHours As Decimal
        Protected m_ServiceClearableHours As Decimal
        Protected m_ServiceCosts As Decimal
        Protected m_ServiceRevenue As Decimal
        Protected m_ExpenseCosts As Decimal
        Protected m_ExpenseRevenue As Decimal
        Public ReadOnly Property ServiceEffectiveHours As Decimal
            Get
                Return m_ServiceEffectiveHours
            End Get
        End Property

        Public ReadOnly Property ServiceAccountedHours As Decimal
            Get
                Return m_ServiceAccountedHours
            End Get
        End Property

        Public ReadOnly Property ServiceClearableHours As Decimal
            Get
                Return m_ServiceClearableHours
            End Get
        End Property

        Public ReadOnly Property ServiceCosts As Decimal
            Get
                Return m_ServiceCosts
            End Get
        End Property

        Public ReadOnly Property ServiceRevenue As Decimal
            Get
                Return m_ServiceRevenue
            End Get
        End Property

        Public ReadOnly Property ExpenseCosts As Decimal
            Get
                Return m_ExpenseCosts
            End Get
        End Property

        Public ReadOnly Property ExpenseRevenue As Decimal
            Get
                Return m_ExpenseRevenue
            End Get
        End Property

        ''' <summary>
        ''' Sales and purchase sums, in the project currency.
        ''' </summary>
        Protected m_SalesInvoicesAmount As Decimal
        Protected m_SalesOffersAmount As Decimal
        Protected m_PurchaseInvoicesAmount As Decimal
        Public ReadOnly Property SalesInvoicesAmount As Decimal
            Get
                Return m_SalesInvoicesAmount
            End Get
        End Property

        Public ReadOnly Property SalesOffersAmounts As Decimal
            Get
                Return m_SalesOffersAmount
            End Get
        End Property


        Public ReadOnly Property PurchaseInvoicesAmounts As Decimal
            Get
                Return m_PurchaseInvoicesAmount
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Handles ItemUpdated, ItemCreated, ItemDelete events
        ''' </summary>
        Private Sub ItemChanged(ItemID As Long, boi As BW2Browser.Infos.BusinessObjectInfo)
            ' Only groups in Loaded are reset to NotLoaded and reloaded; groups in DoNotLoad are
            ' ignored, and NotLoaded ones are already waiting for a load. If the throttle blocks
            ' the LoadAsync call, the NotLoaded mark is kept for the next call.
            Select Case boi.GUID
                Case ProjectTaskBOGuid, ProjectTaskEmployeeBOGuid
                    If m_TaskBudgetsState = BudgetValueLoadState.Loaded Then
                        'mark task budget as outdated
                        m_TaskBudgetsState = BudgetValueLoadState.NotLoaded
                        LoadAsync()
                    End If
                Case ServiceBOGuid
                    If m_ServicesState = BudgetValueLoadState.Loaded Then
                        'mark service budget as outdated
                        m_ServicesState = BudgetValueLoadState.NotLoaded
                        LoadAsync()
                    End If
                Case ExpenseBOGuid
                    If m_ExpensesState = BudgetValueLoadState.Loaded Then
                        'mark expense budget as outdated
                        m_ExpensesState = BudgetValueLoadState.NotLoaded
                        LoadAsync()
                    End If
            End Select
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean

        ''' <summary>
        ''' Only Dispose(True) removes the three application handlers; after that, item changes no
        ''' longer reach this object.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    RemoveHandler m_Portal.Application.ItemUpdated, AddressOf ItemChanged
                    RemoveHandler m_Portal.Application.ItemCreated, AddressOf ItemChanged
                    RemoveHandler m_Portal.Application.ItemDelete, AddressOf ItemChanged
                End If
            End If
            ' Set outside the disposing check, so even Dispose(False) marks the object disposed
            ' and a later Dispose(True) no longer removes the handlers.
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Standard dispose pattern: releases the handlers, then suppresses finalization.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
