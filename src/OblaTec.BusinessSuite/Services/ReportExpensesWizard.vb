' Lets the user pick expenses from a grid, assign them to the parent expense report and mark them
' processed. OnCreate registers the toolbar commands and the runtime filter properties. Changing a
' filter property refreshes the grid. SaveExpense first runs
' AssertSelectedServicesAreReadyForReporting, then writes every selected expense in a single
' database script.
Imports Nortavex.Business
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.PropertyGrid
Imports OblaTec.BW2Global

Namespace Services
Public Class ReportExpensesWizard
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Registers the two menu commands and the runtime properties. The grid refresh in
    ''' OnSyncUIState and the checks in AssertSelectedServicesAreReadyForReporting both read these
    ''' properties by name.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Menus.Add("SaveExpense","SaveExpense","additem", "")
        Menus.Add("Close","Close", "", "")

        Properties.Add("Runtime_Company_ID",BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,True, Nothing, 0).ReadOnly =  True
        With Properties.Add("Runtime_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Nothing, 0)
            .BrowseGUID = Constants.Projects.Groups.Projects.Guid
            ' The bracketed placeholder is filled from the current Runtime_Company_ID value, so
            ' only that company's projects pass validation.
            .UserValidationRuleSQL = "Project_Company_ID=[{Runtime_Company_ID}]"
        End With

        Properties.Add("Runtime_Personnel_ID",BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,True, Nothing, 0).ReadOnly =  True

        With Properties.Add("Runtime_Currency_ID",BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,True, Nothing, 0)
            .BrowseGUID = Constants.Finance.Objects.Currency.Guid
            .ReadOnly = False
        End With

        With Properties.Add("Runtime_MeansOfPayment_ID",BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,True, Nothing, 0)
            .BrowseGUID = Constants.CustomerServices.Objects.MeansOfPayment.Guid
            ' Only means of payment belonging to the current Runtime_Personnel_ID pass validation.
            .UserValidationRuleSQL = "MeansOfPayment_Personnel_ID=[{Runtime_Personnel_ID}]"
            .ReadOnly = False
        End With


        ' This flag decides whether the third consistency check compares currencies or means of
        ' payment.
        Properties.Add("Runtime_Reimbursable",BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,True, Nothing, 0).ReadOnly = True
    End Sub

    ''' <summary>
    ''' Overridable, so a derived class can replace the toolbar layout that OnFillToolBar builds.
    ''' </summary>
    Protected Overridable Sub AddMenuItemsToToolBar()
        Host.ToolBar.Add(Menus("SaveExpense"),True, 0)
        Host.ToolBar.AddSeparator()
        Host.ToolBar.Add(Menus("Close"),True, 0)
        Host.ToolBar.AddSeparator()
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        AddMenuItemsToToolBar()
    End Sub

    ''' <summary>
    ''' If SaveExpense throws, the close step is never reached and the wizard stays open.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        If Key = "SaveExpense" Then
            Me.SaveExpense()
            If ShouldBeClosedAfterTransfer() Then
                Me.Close()
            End If
        End If
        If Key = "Close" Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Empty input returns at once without querying the database. Otherwise failures are signalled
    ''' only by exceptions, and SaveExpense ignores the return value.
    ''' </summary>
    Protected Function  AssertSelectedServicesAreReadyForReporting(expenseIds() as Long) As Boolean
        If expenseIds.Count = 0 Then
            Return True
        End If

        Dim currencyId As Long  = CLng(Properties("Runtime_Currency_ID").Value)
        Dim meanOfPaymentId As Long = CLng(Properties("Runtime_MeansOfPayment_ID").Value)
        Dim reimbursable As Boolean = Properties("Runtime_Reimbursable").ValueAsBoolean

        ' In VB this declares three elements, indexes 0 to 2, one for each check.
        Dim queries(2) as String
        ' Counts selected services that are either not in the submitted status or have no visa
        ' personnel.
        queries(0) = "SELECT count(*) AS cnt FROM terpServices INNER JOIN terpExpenses On " & _
            "Expense_ID = Service_ID " & _
            " WHERE (Expense_Status_Dimension_ID <> " & Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id & " OR " & _
            "Service_Visa_Personnel_ID IS NULL) AND " & _
            "Service_ID IN (" & String.Join(",",expenseIds) & ")"

        ' Counts selected expenses whose means of payment has a reimbursable flag different from
        ' the wizard's flag.
        queries(1) = "SELECT count(*) AS cnt FROM terpExpenses  INNER JOIN terpMeansOfPayments ON MeansOfPayment_ID = Expense_MeansOfPayment_ID WHERE MeansOfPayment_Reimbursable <> " & CDBStr(reimbursable) & " AND " & _
            "Expense_ID IN (" & String.Join(",",expenseIds) & ")"

        ' With an explicit currency or means of payment, every expense must match it. With 0,
        ' every expense must match the first selected one. For example, ids {5,8,9} with currency
        ' 0 must all share expense 5's reimbursement currency.
        If reimbursable Then
            If currencyId <> 0 Then
                queries(2) ="SELECT count(*) AS cnt FROM terpExpenses  WHERE NOT Expense_Reimbursement_Currency_ID = " & currencyId & " AND " & _
                    "Expense_ID IN (" & String.Join(",",expenseIds) & ")"

            Else

                queries(2) ="SELECT count(*) AS cnt FROM terpExpenses  WHERE NOT Expense_Reimbursement_Currency_ID IN " & _
                    " (SELECT Expense_Reimbursement_Currency_ID FROM terpExpenses WHERE Expense_ID = " & expenseIds(0) & ") AND " & _
                    "Expense_ID IN (" & String.Join(",",expenseIds) & ")"

            End If
        Else
            If meanOfPaymentId <> 0 Then
                queries(2) ="SELECT count(*) AS cnt FROM terpExpenses  WHERE NOT Expense_MeansOfPayment_ID = " & meanOfPaymentId & " AND " & _
                    "Expense_ID IN (" & String.Join(",",expenseIds) & ")"

            Else

                queries(2) ="SELECT count(*) AS cnt FROM terpExpenses  WHERE NOT Expense_MeansOfPayment_ID IN " & _
                    " (SELECT Expense_MeansOfPayment_ID FROM terpExpenses WHERE Expense_ID = " & expenseIds(0) & ") AND " & _
                    "Expense_ID IN (" & String.Join(",",expenseIds) & ")"

            End If

        End If


        ' All three counts come back from one call, in the same order as the queries.
        Dim cnts() As Object = Portal.GetSQLValues(queries)


        ' The checks run in order, so only the first nonzero count is reported.
        If CInt(cnts(0)) > 0 Then
            Throw New Nortavex.LocalizableException("NotSignedServicesInvoicingError", "Not signed services can not be invoiced!")
        End If

        If CInt(cnts(1)) > 0 Then
               Throw New Nortavex.LocalizableException("ExpenseReportLinesWrongReimbursable", "Reimbursable and non-reimbursable expenses can not be reported together")
        End If

        If CInt(cnts(2)) > 0 Then
            If reimbursable Then
                Throw New Nortavex.LocalizableException("ExpenseReportLinesWrongCurrency", "Currency of reimbursable expenses do not match")
            Else
                Throw New Nortavex.LocalizableException("ExpenseReportLinesWrongMeansOfPayment", "Currency of non-reimbursable expenses do not match")
            End If

        End If

    End Function

    Private Sub SaveExpense()
        Dim group As Long()
        ' Takes the IDs selected in the grid. The group output is not used here.
        Dim expenseIds() As Long = CType(Me.Host.Control("TreeGrid1"), TreeGrid).GetSelectedIDs(group)
        ' Runs before the script is built, so a failed check writes nothing.
        AssertSelectedServicesAreReadyForReporting(expenseIds)
        ' Every expense update is queued in one transaction and committed together when the script
        ' executes.
        Using script As DBScript = Me.Portal.CreateDBScript
            script.AddBeginTransaction
            script.AddCommitAllTransactionsOnExecute
            For i As Integer = 0 To expenseIds.Length - 1
                Dim expenseId As Long = expenseIds(i)
                Dim expense As BusinessItem = OpenItem(expenseId,BusinessItem.OpenStyle.Normal, Nothing)
                ' A parent with ID 0 has not been saved yet. In that case a ResolveID built from
                ' its UniqueId is assigned instead of 0.
                Dim parentId as Object = Me.Parent.ID.ToString()
                If Me.Parent.ID = 0L Then
                    parentId = New ResolveID(Me.Parent.UniqueId)
                End If

                expense.Properties("Expense_ExpenseReport_ID").ManagedValue = parentId
                expense.Properties("Expense_Status_Dimension_ID").ManagedValue = Constants.CustomerServices.Dimensions.ExpenseStatusProcessed.Id
                expense.SaveAndCloseToDBScript(script, False)
            Next i
            Try
                ' Errors are logged and rethrown, so the caller still sees them. Using disposes
                ' the script on both paths.
                script.Execute

            Catch ex As Exception
                Portal.Trace.Log(ex,Me)
                Throw
            End Try


        End Using

    End Sub

    ''' <summary>
    ''' The grid is refreshed only when one of the four filter properties changes. A null reason
    ''' causes no refresh.
    ''' </summary>
    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)
        If Not reason Is Nothing Then
            If reason.Name = "Runtime_Project_ID" OrElse _
               reason.Name = "Runtime_Personnel_ID" OrElse _
               reason.Name = "Runtime_Currency_ID" OrElse _
                reason.Name = "Runtime_MeansOfPayment_ID" Then
                Me.Host.Control("TreeGrid1").RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True here, so the wizard closes after saving. A derived class can override this to
    ''' keep it open.
    ''' </summary>
    Protected Overridable Function ShouldBeClosedAfterTransfer() As Boolean
        return True
    End Function
End Class
End Namespace
