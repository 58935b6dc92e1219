' Defines an opportunity project whose closing reason is editable and required only while the
' status is the closed one, and is cleared when the status changes to any other. Two confirmed
' actions convert the opportunity and its opportunity tasks inside one DBScript transaction
' through the protected ConvertToProject, then remove the cached item info. LoadBudget builds its
' budget object once and flags only services, sales amounts and purchase amounts for loading.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Localization
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser

Namespace Projects
Public Class Opportunity
    Inherits ProjectBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Sets the read-only and required state of the closing reason for the initial status.
        AdjustCloseReason()
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        ' Only a status change affects the closing reason; moving to any status other than closed
        ' clears it through ManagedValue.
        If sender.Name = "Project_Status_Dimension_ID" Then
            AdjustCloseReason()
            If Not Me.IsStatusClosed Then Me.Properties("Project_Closing_Dimension_ID").ManagedValue = Nothing
        End If
    End Sub

    <CallableAction()>
    Sub ConvertToProject()
        ' Runs only if the user confirms; the question shows the caption joined to the project
        ' name.
        If Me.ActionCallerInfo.IsToInvokeMsgBox("ConvertToProjectQuestion", Me.BusinessObject.CurrentCaption & ": " & CStr(Me.Properties("Project_Name").Value), MessageBoxStyle.Question) Then
            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                Dim projectInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("1168418a-e266-4552-8a26-d078a2a70027")
                Dim opportunityTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("33b6e1f2-d9d8-4790-9a7e-7113e28f2883")
                Dim projectTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35b92f66-a54c-4fc5-adc1-47789c0ad549")
                ' The protected ConvertToProject turns this GUID into a status ID; both actions
                ' pass the same one.
                Dim state As String = "13ceaade-28b6-4922-9afd-6566266b7354"

                ' converts project and tasks
                ConvertToProject(dbs, projectInfo, projectTaskInfo, state)

                dbs.Execute()
                dbs.Portal.RemoveItemInfoCache(ID, GUID)
            End Using
        End If
    End Sub

    <CallableAction()>
    Sub ConvertToConstructionProject()
        If Me.ActionCallerInfo.IsToInvokeMsgBox("ConvertToConstructionProjectQuestion", Me.BusinessObject.CurrentCaption & ": " & CStr(Me.Properties("Project_Name").Value), MessageBoxStyle.Question) Then
            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                Dim constructionTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("d684ebf1-703a-426f-af53-fdc9d88502f2")
                Dim opportunityTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("33b6e1f2-d9d8-4790-9a7e-7113e28f2883")
                Dim projectTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35b92f66-a54c-4fc5-adc1-47789c0ad549")
                Dim state As String = "13ceaade-28b6-4922-9afd-6566266b7354"
                ' Follows the same sequence as ConvertToProject, with constructionTaskInfo as the
                ' target type for the item itself.
                ConvertToProject(dbs, constructionTaskInfo, projectTaskInfo, state)
                dbs.Execute()
                dbs.Portal.RemoveItemInfoCache(ID, GUID)
            End Using
        End If
    End Sub

    Protected Sub ConvertToProject(dbs As DBScript, projectBoi As BusinessObjectInfo, projectTaskBoi As BusinessObjectInfo, projectStatusGuid As String)
        'project
        Me.ConvertTo(projectBoi, dbs)
        ' Queued after the conversion, this update clears the closing reason and replaces the
        ' status with the one passed in.
        dbs.AddSQL("UPDATE terpProjects SET Project_Closing_Dimension_ID = NULL, Project_Status_Dimension_ID = @1 WHERE Project_ID = @2", dbs.Portal.GetItemIDbyGUID(projectStatusGuid), ID)

        Dim opportunityTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("33b6e1f2-d9d8-4790-9a7e-7113e28f2883")
        'convert tasks
        Dim taskTable As Table = dbs.Portal.GetTableNoCacheUpdate("SELECT ProjectTask_ID FROM terpProjectsTasks WHERE ProjectTask_Project_ID = " & ID & " AND ProjectTask_BOID = " & opportunityTaskInfo.ID)
        ' If the query returns no table, the project conversion and status update stay queued and
        ' the caller still executes them.
        If taskTable Is Nothing Then Return
        For i As Integer = 0 To taskTable.RowCount - 1
            Dim taskId As Int64 = CLng(taskTable.GetValue(i, "ProjectTask_ID"))
            ' Each opportunity task is queued for conversion to projectTaskBoi in the caller's
            ' script, with both flags False.
            dbs.AddConvertTo(taskId, opportunityTaskInfo, projectTaskBoi, False, False)
        Next
    End Sub

    Public ReadOnly Property IsStatusClosed
        Get
            ' True when the status ID equals the ID of a fixed status GUID; AdjustCloseReason and
            ' OnPropertyChanged both rely on it.
            Return CLng(Me.Properties("Project_Status_Dimension_ID").Value) = Portal.GetItemIDbyGUID("8e1f774b-6612-409e-ae51-422d5a1a5d5c")
        End Get
    End Property

    Private Sub AdjustCloseReason()
        Dim isClosed As Boolean = Me.IsStatusClosed
        With Me.Properties("Project_Closing_Dimension_ID")
            ' When closed, the reason is editable and required; otherwise it is read-only and
            ' optional.
            .ReadOnly = Not isClosed
            .RequiresValue = isClosed
        End With
    End Sub

    Protected Overrides Sub LoadBudget()
        If (m_BudgetInfo Is Nothing) Then
            ' Created once per instance, so the currency data comes from the first call.
            m_BudgetInfo = New ProjectBudgetData(ID, Portal)
            m_BudgetInfo.SetCurrencyConversionData(CurrencyId, CompanyId, CDec(Properties("Project_CurrencyRate").Value), CDec(Properties("Project_Input_CurrencyRate").Value))
        End If
        m_BudgetInfo.ServicesShouldBeLoaded = True
        m_BudgetInfo.SalesAmountsShouldBeLoaded = True
        m_BudgetInfo.PurchaseAmountsShouldBeLoaded = True
        ' Unlike the other project type, expenses and task budgets are not flagged here before
        ' loading.
        m_BudgetInfo.LoadAsync()
    End Sub

End Class
End Namespace
