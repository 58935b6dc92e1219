' Adds save-time checks and derived values to project business items. ProjectMember appends SQL
' checks to the save script: for a new member, that the current user manages the project, and on
' every save, that the person is not assigned twice to the project. TaskEmployee checks budgeted
' hours against the parent task's dates through the employee disposition service before saving,
' and posts an update event for the task when hours change. Gap keeps start, end and hours
' consistent, and a flag stops its own assignments from recursing.
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Projects.Tasks
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business
Imports Nortavex.Business.ResourceDisposition
Namespace Projects
    Public Class ProjectMember
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem
        Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            Dim sSQL As String = Nothing
            If Me.ID = 0 Then
                'If this is a new project member, check that the Project Manager (this user) has right to modify the project..
                If Not TypeOf Properties("ProjectPersonnel_Project_ID").Value Is OblaTec.BW2Browser.BusinessObjects.ResolveID Then
                    ' The named mark brackets the check that follows, and AddMark("") closes the
                    ' bracket again.
                    dbs.AddMark("NoProjectManagerRights")
                    sSQL = "SELECT Project_ID FROM terpProjects WHERE Project_ID= " & CStr(CLng(Properties("ProjectPersonnel_Project_ID").Value))
                    sSQL &= " AND ([{SQLTemplate.Projects.WhereManager}])"
                    ' ReplaceSQL expands the bracketed template placeholder into the manager
                    ' filter used for projects.
                    sSQL = ReplaceSQL(sSQL, False, Nothing, False)
                    'Make sure we don;t add self as manager check...
                    sSQL = sSQL.Replace("ProjectPersonnel_IsManager=1", "ProjectPersonnel_IsManager=1 AND ProjectPersonnel_ID <> " & OblaTec.BW2Browser.BusinessObjects.ResolveID.FromGuid(dbs, Me.GUID))
                    ' The save is accepted only if the query returns the project row, meaning some
                    ' other member with manager rights matches.
                    dbs.AddCheck(CheckType.NonEmpty, sSQL)
                    dbs.AddMark("")
                End If
            End If

            ' The count includes this member's own row, so one assignment gives COUNT 1. The
            ' HAVING clause then returns nothing, which satisfies CheckType.Empty. Two rows for
            ' the same person and project give 2, a row is returned, and the check fails.
            dbs.AddMark("MultipleProjectMemeberAssignments")
            sSQL = "SELECT COUNT(ProjectPersonnel_ID) FROM terpProjectsPersonnels WHERE ProjectPersonnel_BOID = "
            sSQL &= CStr(BusinessObject.ID) & " AND ProjectPersonnel_Project_ID = " & Properties("ProjectPersonnel_Project_ID").GetValueSQL(False, DateFormat.GeneralDate)
            sSQL &= " AND ProjectPersonnel_Personnel_ID = " & Properties("ProjectPersonnel_Personnel_ID").GetValueSQL(False, DateFormat.GeneralDate)
            sSQL &= " HAVING COUNT(ProjectPersonnel_ID) > 1 "
            dbs.AddCheck(CheckType.Empty, sSQL)
            dbs.AddMark("")

        End Sub
    End Class
End Namespace

