' Fills the project-details gantt chart with the project, its tasks, subprojects and milestones,
' and the calendar appointments linked to the project, and reloads it when task items change.
' LoadData runs one DB script with two selects and builds gantt items, resource rows and task
' dependencies. It then lets TaskDisposition recalculate summary dates from the same tasks table
' through the nested GanttLoader, and copies those dates back onto the items. HandleUpdate listens
' to application events through the WithEvents field and refreshes the chart only for task
' objects. Dispose drops that field, which detaches the handlers.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Controls.Gantt
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Projects.Disposition
Imports Nortavex.ObjectModel
Imports Nortavex.Business

Namespace Projects
Public Class ProjectDetailsGanttController
    Inherits GanttController

    Private WithEvents m_Application As OblaTec.BW2Browser.Application


    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal biOwner As BusinessItem)
        ' The base constructor already resolves the task and subproject object ids and sets the
        ' display mode, so the next line repeats that setting.
        MyBase.New(biOwner)

        Dim gantt As GanttControl = Me.TargetControl
        gantt.DisplayMode = DisplayMode.ProjectsAndSubprojects
        gantt.FetchDataOnlyOnce = True


        ' Assigning the WithEvents field is what connects HandleUpdate to the application's item
        ' events.
        m_Application = biOwner.Application
    End Sub

    ''' <summary>
    ''' Name of this project details gantt chart
    ''' </summary>
    Public Overrides ReadOnly Property GanttControlName As String
        Get
            ' TargetControl looks the control up on the owner's host by this name.
            Return "ProjectGanttControl"
        End Get
    End Property

    ''' <summary>
    ''' Override LoadData to load the activities specific for this project
    ''' </summary>
    Public Overrides Sub LoadData(ByVal refreshingData As Nortavex.Controls.Gantt.GanttControl.RefreshingData)
        '1° tasks ophalen van het huidig project
        '2° appointments ophalen van het huidige project
        Dim colItems As New List(Of GanttItem)
        ' Each task with a previous task adds one dependency; appointments never add any.
        Dim colDependencies As New List(Of GanttItemDependency)
        ' Resource rows form the tree shown on the chart: the project first, then one row per
        ' task. Appointments get no resource row of their own.
        Dim colResourceItems As New List(Of GanttResourceItem)

        'project maken
        Dim rootItem As New GanttItem(m_biOwner.ID, GanttItemType.Project)
        rootItem.Title = m_biOwner.Properties("Project_Name").Value
        rootItem.StartDate = CDate(m_biOwner.Properties("Project_DateStart").Value)
        rootItem.EndDate = CDate(m_biOwner.Properties("Project_DateEnd").Value)
        colItems.Add(rootItem)

        ' The project row has parent 0 and order 0. Tasks without a parent are hung under
        ' rootItem.Id.
        colResourceItems.Add(GanttResourceItem.CreateFromGanttItem(rootItem, 0, 0))

        Using script As DBScript = m_biOwner.Portal.CreateDBScript()
            script.AutomaticCacheUpdate = False
            Dim filterString As String = Nothing
            ' Filter SQL is built only when the toolbar has active filters, and it is applied to
            ' the appointments select only, never to tasks.
            If (refreshingData.Filters IsNot Nothing AndAlso refreshingData.Filters.Count > 0) Then
                ' The key must match the one returned by GetFilterKeys.
                filterString = TargetControl.FilterToolbar.SelectedFiltersSQL("Gantt:Timeline:Activity_ID")
            End If

            Dim sbScript As New System.Text.StringBuilder()
            'Tasks
            sbScript.AppendLine("SELECT ProjectTask_ID, ProjectTask_BOID, ProjectTask_Parent_ProjectTask_ID, ProjectTask_Previous_ProjectTask_ID")
            sbScript.Append(", ProjectTask_Name, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTask_Milestone, ProjectTask_Status_Dimension_ID")
            sbScript.AppendLine(", Dimension_CustomInteger01, ProjectTask_NodeOrder")
            ' LEFT JOIN keeps tasks that have no status dimension row.
            sbScript.AppendLine(" FROM terpProjectsTasks LEFT JOIN terpDimensions ON Dimension_ID = ProjectTask_Status_Dimension_ID")
            ' The owner's numeric ID is appended directly into the SQL.
            sbScript.Append(" WHERE ProjectTask_Project_ID = ").Append(m_biOwner.ID)

            script.AddSelect("tasks", sbScript.ToString)

            'Appointments
            Dim sbScript2 As New Text.StringBuilder
            sbScript2.Append("[{SQLTemplate.Activities.SelectCalendar}]")
            ' The [{...}] placeholders are resolved by ReplaceSQL before the select is added. Rows
            ' with a null show-time-as value or one fixed value are dropped. A second fixed value
            ' is kept only when the current user is assignee or assigner.
            sbScript2.Append(" WHERE Activity_ShowTimeAs_Dimension_ID <> [{GetItemIDbyGuid(175af1c0-58c1-4bb7-af50-bb17795ab947)}] AND Activity_ShowTimeAs_Dimension_ID IS NOT NULL")
            sbScript2.Append(" AND (Activity_ShowTimeAs_Dimension_ID <> [{GetItemIDbyGuid(7a130ee1-6f0a-4acd-9aa3-bca50f8ce26b)}] OR (Activity_AssignedTo_Personnel_ID = [{CurrentUser.User_ID}] OR Activity_AssignedFrom_Personnel_ID =  [{CurrentUser.User_ID}] ))")
            ' Restricts activities to the one object type looked up by GUID.
            sbScript2.Append(" AND Activity_BOID = ").Append(m_biOwner.Portal.GetItemIDbyGUID("7dd6f515-f455-4549-8a74-b4e4f8576d69"))
            sbScript2.Append(" AND Activity_Project_ID = ").Append(m_biOwner.ID)

            ' An empty or Nothing filter string adds no clause.
            If Not String.IsNullOrEmpty(filterString) Then
                sbScript2.Append(" AND ").AppendLine(filterString)
            End If

            'appointments ophalen
            script.AddSelect("appointments", m_biOwner.ReplaceSQL(sbScript2.ToString, True, Nothing, False))

            ' Both selects execute in one call, and their tables are read back by the names given
            ' to AddSelect.
            Dim rst As ResultSet = script.Execute()
            Dim tasksTable As Tools.Table = rst.GetTable("tasks")

            'tasks laden
            Dim subprojectBoid = m_biOwner.Portal.GetItemIDbyGUID("35d57a62-5a05-4d02-8e3d-84d21c016c66")
            For i As Int32 = 0 To tasksTable.RowCount - 1
                Dim taskBOID As Int64 = CType(tasksTable.GetValue(i, "ProjectTask_BOID"), Int64)
                Dim taskID As Int64 = CType(tasksTable.GetValue(i, "ProjectTask_ID"), Int64)
                Dim name As String = CType(tasksTable.GetValue(i, "ProjectTask_Name"), String)
                Dim dateStart As DateTime = CType(tasksTable.GetValue(i, "ProjectTask_StartDate"), DateTime)
                Dim dateEnd As DateTime = CType(tasksTable.GetValue(i, "ProjectTask_EndDate"), DateTime)
                Dim parentID As Int64 = CType(tasksTable.GetValue(i, "ProjectTask_Parent_ProjectTask_ID"), Int64)
                Dim previousID As Int64 = CType(tasksTable.GetValue(i, "ProjectTask_Previous_ProjectTask_ID"), Int64)
                Dim milestone As Boolean = CType(tasksTable.GetValue(i, "ProjectTask_Milestone"), Boolean)

                Dim percCompleted As Int32 = CType(tasksTable.GetValue(i, "Dimension_CustomInteger01"), Int32)
                Dim nodeOrder As Double = CType(tasksTable.GetValue(i, "ProjectTask_NodeOrder"), Double)

                Dim gti As GanttItem = Nothing

                ' Subprojects can be neither dragged nor resized. Milestones can be dragged but
                ' not resized. Only plain tasks get PercentComplete, taken from the joined
                ' dimension column.
                If taskBOID = subprojectBoid Then
                    gti = New GanttItem(taskID, GanttItemType.Subproject)
                    gti.AllowResize = False
                    gti.AllowDrag = False
                Else
                    If milestone Then
                        gti = New GanttItem(taskID, GanttItemType.Milestone)
                        gti.AllowResize = False
                    Else
                        gti = New GanttItem(taskID, GanttItemType.Task)
                        gti.PercentComplete = percCompleted
                    End If

                End If


                gti.Title = name
                gti.StartDate = dateStart
                gti.EndDate = dateEnd
                ' ResourceId is the task's own ID, so an appointment whose Activity_ProjectTask_ID
                ' equals it is drawn on this task's row.
                gti.ResourceId = taskID
                gti.BusinessObjectId = taskBOID
                Dim resourceId As Int64
                ' For example, task 12 with parent 0 goes under the project row, and task 13 with
                ' parent 12 goes under task 12.
                If parentID = 0 Then
                    resourceId = rootItem.Id
                Else
                    resourceId = parentID
                End If
                colItems.Add(gti)
                colResourceItems.Add(GanttResourceItem.CreateFromGanttItem(gti, resourceId, nodeOrder))

                ' Zero means no predecessor. Otherwise the task depends on
                ' ProjectTask_Previous_ProjectTask_ID.
                If (previousID <> 0) Then
                    colDependencies.Add(New GanttItemDependency(taskID, previousID))
                End If

            Next

            ' The loader reuses the already fetched tasks table, so the disposition needs no
            ' second query.
            Dim taskDispositions As ITaskDisposition = New TaskDisposition(m_biOwner.ID, New GanttLoader(tasksTable, m_biOwner))
            'Dit is nodig om de laatste na la n"diepte te sommeren. Wordt buiten de disposition gedaan voor het geval 
            'we dat willen controlleren bij het inlezen van een project. Dit houd in dat alle al gesommeerde taken van het project
            'al in null worden aangepast.
            taskDispositions.UpdateSummaryTasks(0)
            ' Each changed sum overwrites start and end on both the gantt item and the resource
            ' row with the same Id. Ids not found in either list are skipped.
            For Each taskInfo In taskDispositions.GetSumChanges
                Dim gantt = colItems.FirstOrDefault(Function(x) x.Id = taskInfo.UniqueId.Id)
                If gantt IsNot Nothing Then
                    gantt.StartDate = taskInfo.Start
                    gantt.EndDate = taskInfo.End
                End If

                Dim resource = colResourceItems.FirstOrDefault(Function(x) x.Id = taskInfo.UniqueId.Id)
                If resource IsNot Nothing Then
                    resource.StartDate = taskInfo.Start
                    resource.EndDate = taskInfo.End
                End If
            Next

            'appointments laden
            Dim apptTable As Tools.Table = rst.GetTable("appointments")
            For i As Int32 = 0 To apptTable.RowCount - 1
                Dim id As Int64 = CType(apptTable.GetValue(i, "Activity_ID"), Int64)
                Dim subject As String = CType(apptTable.GetValue(i, "Activity_Subject"), String)
                Dim start As DateTime = CType(apptTable.GetValue(i, "Activity_DateStart"), DateTime)
                Dim Dend As DateTime = CType(apptTable.GetValue(i, "Activity_DateEnd"), DateTime)
                Dim resourceId As Int64 = CType(apptTable.GetValue(i, "Activity_ProjectTask_ID"), Int64)

                Dim gti As New GanttItem(id, GanttItemType.Appointment)
                gti.Title = subject
                gti.StartDate = start
                gti.EndDate = Dend
                ' Appointments without a task go on the project row, since rootItem.Id is the
                ' owner's ID.
                gti.ResourceId = If(resourceId <> 0, resourceId, m_biOwner.ID)
                ' Appointments are read-only on the chart: no drag and no resize.
                gti.AllowDrag = False
                gti.AllowResize = False

                colItems.Add(gti)
            Next

        End Using

        ' Results go back through the event argument; OnControlEvent in the base class marks it
        ' handled.
        refreshingData.Items = colItems
        refreshingData.ResourceItems = colResourceItems
        refreshingData.ItemDependencies = colDependencies
    End Sub

    ''' <summary>
    ''' Defines that we must be able to filter on activity_id
    ''' </summary>
    Public Overrides Sub GetFilterKeys(ByVal args As Nortavex.Controls.Gantt.GanttControl.OnFilterKeys)
        ' Declares the single filter key later passed to SelectedFiltersSQL in LoadData.
        args.FilterKeys = "Gantt:Timeline:Activity_ID"
        args.Handled = True
    End Sub

    ''' <summary>
    ''' Handles the update of a item
    ''' </summary>
    Private Sub HandleUpdate(ByVal ItemID As Int64, _
                             ByVal boi As BusinessObjectInfo) Handles m_Application.ItemUpdated, m_Application.ItemCreated, m_Application.ItemDelete

        ' ItemUpdated, ItemCreated and ItemDelete all land here. Only items of the task object
        ' type cause a reload.
        If (boi.ID = m_TaskBoid) Then
            Try
                Dim gantt As GanttControl = Me.TargetControl
                If gantt IsNot Nothing Then
                    gantt.RefreshData()
                End If
            Catch ex As Exception
                ' Errors are logged and not rethrown, so a failed reload does not break the
                ' raising application event.
                boi.Portal.Trace.Log(ex, "Failed to update Gantt in project details", Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Dispose
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        ' Clearing the WithEvents field detaches HandleUpdate from all three application events.
        m_Application = Nothing
        m_biOwner = Nothing
    End Sub

    ''' <summary>
    ''' Adapts the tasks table and the project item to ITaskDispositionLoader for TaskDisposition.
    ''' </summary>
    Private Class GanttLoader
        Implements ITaskDispositionLoader

        Private m_biProject As BusinessItem
        Private m_tbTasks As Tools.Table
        Public Sub New(tbTasks As Tools.Table, biProject As BusinessItem)
            m_tbTasks = tbTasks
            m_biProject = biProject
        End Sub
        ''' <summary>
        ''' Left empty because all task data already sits in the table given to the constructor.
        ''' </summary>
        Public Sub LoadData(projectId As Int64, taskIds As IEnumerable(Of Long)) Implements ITaskDispositionLoader.LoadData
        End Sub
        Public Function LoadProject() As Nortavex.Business.Projects.Disposition.Project Implements ITaskDispositionLoader.LoadProject
            ' Uses the same start and end properties as the project row built in LoadData.
            Return New Nortavex.Business.Projects.Disposition.Project(New ItemUniqueId(m_biProject.ID, m_biProject.BusinessObject.ID), CDate(m_biProject.Properties("Project_DateStart").Value), CDate(m_biProject.Properties("Project_DateEnd").Value))
        End Function
        Public Function LoadTasks() As IList(Of TaskInfo) Implements ITaskDispositionLoader.LoadTasks
            Dim lst = New List(Of TaskInfo)
            Dim subProjectBOID = m_biProject.Portal.GetItemIDbyGUID("35d57a62-5a05-4d02-8e3d-84d21c016c66")
            For i = 0 To m_tbTasks.RowCount - 1
                Dim taskBOID As Int64 = CType(m_tbTasks.GetValue(i, "ProjectTask_BOID"), Int64)
                ' One TaskInfo per table row, in row order, keyed by task ID and object type. The
                ' last argument is true when the row is a subproject.
                lst.Add(New TaskInfo(New ItemUniqueId(CType(m_tbTasks.GetValue(i, "ProjectTask_ID"), Int64), taskBOID), CType(m_tbTasks.GetValue(i, "ProjectTask_StartDate"), Date), CType(m_tbTasks.GetValue(i, "ProjectTask_EndDate"), Date), 0, CType(m_tbTasks.GetValue(i, "ProjectTask_Parent_ProjectTask_ID"), Int64), taskBOID = subProjectBOID))
            Next
            Return lst
        End Function
    End Class

End Class

End Namespace
