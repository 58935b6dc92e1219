' Handles one service (time) entry. It keeps the start date, end date and hour quantity consistent
' with each other, and locks editing for entries that start before a date limit. It adds a "save
' and new" toolbar button and lets the user sign off an entry when a query run at open time allows
' it. When the project monitors time or amount budgets, it loads budget data in the background so
' overrun warnings appear in the host's history. On save, it loads the budget data again
' synchronously and cancels the save with an exception when the changed values would break the
' project's budget rules.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Shared

Namespace Services
Public Class StandardService
    Inherits ServiceBase


    ''' <summary>
    ''' Declared WithEvents so that OnBudgetDataLoaded receives BudgetDataLoaded. The field stays
    ''' Nothing when the item is read-only, has no project info, or the project monitors neither
    ''' budget, and LoadBudget replaces it with a fresh instance each time.
    ''' </summary>
    Protected WithEvents m_BudgetInfo As ServiceBudgetData
    ''' <summary>
    ''' Changing any of these properties makes OnBeforeSave run the budget checks. Each name is
    ''' looked up through Properties in HasChangesRestrictedByProjectBudget.
    ''' </summary>
    Private Shared ReadOnly RestrictedByProjectBudget As String() = New String() {"Service_Personnel_ID",
                                                                                  "Service_Project_ID",
                                                                                  "Service_ProjectTask_ID",
                                                                                  "Service_Quantity",
                                                                                  "Service_Accounted_Quantity",
                                                                                  "Service_Clearable_Quantity",
                                                                                  "Service_Clearable_Amount",
                                                                                  "Service_CostAmount"}

#Region "Budget"

    ''' <summary>
    ''' Called on layout, on a project change while visible, and on a task or employee change the
    ''' current data doesn't cover. The data loads asynchronously, and OnBudgetDataLoaded refreshes
    ''' the warnings once it arrives.
    ''' </summary>
    Protected Overridable Sub LoadBudget()
        ' When user can edit this item (and maybe changes properties) the data needs to be reloaded, so remove the current as it may be stalled
        DisposeBudget()
        If Not [ReadOnly] AndAlso m_ProjectInfo IsNot Nothing Then
            'and when the project does monitor the planned data then we can gather all relevant data from database
            If m_ProjectInfo.TimeBudgetMonitoring OrElse m_ProjectInfo.AmountBudgetMonitoring Then
                ' Keyed by this item's ID plus the current project, task and personnel values, so
                ' changing any of them needs a new instance.
                m_BudgetInfo = New ServiceBudgetData(ID, Properties("Service_Project_ID").Value, Properties("Service_ProjectTask_ID").Value, Properties("Service_Personnel_ID").Value, Portal)
                m_BudgetInfo.SetCurrencyConversionData(m_ProjectInfo.CurrencyId, m_ProjectInfo.CompanyId, m_ProjectInfo.CurrencyRate, m_ProjectInfo.InputCurrencyRate)
                ' The early return skips UpdateBudgetWarnings because the loaded event triggers it
                ' later; calling it now would compute against data that isn't loaded yet.
                m_BudgetInfo.LoadAsync()
                Return
            End If
        End If

        ' Here m_BudgetInfo is Nothing, so this call only clears any warnings left from earlier
        ' data.
        UpdateBudgetWarnings()
    End Sub

    ''' <summary>
    ''' Assigning Nothing to a WithEvents field also detaches its handler, so a late
    ''' BudgetDataLoaded from the discarded instance no longer reaches this item.
    ''' </summary>
    Private Sub DisposeBudget()
        If m_BudgetInfo IsNot Nothing Then
            m_BudgetInfo = Nothing
        End If
    End Sub