Namespace Projects.Tasks
    Public Class CampaignTask
        Inherits TaskBase

    End Class

    Public Class OpportunityTask
        Inherits TaskBase

    End Class

    Public Class TaskEmployee
        Inherits BusinessSuiteBase
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' Nothing is checked if the base class already cancelled the save.
            If Not Cancel Then
                'Do not do validations if disposition is set not visible or we are within a snap, as then we are missing some information
                'to make a proper validation...
                If Visible AndAlso Not Me.Parent Is Nothing AndAlso Not Me.Parent.IsClosed AndAlso Me.Parent.Properties.Exists("ProjectTask_StartDate") _
                    AndAlso Me.Parent.Properties("ProjectTask_StartDate").Value IsNot Nothing AndAlso Me.Parent.Properties("ProjectTask_EndDate").Value IsNot Nothing Then

                    Dim employeeId = CType(Properties("ProjectTaskPersonnel_Personnel_ID").Value, Long)
                    Dim startDate = CType(Me.Parent.Properties("ProjectTask_StartDate").Value, DateTime)
                    Dim endDate = CType(Me.Parent.Properties("ProjectTask_EndDate").Value, DateTime)
                    Dim hours = CType(Properties("ProjectTaskPersonnel_Budget_Hours").Value, Decimal)

                    Dim disposition As IEmployeeDisposition = EmployeeDispositionFactory.Instance
                    Try
                        ' Budget hours become a TimeSpan, so 7.5 becomes 7 hours 30 minutes. A
                        ' non-Nothing result means the employee would be overallocated.
                        Dim overallocation = disposition.ValidateEmployeeAssignment(New TaskInfo(Me.Parent.ID, startDate, endDate), employeeId, TimeSpan.FromHours(hours))
                        If overallocation IsNot Nothing Then
                            If Not Extensions.ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(Me, overallocation) Then
                                ' This plain exception is caught below and rewrapped. The caller
                                ' therefore sees a BW2CancelledException with the message
                                ' "Employee disposition validation failed: Operation cancelled".
                                Throw New Exception("Operation cancelled")
                            End If
                        End If
                    Catch ex As BW2CancelledException
                        Throw ex
                    Catch ex As Exception
                        Throw New BW2CancelledException("Employee disposition validation failed: " & ex.Message, Nothing)
                    End Try
                End If
            End If
        End Sub

        Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            ' An event is posted only when budget hours actually changed and the parent task is
            ' present and not closed.
            If Visible AndAlso Properties("ProjectTaskPersonnel_Budget_Hours").HasChanged AndAlso Me.Parent IsNot Nothing AndAlso Not Me.Parent.IsClosed Then
                Portal.PostLocalServerEvent(dbs, ServerEventEnum.UpdateEvent, Me.Parent.ID, _
                                     Portal.User.ID, Long.MaxValue, Long.MaxValue, "", "")
            End If
        End Sub
    End Class

    Public Class Gap
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Set while OnPropertyChanged writes the linked date and hour properties, so those writes
        ''' do not trigger another round of recalculation.
        ''' </summary>
        Private m_propertyChanging As Boolean = False

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            If Properties("ProjectTaskGap_StartDate").IsEmpty Then
                Dim dt = DateTime.Now
                ' Removes minutes, seconds and milliseconds, so a creation at 14:37:22.5 starts at
                ' 14:00:00.
                dt = dt.Subtract(New TimeSpan(days:=0, hours:=0, minutes:=dt.Minute, seconds:=dt.Second, milliseconds:=dt.Millisecond))
                Properties("ProjectTaskGap_StartDate").Value = dt
                Properties("ProjectTaskGap_Hours").Value = 1
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            If Not m_propertyChanging Then
                m_propertyChanging = True
                Try
                    If sender.Name = "ProjectTaskGap_StartDate" Then
                        ' A changed start keeps the duration and moves the end. For example, a
                        ' start of 09:00 with 2.5 hours gives an end of 11:30.
                        If Not Me.Properties("ProjectTaskGap_StartDate").IsEmpty Then Me.Properties("ProjectTaskGap_EndDate").Value = CType(Me.Properties("ProjectTaskGap_StartDate").Value, Date).AddHours(CType(Me.Properties("ProjectTaskGap_Hours").Value, Decimal))
                    ElseIf sender.Name = "ProjectTaskGap_EndDate" Then
                        ' A changed end recomputes the hours from both dates, so 09:00 to 12:15
                        ' gives 3.25.
                        If Not Me.Properties("ProjectTaskGap_StartDate").IsEmpty AndAlso Not Me.Properties("ProjectTaskGap_EndDate").IsEmpty Then Me.Properties("ProjectTaskGap_Hours").Value = CType(Me.Properties("ProjectTaskGap_EndDate").Value, Date).Subtract(CType(Me.Properties("ProjectTaskGap_StartDate").Value, Date)).TotalHours
                    ElseIf sender.Name = "ProjectTaskGap_Hours" Then
                        ' When the start is known, a new duration moves the end. Otherwise the
                        ' start is placed that many hours before the end.
                        If Not Me.Properties("ProjectTaskGap_StartDate").IsEmpty Then
                            Me.Properties("ProjectTaskGap_EndDate").Value = CType(Me.Properties("ProjectTaskGap_StartDate").Value, Date).AddHours(CType(sender.Value, Decimal))
                        ElseIf Not Me.Properties("ProjectTaskGap_EndDate").IsEmpty Then
                            Me.Properties("ProjectTaskGap_StartDate").Value = CType(Me.Properties("ProjectTaskGap_EndDate").Value, Date).AddHours(-CType(sender.Value, Decimal))
                        End If
                    End If
                Finally
                    ' Runs in Finally so the flag is cleared even if a conversion above throws.
                    ' Without this, later edits would never be recalculated.
                    m_propertyChanging = False
                End Try
            End If
        End Sub

        Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            Dim projectID = CType(Me.Properties("ProjectTaskGap_Project_ID").Value, Long)
            ' The event is addressed by project. Its tag joins the ID and ":Project", so project
            ' 42 gives "42:Project".
            Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, projectID, _
                            Long.MinValue, Long.MaxValue, Long.MaxValue, CStr(projectID) & ":Project", "")
        End Sub
    End Class
End Namespace
