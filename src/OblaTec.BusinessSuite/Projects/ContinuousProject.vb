' Defines a project type that checks its dates before saving, can turn itself and its tasks into a
' standard project, and loads its budget data. ConvertToProject first asks the user to confirm. It
' then queues three steps in one DBScript transaction that runs only at Execute: converting the
' project, filling in missing dates and converting the tasks. After the script runs, the cached
' item info is removed. LoadBudget builds its budget object on the first call and reuses it on
' later calls.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Localization
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser

Namespace Projects
Public Class ContinuousProject
    Inherits ProjectBase

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        ' The date check runs only if the base handler has not already cancelled the save, so a
        ' cancel from the base class skips it.
        If Not Cancel Then Me.AssertProjectDates()
    End Sub

    <CallableAction()>
    Sub ConvertToProject()
        ' Nothing is converted unless the confirmation returns True; the question shows the
        ' caption joined to the project name.
        If Me.ActionCallerInfo.IsToInvokeMsgBox("ConvertContinuousProjectToProjectQuestion", Me.BusinessObject.CurrentCaption & ": " & CStr(Me.Properties("Project_Name").Value), MessageBoxStyle.Question) Then
            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddBeginTransaction()
                ' Together with AddBeginTransaction, this makes every statement queued below part
                ' of one transaction, committed when Execute runs.
                dbs.AddCommitAllTransactionsOnExecute()
                Dim projectInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("1168418a-e266-4552-8a26-d078a2a70027")
                Dim taskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("35b92f66-a54c-4fc5-adc1-47789c0ad549")
                Dim continuousTaskInfo As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("8516675b-4b8b-43b5-a095-6dde0a852ae2")
                'standard project info - ConvertTo
                Me.ConvertTo(projectInfo, dbs)
                ' Existing dates are kept and only missing ones become today. For example, a null
                ' start with a set end gives start = today and leaves the end unchanged.
                dbs.AddSQL("UPDATE terpProjects SET Project_DateStart = CASE WHEN Project_DateStart IS NULL THEN @1 ELSE Project_DateStart END, Project_DateEnd = CASE WHEN Project_DateEnd IS NULL THEN @2 ELSE Project_DateEnd END WHERE Project_ID = @3", Date.Today, Date.Today, ID)

                'convert tasks
                Dim taskTable As Table = dbs.Portal.GetTableNoCacheUpdate("SELECT ProjectTask_ID FROM terpProjectsTasks WHERE ProjectTask_Project_ID=" & ID & " AND ProjectTask_BOID=" & continuousTaskInfo.ID)
                ' With no matching tasks the bounds 0 To -1 give an empty array, which is still
                ' passed to BusinessItem.ConvertTo.
                Dim taskArray As Int64() = New Int64(0 To taskTable.RowCount - 1) {}
                For i As Integer = 0 To taskTable.RowCount - 1
                    taskArray(i) = CLng(taskTable.GetValue(i, 0))
                Next
                BusinessItem.ConvertTo(dbs.Portal, taskArray, continuousTaskInfo, taskInfo)
                dbs.Execute()
                ' Runs after Execute, so the cached info for this ID and GUID is cleared only once
                ' the queued conversion has been written.
                dbs.Portal.RemoveItemInfoCache(ID, GUID)
            End Using
        End If
    End Sub

    Protected Overrides Sub LoadBudget()
        If (m_BudgetInfo Is Nothing) Then
            ' Created only once per instance, so the currency rates are those read on the first
            ' call.
            m_BudgetInfo = New ProjectBudgetData(ID, Portal)
            m_BudgetInfo.SetCurrencyConversionData(CurrencyId, CompanyId, CDec(Properties("Project_CurrencyRate").Value), CDec(Properties("Project_Input_CurrencyRate").Value))
        End If
        m_BudgetInfo.ServicesShouldBeLoaded = True
        m_BudgetInfo.ExpensesShouldBeLoaded = True
        m_BudgetInfo.SalesAmountsShouldBeLoaded = True
        m_BudgetInfo.PurchaseAmountsShouldBeLoaded = True
        ' Task budgets load only when BudgetPerTask is set; the other four kinds are always
        ' flagged before each load.
        m_BudgetInfo.TaskBudgetsShouldBeLoaded = Me.BudgetPerTask
        m_BudgetInfo.LoadAsync()
    End Sub

End Class
End Namespace