#End Region

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Defaults to True; OnAfterOpen overwrites it from the sign-off query, and GiveVisa reads
        ' it.
        Properties.Add("Runtime_Service_CanSignOff", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, 0, 0)

        ' Fills missing dates on new items only. Both empty gives start = end = now; only end set
        ' gives start = end; only start set gives end = start. An unset Date compares equal to
        ' Nothing (Date.MinValue).
        If ID = 0 Then
            Dim tmpDateStart As Date = Properties("Service_DateStart").Value
            Dim tmpDateEnd As Date = Properties("Service_DateEnd").Value

            If tmpDateStart = Nothing Then
                If tmpDateEnd = Nothing Then
                    tmpDateStart = Date.Now()
                Else
                    tmpDateStart = tmpDateEnd
                End If
            End If

            Properties("Service_DateStart").Value = tmpDateStart

            If tmpDateEnd = Nothing Then
                tmpDateEnd = tmpDateStart
            End If

            Properties("Service_DateEnd").Value = tmpDateEnd
        End If
        ' Only registered here; AddSaveNewServiceButtonToToolbar places it on the toolbar.
        Menus.Add("SaveAndNew_local", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")
    End Sub

    ''' <summary>
    ''' Adds a select named "&lt;ItemID&gt;_CanSignOff" to the open script, with the template's
    ''' Item_ID placeholder filled from params. OnAfterOpen later reads that select's row count
    ''' under the same name.
    ''' </summary>
    Public Shared Shadows Sub OnOpenItemInternal(ItemID As Long, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo, dbs As OblaTec.BW2Browser.Database.DBScript)
        Dim params As Collections.IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
        params("Item_ID") = ItemID

        dbs.AddSelect(ItemID & "_CanSignOff", boi.Portal.Application.StartItem.[ReplaceSQL]("[{SQLTemplate.Services.HideShowActionGiveVisa}]",
                      True, params, True))

        ReflectionInfo.InvokeBaseClass()
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        AddSaveNewServiceButtonToToolbar()
    End Sub

    ''' <summary>
    ''' The GetPosition check keeps repeated toolbar fills from inserting the button twice. If no
    ''' SaveAndClose button exists, the button is never placed and the enable step below is skipped
    ''' too.
    ''' </summary>
    Protected Sub AddSaveNewServiceButtonToToolbar()
        'Add buttton in save and close menu
        If Host.ToolBar.GetPosition(Menus("SaveAndNew_local")) < 0 Then
            'Get save and close button
            Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Host.ToolBar.Item("SaveAndClose")
            If mi IsNot Nothing Then
                'Get position of save and close button
                Dim saveAndClosePos As Integer = Host.ToolBar.GetPosition(mi)

                'If button has a position add a new button after the save and close button
                If saveAndClosePos >= 0 Then
                    Host.ToolBar.AddAtPosition(Menus("SaveAndNew_local"), saveAndClosePos + 1, True)
                End If

            End If
        End If

        'If save and new button has a position, enable it if item is not readonly
        If Host.ToolBar.GetPosition(Menus("SaveAndNew_local")) >= 0 Then
            'Not usable in read only mode
            Host.ToolBar.Item("SaveAndNew_local").Enabled = Not [ReadOnly]
        End If
    End Sub

    ''' <summary>
    ''' The type GUID, parent and end date are captured before SaveAndClose runs, because the item
    ''' is closed afterwards. The successor starts where this entry ended, so consecutive entries
    ''' chain without gaps.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        If Key = "SaveAndNew_local" Then

            Dim strBO As String = Me.BusinessObject.GUID
            Dim parent As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Me.Parent
            Dim dtmDate As Date = Properties("Service_DateEnd").Value

            Menus("SaveAndClose").Click()

            ' When the save is cancelled the item stays open, and no successor is created.
            If IsClosed = True Then 'SaveAndClose clicked (not some PaymentTerm Application question canceled)
                Dim succ As OblaTec.BW2Browser.BusinessObjects.BusinessItem
                ' The successor is created under the parent while the parent is still open;
                ' otherwise it is created through the current portal instance.
                If parent Is Nothing OrElse parent.IsClosed = True Then
                    succ = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem(strBO, False)
                Else
                    succ = parent.CreateItem(strBO, False)
                End If
                succ.Properties("Service_DateStart").Value = dtmDate
                succ.Show()
            End If
        Else
            MyBase.OnMenuItemClick(Key, button)
        End If
    End Sub

    Protected Overrides Sub OnAfterOpen(rs As OblaTec.BW2Browser.Database.ResultSet)
        MyBase.OnAfterOpen(rs)
        ' The sign-off flag is True when the template query returned at least one row for this
        ' item.
        Properties("Runtime_Service_CanSignOff").ManagedValue = rs.GetRowCount(ID & "_CanSignOff") > 0
    End Sub

    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()

        ' Runs after the base disposal and drops both the budget data and its event subscription.
        DisposeBudget()
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        ' Reloaded on every layout. For read-only items LoadBudget only clears the warnings and
        ' starts no load.
        LoadBudget()
    End Sub

    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()

        ' Can only add the restriction on top of the base result, never lift it. The item becomes
        ' read-only when its start date lies before the editable limit.
        [ReadOnly] = [ReadOnly] OrElse Not StartDateAllowsEdit()
    End Sub

    ''' <summary>
    ''' Both dates lose their seconds component, for example 09:15:42 becomes 09:15:00. The start
    ''' date is also clamped to the editable limit.
    ''' </summary>
    Protected Overrides Sub OnPropertyValidate(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        If (sender.Name = "Service_DateStart" OrElse sender.Name = "Service_DateEnd") Then
            Dim dtmTemp As Date = NewValue
            dtmTemp = dtmTemp.AddSeconds(-dtmTemp.Second)
            NewValue = dtmTemp

            If (sender.Name = "Service_DateStart") Then
                'Frist start business event from propertys not to change date value
                Try
                    Dim tmpMinDate As Date = GetEditableAfterDate(Portal)
                    ' Date.MinValue means there is no limit, either because the user is an admin
                    ' or because no lock is configured.
                    If tmpMinDate > Date.MinValue AndAlso NewValue < tmpMinDate Then
                        ' A visible item gets the clamped value plus a balloon hint. An invisible
                        ' existing item has the change cancelled. An invisible new item silently
                        ' takes the clamped date.
                        NewValue = tmpMinDate
                        If Me.Visible Then
                            Dim properties As Collections.IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                            properties("MinDate") = Format(tmpMinDate, "Short Date")
                            sender.FindControl().BalloonBox(GetCaptionByKey("Service_DateStart.MinValue"), GetCaptionByKey("Service_DateStart"), "msgbox2", properties)
                        ElseIf Not ID = 0 Then
                            cancel = True
                        End If
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Start, end and quantity feed each other. A start change recomputes the end from the
    ''' quantity, an end change recomputes the quantity, and a quantity change recomputes the end.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            Case "Service_DateStart"
                If IsDate(sender.Value) Then
                    CalculateEnddate()
                Else
                    ' When the start is cleared, the end is cleared and the quantity reset,
                    ' because neither can be derived without a start.
                    Properties("Service_DateEnd").Value = Nothing
                    Properties("Service_Quantity").Value = 0
                End If
                ShowHideInputDateEnd()
            Case "Service_DateEnd"
                SetQuantity()
                ShowHideInputDateEnd()
            Case "Service_Quantity"
                CalculateEnddate()
                ShowHideInputDateEnd()
                ' The quantity feeds the effective-hours overrun, so the warnings are recomputed
                ' against the loaded budget data.
                UpdateBudgetWarnings()
            Case "Service_Clearable_Quantity"
                UpdateBudgetWarnings()
            Case "Service_Accounted_Quantity"
                UpdateBudgetWarnings()
            Case "Service_Clearable_Amount"
                UpdateBudgetWarnings()
            Case "Service_CostAmount"
                UpdateBudgetWarnings()

                'Changes that can alter the budget of the user to which can work in this service
            Case "Service_Project_ID"
                ' Prices and costs are not refreshed while SuppressSubRequests is set.
                If Not SuppressSubRequests Then
                    RefreshPrizeAndCost()
                End If
                ' Invisible items skip the background load; their budget is still checked on save
                ' through AssertProjectBudgetAllowsChanges.
                If Visible Then
                    LoadBudget()
                End If
            Case "Service_ProjectTask_ID"
                ' Reloads only when budget data exists and doesn't cover the new task. With no
                ' data loaded, nothing happens here.
                If m_BudgetInfo IsNot Nothing AndAlso Not m_BudgetInfo.IsValidForTask(sender.Value) Then
                    LoadBudget()
                End If
            Case "Service_Personnel_ID"
                If Not SuppressSubRequests Then
                    RefreshPrizeAndCost()
                End If
                If m_BudgetInfo IsNot Nothing AndAlso Not m_BudgetInfo.IsValidForEmployee(sender.Value) Then
                    LoadBudget()
                End If
        End Select

    End Sub


    ''' <summary>
    ''' The base checks run first and an end before the start always rejects the save. The budget
    ''' checks below run only when a restricted property changed and project info exists.
    ''' </summary>
    Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
        MyBase.OnBeforeSave(cancel)
        If Not cancel Then
            If CDate(Properties("Service_DateEnd").Value) < CDate(Properties("Service_DateStart").Value) Then
                Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("ServiceWrongEndDate", Nothing)
            End If
        End If

        If Not cancel AndAlso HasChangesRestrictedByProjectBudget() AndAlso m_ProjectInfo IsNot Nothing Then
            'and when the project does monitor the planned data then we can gather all relevant data from database
            If m_ProjectInfo.TimeBudgetMonitoring OrElse m_ProjectInfo.AmountBudgetMonitoring Then
                ' Projects that monitor budgets get the full database-backed check, which covers
                ' the task and employee rules as well. The manual checks below are then skipped.
                AssertProjectBudgetAllowsChanges()
                Return
            End If

            'even if the project doesn't organize plan data we need to check for valid scenarios like reporting of times on the (pseudo) tasks when the project only has one task and budgeting only per project
            Dim taskId As Long = Properties("Service_ProjectTask_ID").Value
            ' A project budgeted per task rejects entries without a task.
            If m_ProjectInfo.BudgetPerTask AndAlso taskId = 0 Then
                Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("BudgetPerTaskRequiresTasksInServices", Nothing)
            End If

            'in case the project requires plan data per task, ensure that the employee reporting on the task is allowed to do so (when the project is set up that way)
            If Not cancel AndAlso taskId <> 0 Then
                Dim personnelId As Long = Properties("Service_Personnel_ID").Value
                If personnelId <> 0 Then
                    ' ThisEmployeeCount counts the rows for this employee and EmployeesCount
                    ' counts all employees assigned to the task. Three assigned employees without
                    ' this one gives 0 and 3, which rejects the save. A task with no assignments
                    ' gives 0 and 0 and stays open to everyone.
                    Dim tt As Table = Portal.GetTableNoCacheUpdate("SELECT SUM(CASE WHEN ProjectTaskPersonnel_Personnel_ID = " & personnelId & " THEN 1 ELSE 0 END) AS ThisEmployeeCount, COUNT(*) AS EmployeesCount FROM terpProjectsTasksPersonnels WHERE ProjectTaskPersonnel_ProjectTask_ID = " & taskId)

                    If CInt(tt.GetValue(0, 0)) = 0 AndAlso CInt(tt.GetValue(0, 1)) > 0 Then
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("EmployeeNotAssignedOnTask", Nothing)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' The end is the start plus the quantity in hours, rounded to the nearest minute. For example,
    ''' 08:00 plus 1.26 h is 09:15:36, and because 36 &gt; 30 it becomes 09:16:00. With a quantity
    ''' of zero or less, the end is reset to the start, but only if it was already filled.
    ''' </summary>
    Private Sub CalculateEnddate()
        Dim dtmStart As Date = Properties("Service_DateStart").Value

        If dtmStart <> Nothing Then
            Dim decQuantity As Decimal = Properties("Service_Quantity").Value
            If decQuantity > 0 Then
                Dim dtmEnd As Date

                dtmEnd = dtmStart.AddHours(decQuantity)
                ' Exactly 30 seconds rounds down.
                If dtmEnd.Second > 30 Then
                    dtmEnd = dtmEnd.AddSeconds(60 - dtmEnd.Second)
                Else
                    dtmEnd = dtmEnd.AddSeconds(-dtmEnd.Second)
                End If

                Properties("Service_DateEnd").Value = dtmEnd
            Else
                If CDate(Properties("Service_DateEnd").Value) <> Nothing Then
                    Properties("Service_DateEnd").Value = dtmStart
                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' The quantity is the hours between start and end, rounded to two decimals; for example, 08:00
    ''' to 09:20 gives 1.33. A zero or negative span, or a missing date, gives 0.
    ''' </summary>
    Private Sub SetQuantity()
        If IsDate(Properties("Service_DateStart").Value) AndAlso IsDate(Properties("Service_DateEnd").Value) Then
            Dim decQuantity As Decimal = (CDate(Properties("Service_DateEnd").Value) - CDate(Properties("Service_DateStart").Value)).TotalHours
            decQuantity = Math.Round(decQuantity, 2)
            If decQuantity > 0 Then
                Properties("Service_Quantity").Value = decQuantity
            Else
                Properties("Service_Quantity").Value = 0
            End If
        Else
            Properties("Service_Quantity").Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Does nothing without a host. The end-date input is disabled when the end falls on a
    ''' different calendar day than the start, and enabled otherwise or when either date is missing.
    ''' </summary>
    Protected Overridable Sub ShowHideInputDateEnd()
        If Me.Host IsNot Nothing Then
            If IsDate(Properties("Service_DateStart").Value) AndAlso IsDate(Properties("Service_DateEnd").Value) Then
                If CDate(Properties("Service_DateEnd").Value).Date <> CDate(Properties("Service_DateStart").Value).Date Then
                    Host.Control("InputDateEnd").Enabled = False
                Else
                    Host.Control("InputDateEnd").Enabled = True
                End If
            Else
                Host.Control("InputDateEnd").Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stamps the current user and time as the visa only when the sign-off flag is set; otherwise
    ''' it returns without any message.
    ''' </summary>
    <OblaTec.BW2Browser.BusinessObjects.CallableAction()>
    Public Sub GiveVisa()
        If Properties("Runtime_Service_CanSignOff").Value Then
            Properties("Service_Visa_Personnel_ID").Value = Portal.User.ID
            Properties("Service_VisaDate").Value = Date.Now
        End If
    End Sub

#Region "Budget"

    Private Sub OnBudgetDataLoaded(sender As Object, args As EventArgs) Handles m_BudgetInfo.BudgetDataLoaded
        ' The handler can fire after the item was closed, and then updating the host must be
        ' skipped.
        If Not Me.IsClosed Then
            UpdateBudgetWarnings()
        End If
    End Sub

    ''' <summary>
    ''' All five warning keys are removed first, so warnings that no longer apply disappear. One
    ''' history entry is then added per current overrun. These keys must match the ones
    ''' GetOverrunWarnings produces.
    ''' </summary>
    Protected Overridable Sub UpdateBudgetWarnings()
        If Me.Host Is Nothing Then
            Return
        End If

        Dim warningTexts As String() = {"ProjectBudgetEffectiveHoursWarning", "ProjectBudgetAccountedHoursWarning", "ProjectBudgetClearableHoursWarning", "ProjectBudgetCostAmountWarning", "ProjectBudgetClearableAmountWarning"}

        For Each warningKey As String In warningTexts
            Host.RemoveHistoryEntry(warningKey)
        Next

        If m_BudgetInfo Is Nothing OrElse m_ProjectInfo Is Nothing Then
            Return
        End If

        ' The warnings are computed against the background-loaded data, while the save path uses
        ' its own fresh instance.
        Dim warnings As Dictionary(Of String, String) = GetOverrunWarnings(m_BudgetInfo)

        For Each warningKey As String In warnings.Keys
            Host.AddHistoryEntry(warningKey, warnings(warningKey), "msgbox1", 0, "", False, 0, 0)
        Next
    End Sub

    ''' <summary>
    ''' Makes five checks: three hour checks apply only with time monitoring and two amount checks
    ''' only with amount monitoring. A skipped check leaves the Decimal at Nothing, which is 0, so
    ''' it adds no warning. Each positive overrun is put into its caption as {0}. The dictionary
    ''' keys don't always match the caption names.
    ''' </summary>
    Private Function GetOverrunWarnings(budgetInfo As ServiceBudgetData) As Dictionary(Of String, String)
        Dim warnings As New Dictionary(Of String, String)
        Dim overrunAmount As Decimal = Nothing

        If Not m_ProjectInfo.TimeBudgetMonitoring OrElse budgetInfo Is Nothing Then
            overrunAmount = Nothing
        Else
            overrunAmount = budgetInfo.GetOverrunEffectiveHours(Properties("Service_Quantity").Value)
        End If

        If overrunAmount > 0 Then
            Dim budgetWarningText As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunEffectiveHoursWarning"), overrunAmount)
            warnings.Add("ProjectBudgetEffectiveHoursWarning", budgetWarningText)
        End If

        If Not m_ProjectInfo.TimeBudgetMonitoring OrElse budgetInfo Is Nothing Then
            overrunAmount = Nothing
        Else
            overrunAmount = budgetInfo.GetOverrunAccountedHours(Properties("Service_Accounted_Quantity").Value)
        End If

        If overrunAmount > 0 Then
            Dim budgetWarningText As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunAccountedHoursWarning"), overrunAmount)
            warnings.Add("ProjectBudgetAccountedHoursWarning", budgetWarningText)
        End If

        If Not m_ProjectInfo.TimeBudgetMonitoring OrElse budgetInfo Is Nothing Then
            overrunAmount = Nothing
        Else
            overrunAmount = budgetInfo.GetOverrunClearableHours(Properties("Service_Clearable_Quantity").Value)
        End If

        If overrunAmount > 0 Then
            Dim budgetWarningText As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunClearableHoursWarning"), overrunAmount)
            warnings.Add("ProjectBudgetClearableHoursWarning", budgetWarningText)
        End If

        If Not m_ProjectInfo.AmountBudgetMonitoring OrElse budgetInfo Is Nothing Then
            overrunAmount = Nothing
        Else
            overrunAmount = budgetInfo.GetOverrunRevenue(Properties("Service_Clearable_Amount").Value)
        End If

        If overrunAmount > 0 Then
            Dim budgetWarningText As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunServiceRevenueWarning"), overrunAmount)
            warnings.Add("ProjectBudgetClearableAmountWarning", budgetWarningText)
        End If

        If Not m_ProjectInfo.AmountBudgetMonitoring OrElse budgetInfo Is Nothing Then
            overrunAmount = Nothing
        Else
            overrunAmount = budgetInfo.GetOverrunCosts(Properties("Service_CostAmount").Value)
        End If

        If overrunAmount > 0 Then
            Dim budgetWarningText As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunServiceCostsWarning"), overrunAmount)
            warnings.Add("ProjectBudgetCostAmountWarning", budgetWarningText)
        End If

        Return warnings
    End Function

    ''' <summary>
    ''' Returns True as soon as any listed property reports a change.
    ''' </summary>
    Protected Overridable Function HasChangesRestrictedByProjectBudget() As Boolean
        For Each propertyName As String In RestrictedByProjectBudget
            If Properties(propertyName).HasChanged Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Loads a fresh copy synchronously instead of using m_BudgetInfo, so the save is judged on
    ''' current database data even while a background load is still pending. The checks run in this
    ''' order: task rule, employee rule, then overruns.
    ''' </summary>
    Protected Overridable Sub AssertProjectBudgetAllowsChanges()
        If m_ProjectInfo Is Nothing Then
            Return
        End If

        If Not m_ProjectInfo.TimeBudgetMonitoring AndAlso Not m_ProjectInfo.AmountBudgetMonitoring Then
            Return
        End If

        Dim budgetInfo As New ServiceBudgetData(ID, Properties("Service_Project_ID").Value, Properties("Service_ProjectTask_ID").Value, Properties("Service_Personnel_ID").Value, Portal)
        budgetInfo.SetCurrencyConversionData(m_ProjectInfo.CurrencyId, m_ProjectInfo.CompanyId, m_ProjectInfo.CurrencyRate, m_ProjectInfo.InputCurrencyRate)

        budgetInfo.Load()

        'asert user has no right to write (anymore). Check needs to be done here because user might have both service write rights and project/task read rights but not detail budget data rights
        'the latter will disqualify the user from writing data in the service (as no (estimated/actual) revenues can be assigned)
        If Not budgetInfo.IsReportingOnTaskAllowed Then
            Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("BudgetPerTaskRequiresTasksInServices", Nothing)
        End If

        'in case the project requires plan data per task, ensure that the employee reporting on the task is allowed to do so (when the project is set up that way)
        If Not budgetInfo.CanEmployeeReportOnTask Then
            Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("EmployeeNotAssignedOnTask", Nothing)
        End If

        Dim warnings As Dictionary(Of String, String) = GetOverrunWarnings(budgetInfo)

        If warnings.Count > 0 Then
            ' Only one warning text becomes the message: the first one the dictionary enumerates.
            Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException(warnings.Values.First(), Nothing)
        End If
    End Sub


#End Region


    ''' <summary>
    ''' When costs are synchronized, the cost amount copies the clearable amount, and the cost price
    ''' becomes amount / quantity rounded to two decimals. A quantity of 0 is treated as 1, so 150
    ''' at quantity 0 gives a price of 150, while 150 at 2.5 h gives 60. Otherwise the cost amount
    ''' is price × quantity rounded with Math.Round's default to-even rule; for example, 48.5 × 1.33
    ''' = 64.505 gives 64.50.
    ''' </summary>
    Protected Overrides Sub UpdateCostAmount()
        Dim decQuantity As Decimal = Properties("Service_Quantity").Value
        If Properties("Service_CostSynchronized").Value = True Then
            If decQuantity = 0 Then
                decQuantity = 1
            End If

            Properties("Service_CostAmount").ManagedValue = Properties("Service_Clearable_Amount").Value
            Properties("Service_CostPrize").ManagedValue = Math.Round(CDec(Properties("Service_CostAmount").Value) / decQuantity, 2)
        Else
            Properties("Service_CostAmount").ManagedValue = Math.Round(CDec(Properties("Service_CostPrize").Value) * decQuantity, 2)
        End If
    End Sub

    ''' <summary>
    ''' Converts costs using the item's input currency rate property.
    ''' </summary>
    Protected Overrides Sub UpdateCostCC()
        Dim decRate As Decimal = CDec(Properties("Service_Input_CurrencyRate").Value)
        UpdateCostCCByRate(Me.CurrencyID, decRate)
    End Sub

    ''' <summary>
    ''' Converts costs using the item's currency rate property.
    ''' </summary>
    Protected Overrides Sub UpdateCostBC()
        Dim decRate As Decimal = CDec(Properties("Service_CurrencyRate").Value)
        UpdateCostBCByRate(Me.CurrencyID, decRate)
    End Sub

    ''' <summary>
    ''' A zero PricePerProductUnits means a flat rate: the price becomes the clearable amount
    ''' directly, and the branch also avoids dividing by zero. Otherwise the unit price is price /
    ''' units rounded to the currency's decimal places; for example, 90 for 1.5 units gives 60. The
    ''' cost price is set in both cases.
    ''' </summary>
    Protected Overrides Sub SetServicePrice(PriceInfo As Nortavex.Business.Products.ServicePriceCalculator.ServicePriceInfo)
        If (PriceInfo.PricePerProductUnits = 0) Then
            Properties("Service_IsFlatrate").Value = True
            Properties("Service_Clearable_Amount").Value = PriceInfo.Price
        Else
            Properties("Service_IsFlatrate").Value = False
            Properties("Service_Prize").ManagedValue = Math.Round(PriceInfo.Price / CDec(PriceInfo.PricePerProductUnits), CInt(Nortavex.Business.CurrencyCalculatorFactory.Instance.GetCurrency(CurrencyID).DecimalPlaces))
        End If

        Properties("Service_CostPrize").ManagedValue = PriceInfo.Costs
    End Sub

    ''' <summary>
    ''' Admins and new items (ID = 0) can always edit; existing items are locked when their start
    ''' lies before the limit.
    ''' </summary>
    Protected Overridable Function StartDateAllowsEdit() As Boolean
        If Portal.User.IsAdmin Then
            Return True
        End If

        Dim minDate As Date = GetEditableAfterDate(Portal)

        'if the date is filled
        If Not ID = 0 Then
            If Properties("Service_DateStart").ValueAsDateTime < minDate Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Admins get Date.MinValue, meaning no limit. Otherwise the limit is the later of the registry
    ''' lock date and the server date minus LockServicesAfterDays. For example, with 10 days
    ''' configured, entries starting more than ten days before the server's current date are locked.
    ''' </summary>
    Public Shared Function GetEditableAfterDate(ByVal portal As OblaTec.BW2Browser.Portal) As Date
        'set to lowest possible editable date
        If portal.User.IsAdmin Then
            Return Date.MinValue
        End If

        Dim minDate As Date = Nortavex.Business.Constants.CustomerServices.Registry.LockServicesUpToDate.Value

        Dim locktime As Integer = Nortavex.Business.Constants.CustomerServices.Registry.LockServicesAfterDays.Value
        ' The integer acts as the condition: any nonzero day count enables the rolling limit, and
        ' 0 disables it.
        If locktime Then
            Dim tmpDate As Date = portal.ServerDate.Date.AddDays(-locktime)
            If tmpDate > minDate Then
                minDate = tmpDate
            End If
        End If

        Return minDate
    End Function

End Class
End Namespace
