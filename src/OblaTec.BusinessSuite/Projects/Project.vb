Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Projects
    Public Class Project
        Inherits ProjectBase

#Region "Declarations"

        Private m_GanttController As ProjectDetailsGanttController

#End Region 'Declarations

#Region "Methods"

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            Me.m_GanttController = New ProjectDetailsGanttController(Me)
            AddHandler MyBase.AfterSave, AddressOf OnAfterSave
        End Sub

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Only Gantt events that the base class left unhandled reach the controller, which may
            ' not exist before layout or after disposal.
            If Not e.Handled AndAlso TypeOf sender Is Nortavex.Controls.Gantt.GanttControl AndAlso Me.m_GanttController IsNot Nothing Then
                Me.m_GanttController.OnControlEvent(sender, e)
            End If
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' Project dates are checked only if the base class has not already cancelled the save.
            If Not Cancel Then
                'People have been reporting this scenario quite a bit
                'that users switch to a very narrow gantt chart range
                'and change stuff everywhere inside the chart which affects 
                'the dates of tasks and sub-tasks - with bizarre results.

                'also another extra check, for everything
                ProjectTaskDispositionExtensions.AssertProjectDates(Me)
            End If
        End Sub

        Private Sub OnAfterSave(ByVal businessItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            ' The controller is Nothing before layout and after disposal.
            If Me.m_GanttController IsNot Nothing Then
                Me.m_GanttController.RefreshData()
            End If
        End Sub

        <CallableAction>
        Public Overloads Sub ConvertToOpportunity()

            ' Nothing is converted unless the user confirms the question.
            If Me.ActionCallerInfo.IsToInvokeMsgBox("ConvertToOpportunityQuestion", Me.BusinessObject.CurrentCaption & ": " & Me.Properties("Project_Name").Value) Then

                Using dbs As OblaTec.BW2Browser.Database.DBScript = Me.Portal.CreateDBScript()

                    ' Everything queued after this is committed together on Execute, so a failed
                    ' conversion leaves neither part applied.
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    ' 1. Convert The Project

                    Dim projectBoInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35b92f66-a54c-4fc5-adc1-47789c0ad549")
                    Dim opportunityBoInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35d57a62-5a05-4d02-8e3d-84d21c016c66")

                    Me.ConvertToOpportunity(dbs, projectBoInfo, opportunityBoInfo)

                    ' 2. Execute the commands.

                    dbs.Execute()

                    ' 3. Remove the cache of the converted item.

                    dbs.Portal.RemoveItemInfoCache(Me.ID, Me.GUID)

                End Using

            End If

        End Sub

        <CallableAction>
        Public Sub ConvertToContinuousProject()

            If Me.ActionCallerInfo.IsToInvokeMsgBox("ConvertToContinuousProjectQuestion", Me.BusinessObject.CurrentCaption & ": " & Me.Properties("Project_Name").Value) Then

                Using dbs As OblaTec.BW2Browser.Database.DBScript = Me.Portal.CreateDBScript()

                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    ' 1. Convert The Project

                    Dim projectBoInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35b92f66-a54c-4fc5-adc1-47789c0ad549")
                    Dim projectManagementBoInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("a44142fc-d168-46d4-9f34-3735b205ecd2")
                    Dim projectContinuousTaskBoInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("8516675b-4b8b-43b5-a095-6dde0a852ae2")

                    Me.ConvertTo(projectManagementBoInfo, dbs)

                    ' 2. Convert all the tasks

                    Dim table As OblaTec.BW2Browser.Tools.Table = dbs.Portal.GetTableNoCacheUpdate("SELECT ProjectTask_ID FROM terpProjectsTasks WHERE ProjectTask_Project_ID=" & Me.ID & " AND ProjectTask_BOID=" & projectBoInfo.ID & " ORDER BY ProjectTask_NodeOrder")

                    ' Tasks are converted in node order; a project without matching tasks converts
                    ' only itself.
                    For i As Integer = 0 To table.RowCount - 1

                        Dim taskID As Long = CType(table.GetValue(i, 0), Long)

                        ' Conversions are only queued here and take effect in the same transaction
                        ' as the project conversion when Execute runs.
                        dbs.AddConvertTo(taskID, projectBoInfo, projectContinuousTaskBoInfo)

                    Next

                    ' 3. Execute the commands.

                    dbs.Execute()

                    ' 4. Remove the cache of the converted item.

                    dbs.Portal.RemoveItemInfoCache(Me.ID, Me.GUID)

                End Using

            End If

        End Sub

        Protected Overrides Sub LoadBudget()
            ' Budget data is built once per item, so the currency rates are read only on the first
            ' load.
            If Me.m_BudgetInfo Is Nothing Then
                Me.m_BudgetInfo = New ProjectBudgetData(Me.ID, Me.Portal)
                Me.m_BudgetInfo.SetCurrencyConversionData(Me.CurrencyId, Me.CompanyId, CDec(Me.Properties("Project_CurrencyRate").Value), CDec(Me.Properties("Project_Input_CurrencyRate").Value))
            End If
            Me.m_BudgetInfo.ServicesShouldBeLoaded = True
            Me.m_BudgetInfo.ExpensesShouldBeLoaded = True

            Me.m_BudgetInfo.SalesAmountsShouldBeLoaded = True
            Me.m_BudgetInfo.PurchaseAmountsShouldBeLoaded = True

            ' Task budgets load only when the project budgets per task.
            Me.m_BudgetInfo.TaskBudgetsShouldBeLoaded = Me.BudgetPerTask
            ' Loading is asynchronous, so the figures may not be ready when this method returns.
            Me.m_BudgetInfo.LoadAsync()
        End Sub

        Protected Overrides Sub OnDispose()

            MyBase.OnDispose()

            If Me.m_GanttController IsNot Nothing Then

                Me.m_GanttController.Dispose()
                ' Clearing the field makes the later event and save handlers skip the disposed
                ' controller.
                Me.m_GanttController = Nothing

            End If

        End Sub

#End Region 'Methods

    End Class

    Public Class ProjectBusinessPartner
        Inherits BusinessSuiteBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Set all the validation rules (stored in 'BusinessRulesValidation' table) inside this method.
        ''' So, this method describes the recommended user validation for the current BO data structure.
        ''' </summary>
        ''' <remarks>Use the 'AddValidationRule(..)' method to define a new rule.(See also SetValidationRules for more...)</remarks>
        Protected Overrides Sub SetUserValidationRulesRecommendedSQL()
        End Sub


        Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)
            ' ID 0 means insert, so the rights check runs only when a link is created, never on
            ' later updates.
            If Me.ID = 0 Then
                ' INSERT MODE ONLY, STORAGE INSERT CASE

                If Not (TypeOf Me.Properties("ProjectAccount_Project_ID").Value Is ResolveID) Then
                    ' dbs part of code should be called only from client part (not from server part)

                    ' Check that the value hasn't been changed after client side pre-check

                    dbs.AddMark("NoProjectManagerRights")

                    Dim sqlOriginal As String = "SELECT Project_ID FROM " &
                                                "terpProjects " &
                                                "WHERE Project_ID= " & CLng(Me.Properties("ProjectAccount_Project_ID").Value)

                    ' The manager template limits the row to projects the current user manages, so
                    ' a non-manager gets no row.
                    sqlOriginal &= " AND ([{SQLTemplate.Projects.WhereManager}])"

                    ' The template is appended before ReplaceSQL runs so that its placeholder is
                    ' part of the text being processed.
                    sqlOriginal = Me.ReplaceSQL(sqlOriginal, False, Nothing, False)

                    ' Inside the "NoProjectManagerRights" mark, this check fails the whole save
                    ' unless the query returns the project ID, so only the project's managers can
                    ' link a partner.
                    dbs.AddCheck(CheckType.NonEmpty, sqlOriginal)

                    ' Clearing the mark keeps later commands in the script from being reported
                    ' under the rights failure.
                    dbs.AddMark("")
                End If
            End If
        End Sub

    End Class
    
End Namespace
