' Keeps budget figures for one task in two parts, employee budgets and services, each with its own
' load state, and refreshes them in the background. LoadAsync runs LoadBudgetData on a worker
' task, which asks AddQueries for one select per part marked NotLoaded, executes them in one
' script and hands the result to ParseResultSet. A continuation on the constructor's
' synchronization context then raises BudgetDataLoaded and reopens the load gate kept in
' m_EarliestNextLoadTicks. ItemChanged, wired to the application's item events in the constructor
' and unwired by Dispose, marks a part stale when an item of its business object type changes.
Imports System.Threading
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Projects
    Public Class TaskBudgetData
        Implements IDisposable

        ''' <summary>
        ''' Compared with the business object GUID in ItemChanged to tell which part an item event
        ''' affects; other types are ignored.
        ''' </summary>
        Private Const ProjectTaskEmployeeBOGuid = "b3aba05e-00d8-4de0-af97-a5c690aa9e2c"
        Private Const ServiceBOGuid = "faf108a1-c9cc-4d42-9357-e8021cd5dad1"

        ''' <summary>
        ''' Each part is DoNotLoad, NotLoaded or Loaded; only NotLoaded parts are queried, and
        ''' ItemChanged reacts only to Loaded or NotLoaded.
        ''' </summary>
        Protected m_EmployeeBudgetsState As BudgetValueLoadState
        Protected m_ServicesState As BudgetValueLoadState
        Protected m_TaskId As Int64
        Protected m_Portal As Portal
        ''' <summary>
        ''' Load gate in DateTime ticks: LoadAsync starts only when this lies in the past. It holds
        ''' MaxValue while a load runs and otherwise the earliest time the next load may start; 0
        ''' means open.
        ''' </summary>
        Protected m_EarliestNextLoadTicks As Int64
        Private m_TaskScheduler As TaskScheduler
        ''' <summary>
        ''' Set by ItemChanged when a change arrives while the part is NotLoaded; AddQueries clears
        ''' it as the query is built, so a set flag after loading means the result may be stale.
        ''' </summary>
        Private m_EmployeeBudgetsChanged As Boolean
        Private m_ServicesChanged As Boolean

        Public ReadOnly Property AreEmployeeBudgetsLoaded As Boolean
            Get
                Return m_EmployeeBudgetsState = BudgetValueLoadState.Loaded
            End Get
        End Property

        ''' <summary>
        ''' True only marks the part for the next load and starts none; False stops loading and
        ''' resets the employee figures to 0, not Nothing.
        ''' </summary>
        Public WriteOnly Property EmployeeBudgetsShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_EmployeeBudgetsState = BudgetValueLoadState.NotLoaded
                Else
                    m_EmployeeBudgetsState = BudgetValueLoadState.DoNotLoad
                    m_EmployeeBudgetEffectiveHours = 0
                    m_EmployeeBudgetOverrunEffectiveHours = 0
                    m_EmployeeBudgetOverrunEffectiveHoursCount = 0
                End If
            End Set
        End Property

        Public ReadOnly Property AreServicesLoaded As Boolean
            Get
                Return m_ServicesState = BudgetValueLoadState.Loaded
            End Get
        End Property

        ''' <summary>
        ''' False resets the service figures; the two non-nullable ones become 0 through Nothing.
        ''' </summary>
        Public WriteOnly Property ServicesShouldBeLoaded As Boolean
            Set(value As Boolean)
                If value Then
                    m_ServicesState = BudgetValueLoadState.NotLoaded
                Else
                    m_ServicesState = BudgetValueLoadState.DoNotLoad
                    m_ServiceAccountedHours = Nothing
                    m_ServiceClearableHours = Nothing
                    m_ServiceEffectiveHours = 0
                End If
            End Set
        End Property

        Public ReadOnly Property TaskId As Long
            Get
                Return m_TaskId
            End Get
        End Property

        ''' <summary>
        ''' Must run on a thread with a synchronization context, since
        ''' TaskScheduler.FromCurrentSynchronizationContext throws otherwise; that context later
        ''' runs every load continuation and BudgetDataLoaded handler. Services start NotLoaded,
        ''' employee budgets DoNotLoad until EmployeeBudgetsShouldBeLoaded is set.
        ''' </summary>
        Public Sub New(ByVal taskId As Int64, ByVal portal As Portal)
            m_TaskId = taskId
            m_Portal = portal
            AddHandler m_Portal.Application.ItemUpdated, AddressOf ItemChanged
            AddHandler m_Portal.Application.ItemCreated, AddressOf ItemChanged
            AddHandler m_Portal.Application.ItemDelete, AddressOf ItemChanged
            m_EmployeeBudgetsState = BudgetValueLoadState.DoNotLoad
            m_ServicesState = BudgetValueLoadState.NotLoaded
            m_TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
        End Sub

        Public Overridable Sub LoadAsync()
            Dim changeTicks = m_EarliestNextLoadTicks
            ' The gate is read once, and CompareExchange closes it to MaxValue only if no other
            ' caller changed it meanwhile, so one load runs at a time. Example: gate 0, the first
            ' call swaps in MaxValue and starts; a second call during the load sees MaxValue, not
            ' below now, and returns. After a load the gate is now plus 500 ms, and a call inside
            ' that window is dropped without retry, leaving any NotLoaded part for a later call.
            If changeTicks < System.DateTime.Now.Ticks AndAlso changeTicks = Interlocked.CompareExchange(m_EarliestNextLoadTicks, DateTime.MaxValue.Ticks, changeTicks) Then
                ' The continuation is scheduled on the captured scheduler, so event handlers and
                ' the gate update run on the constructor's context.
                Task.Factory.StartNew(Sub() LoadBudgetData()).ContinueWith(Sub(t As Task)
                                                                               If t.Exception Is Nothing Then
                                                                                   RaiseBudgetLoadedEvent()
                                                                               Else
                                                                                   m_Portal.Trace.Log(t.Exception, Me)
                                                                               End If
                                                                               ' The event is raised only after a successful load, before the gate reopens. A
                                                                               ' continuation without options also runs when
                                                                               ' LoadBudgetData fails. A part changed during a
                                                                               ' successful load is loaded again at once.
                                                                               If t.Exception Is Nothing AndAlso ((m_EmployeeBudgetsChanged AndAlso m_EmployeeBudgetsState = BudgetValueLoadState.NotLoaded) OrElse (m_ServicesChanged AndAlso m_ServicesState = BudgetValueLoadState.NotLoaded)) Then
                                                                                   ' Reopening at 0 lets the recursive LoadAsync pass
                                                                                   ' its check at once.
                                                                                   Interlocked.Exchange(m_EarliestNextLoadTicks, 0)
                                                                                   LoadAsync()
                                                                               Else
                                                                                   ' Also reached after a failed load, so a failure
                                                                                   ' still reopens the gate after 500 ms.
                                                                                   Interlocked.Exchange(m_EarliestNextLoadTicks, DateTime.Now.AddMilliseconds(500).Ticks)
                                                                               End If
                                                                           End Sub, m_TaskScheduler)
            End If
        End Sub

        Protected Overridable Sub LoadBudgetData()
            ' A task ID of 0 queries nothing, yet the continuation still treats the load as a
            ' success and raises BudgetDataLoaded.
            If m_TaskId <> 0 Then
                Dim rs As ResultSet
                Using dbs As DBScript = m_Portal.CreateDBScript
                    dbs.AutomaticCacheUpdate = False
                    dbs.SuppressServerEvents = True
                    ' If no part is NotLoaded, no select is added and the script runs without
                    ' queries.
                    AddQueries(dbs)
                    rs = dbs.Execute
                End Using
                ' Parsing happens on the worker thread, after the script is disposed.
                ParseResultSet(rs)

            End If
        End Sub

        Protected Overridable Sub AddQueries(ByVal dbs As DBScript)
            If m_EmployeeBudgetsState = BudgetValueLoadState.NotLoaded Then
                ' The template's [{Item_ID}] placeholder takes the task ID before the text passes
                ' through StartItem.ReplaceSQL.
                Dim sql As String = m_Portal.TextElements.SQLReplacement("SQLTemplate.TaskBudget.SelectEmployeeBudgetsWithOverruns")
                sql = sql.Replace("[{Item_ID}]", m_TaskId.ToString)
                sql = m_Portal.Application.StartItem.ReplaceSQL(sql, False, Nothing, False)
                ' Cleared before the select is added, so a change reported from here on sets it
                ' again and ParseResultSet keeps the part NotLoaded.
                m_EmployeeBudgetsChanged = False
                ' Result names carry the task ID and must match the names read in ParseResultSet.
                dbs.AddSelect("employeebudget_" & m_TaskId, sql)
            End If

            If m_ServicesState = BudgetValueLoadState.NotLoaded Then
                Dim sqlServices As String = m_Portal.TextElements.SQLReplacement("SQLTemplate.TaskBudget.SelectServices")
                sqlServices = sqlServices.Replace("[{Item_ID}]", m_TaskId.ToString)
                sqlServices = m_Portal.Application.StartItem.ReplaceSQL(sqlServices, False, Nothing, False)
                m_ServicesChanged = False
                dbs.AddSelect("services_" & m_TaskId, sqlServices)
            End If

        End Sub

        Protected Overridable Sub ParseResultSet(ByVal rs As ResultSet)
            ' Only the first row is read; a missing or empty table leaves the fields and state as
            ' they were, so the part stays NotLoaded.
            Dim table As Table = rs.GetTable("employeebudget_" & m_TaskId)
            If table IsNot Nothing AndAlso table.RowCount > 0 Then
                m_EmployeeBudgetEffectiveHours = CType(table.GetValue(0, "ProjectTaskPersonnel_Budget_Hours"), Decimal)
                m_EmployeeBudgetOverrunEffectiveHours = CType(table.GetValue(0, "EmployeeBudgetOverrun"), Decimal)
                m_EmployeeBudgetOverrunEffectiveHoursCount = CType(table.GetValue(0, "EmployeeBudgetOverrunCount"), Integer)
                ' If a change arrived during the load, the new values are kept but the part stays
                ' NotLoaded, which makes the continuation load again.
                If Not m_EmployeeBudgetsChanged Then
                    m_EmployeeBudgetsState = BudgetValueLoadState.Loaded
                End If
            End If

            table = rs.GetTable("services_" & m_TaskId)
            If table IsNot Nothing AndAlso table.RowCount > 0 Then
                m_ServiceEffectiveHours = CType(table.GetValue(0, "Service_Quantity"), Decimal)
                m_ServiceAccountedHours = CType(table.GetValue(0, "Service_Accounted_Quantity"), Decimal)
                m_ServiceClearableHours = CType(table.GetValue(0, "Service_Clearable_Quantity"), Decimal)
                If Not m_ServicesChanged Then
                    m_ServicesState = BudgetValueLoadState.Loaded
                End If
            End If
        End Sub

        Private Sub RaiseBudgetLoadedEvent()
            RaiseEvent BudgetDataLoaded(Me, EventArgs.Empty)
        End Sub

        Public Event BudgetDataLoaded(ByVal sender As Object, ByVal e As EventArgs)

        Protected m_EmployeeBudgetEffectiveHours As Decimal?
        Public ReadOnly Property EmployeeBudgetEffectiveHours() As Decimal?
            Get
                Return m_EmployeeBudgetEffectiveHours
            End Get
        End Property

        Protected m_EmployeeBudgetOverrunEffectiveHours As Decimal?
        Public ReadOnly Property EmployeeBudgetOverrunEffectiveHours() As Decimal?
            Get
                Return m_EmployeeBudgetOverrunEffectiveHours
            End Get
        End Property

        Protected m_EmployeeBudgetOverrunEffectiveHoursCount As Integer?
        Public ReadOnly Property EmployeeBudgetOverrunEffectiveHoursCount() As Integer?
            Get
                Return m_EmployeeBudgetOverrunEffectiveHoursCount
            End Get
        End Property

        Protected m_ServiceEffectiveHours As Decimal?
        Public ReadOnly Property ServiceEffectiveHours() As Decimal?
            Get
                Return m_ServiceEffectiveHours
            End Get
        End Property

        ''' <summary>
        ''' Unlike the nullable figures, this and ServiceClearableHours read 0 before any load.
        ''' </summary>
        Protected m_ServiceAccountedHours As Decimal
        Public ReadOnly Property ServiceAccountedHours() As Decimal
            Get
                Return m_ServiceAccountedHours
            End Get
        End Property

        Protected m_ServiceClearableHours As Decimal
        Public ReadOnly Property ServiceClearableHours As Decimal
            Get
                Return m_ServiceClearableHours
            End Get
        End Property

        ''' <summary>
        ''' Reacts to every item created, updated or deleted in the application, whatever task it
        ''' belongs to; ItemID is not used. A part in DoNotLoad ignores the event.
        ''' </summary>
        Private Sub ItemChanged(ItemID As Long, boi As Infos.BusinessObjectInfo)
            Select Case boi.GUID
                Case ProjectTaskEmployeeBOGuid
                    ' Marking the part NotLoaded before LoadAsync lets AddQueries include it.
                    If m_EmployeeBudgetsState = BudgetValueLoadState.Loaded Then
                        m_EmployeeBudgetsState = BudgetValueLoadState.NotLoaded
                        LoadAsync()
                    ElseIf m_EmployeeBudgetsState = BudgetValueLoadState.NotLoaded Then
                        ' A running load keeps this part NotLoaded so the next load asks again.
                        m_EmployeeBudgetsChanged = True
                    End If
                Case ServiceBOGuid
                    If m_ServicesState = BudgetValueLoadState.Loaded Then
                        m_ServicesState = BudgetValueLoadState.NotLoaded
                        LoadAsync()
                    ElseIf m_ServicesState = BudgetValueLoadState.NotLoaded Then
                        m_ServicesChanged = True
                    End If
            End Select
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' Pour détecter les appels redondants

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Handlers are removed only on the disposing path; while they stay attached the
            ' application's events keep this instance reachable and keep calling ItemChanged. A
            ' second call does nothing.
            If Not disposedValue Then
                If disposing Then
                    RemoveHandler m_Portal.Application.ItemUpdated, AddressOf ItemChanged
                    RemoveHandler m_Portal.Application.ItemCreated, AddressOf ItemChanged
                    RemoveHandler m_Portal.Application.ItemDelete, AddressOf ItemChanged
                End If
            End If
            disposedValue = True
        End Sub

        ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Remettez le code de nettoyage dans la fonction Dispose(disposing As Boolean) ci-dessus.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
