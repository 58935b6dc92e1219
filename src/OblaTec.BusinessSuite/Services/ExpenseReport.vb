' Drives an expense report document: a purchase-document-based business item that groups an
' employee's expense lines, follows them through the in-progress, released, approved and completed
' statuses, and can turn a reimbursable report into one creditor invoice. UI hooks (create,
' layout, menu and grid events) keep the reimbursement fields, their required flags and the
' container visibility in step with the reimbursable flag and the employee. The cached line
' presence in m_HasLines is refreshed by UpdateHasLines, which also copies the reimbursement
' currency or means of payment from the lines and then re-applies read-only state. Status changes,
' invoice creation and line detaching queue their writes in a DBScript transaction that is
' executed once. The shared helpers let other documents unlink an invoice, recompute the closed
' status and refresh report totals inside their own scripts.
#Region "Imports"

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Purchase.Documents
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Constants.Purchase
Imports OblaTec.BusinessSuite.Financials.Documents
Imports System.Text

#End Region

#Region "Namespaces"

Namespace Services

#End Region

	''' <summary>
	''' Expense report business item; extends DocumentBase, so status, numbering, account and save
	''' behaviour come from the purchase document base and are only adjusted here.
	''' </summary>
	Public Class ExpenseReport
		Inherits DocumentBase

		''' <summary>
		''' Name of the host control that lists the report's expense lines; OnLayout and
		''' OnControlEvent both find the grid by this name.
		''' </summary>
		Private Const ExpenseTreeGridName As String = "TGExpenses"
		''' <summary>
		''' Single key used as the menu key, its caption key and the menu item click key, so
		''' renaming it affects all three.
		''' </summary>
		Private Const AddExpensesMenuKey As String = "AddExpensesToReport"

#Region "Properties"

		''' <summary>
		''' Lazy cache of whether the saved report has expense lines; it is empty until the first
		''' HasLines call or until UpdateHasLines runs.
		''' </summary>
		Private m_HasLines As Nullable(Of Boolean)

#End Region

#Region "Functions"

		''' <summary>
		''' Returns the cached line flag and fills it on first use. UpdateHasLines sets the field
		''' before it calls SetReadOnly, which calls back into here, so that callback reads the
		''' cache and does not re-enter UpdateHasLines.
		''' </summary>
		Private Function HasLines() As Boolean
			If Not m_HasLines.HasValue Then
				UpdateHasLines()
			End If
			Return m_HasLines.Value
		End Function

#End Region

#Region "Subs"

#Region "Events"

#Region "BI Events"

		''' <summary>
		''' Sets up a new report and the reimbursement UI. Later changes to the fields set here go
		''' through OnPropertyChanged.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' Registers the add-expenses menu that OnLayout places on the grid toolbar and that
			' SetReadOnly and OnSyncUIState enable or disable.
			Me.Menus.Add(AddExpensesMenuKey, AddExpensesMenuKey, "services_checked", "")
			' An ID of 0 means an unsaved new report, so defaults are set only once and never
			' overwrite stored values.
			If Me.ID = 0 Then
				Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").ManagedValue = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id
				Me.Properties.Item("PurchaseDocument_Number").AllowManagedUpdate = True
				' The rate is fixed at 1 because the next line sets the document currency to the
				' base currency.
				Me.Properties.Item("PurchaseDocument_CurrencyRate").ManagedValue = 1
				Me.Properties.Item("PurchaseDocument_Currency_Id").Value = ContainerFactory.GetItem(Of ICurrencyCalculator)(Nothing).BaseCurrency.Id
				Me.Properties.Item("PurchaseDocument_Currency_Id").ReadOnly = True
				' Fills company, site and, for reimbursable reports, the account from the employee
				' preset on the new item.
				UpdatePersonnelData()
			End If
			' Runs for new and existing reports, so the required flags and the reimbursement
			' container match the stored reimbursable flag.
			UpdateReimbursementState()
		End Sub

		''' <summary>
		''' Repeats the reimbursement refresh once layout is done, since the container visibility
		''' step does nothing while Host is not set.
		''' </summary>
		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()
			UpdateReimbursementState()
		End Sub

		''' <summary>
		''' Re-evaluates the add-expenses menu whenever the UI syncs after a status change; a null
		''' reason is skipped because there is no property to inspect.
		''' </summary>
		Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
			MyBase.OnSyncUIState(reason)
			If reason IsNot Nothing Then
				Select Case reason.Name
					Case "PurchaseDocument_Status_Dimension_ID"
						' Expenses can be added only while the report is in progress; released,
						' approved or completed reports disable the menu.
						Me.Menus(AddExpensesMenuKey).Enabled = CType(Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").Value, Long) = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id
				End Select
			End If
		End Sub

		''' <summary>
		''' Adds the add-expenses menu to the expense grid's toolbar in a new cell. The lookup by
		''' AddExpensesMenuKey needs the menu registered in OnCreate.
		''' </summary>
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			Dim TGExpenses As TreeGrid = Me.Host.Control(ExpenseTreeGridName)
			TGExpenses.ToolBar.Add(Me.Menus(AddExpensesMenuKey), True, TGExpenses.ToolBar.AddCell(False))
		End Sub

#End Region

#Region "Menus"

		''' <summary>
		''' Handles the add-expenses menu after the base class has processed the click.
		''' </summary>
		Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClick(Key, button)
			Select Case Key
				Case AddExpensesMenuKey
					Try
						' The report is saved first, so it has an ID and stored employee, currency
						' and means of payment before the wizard links expenses to it. If saving
						' fails, the wizard is not opened.
						If Me.Save() Then
							ReportExpenses()
						End If
					Catch ex As BW2DataException
						' Data errors from saving or from the wizard are passed to the base
						' handler without rethrowing, so the click ends quietly.
						Me.OnDataException(ex, False)
					End Try
			End Select
		End Sub

#End Region

#Region "Data"

		''' <summary>
		''' Reacts to edits of the employee and the reimbursable flag; every other property is left
		''' to the base class.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                Case "PurchaseDocument_Personnel_ID" 'changing employee should change the company of the document in case the employee works in a different company than the one on the form
                    UpdatePersonnelData()
                Case "ExpenseReport_Reimbursable"   'changing from reimbursible to non reimbursable and backwards should trigger a lot of actions
                    ' Switching to reimbursable reloads the employee data, which now also sets the
                    ' account. Switching back clears every reimbursement-only value.
                    If CBool(sender.Value) Then
                        UpdatePersonnelData()
                    Else
                        ResetReimbursementValues()
                    End If
                    ' Runs after either branch, so the required flags and the container follow the
                    ' new value of the flag.
                    UpdateReimbursementState()
            End Select
        End Sub

		''' <summary>
		''' Shared pre-delete check. Throwing a cancelled exception stops the deletion when the
		''' report is linked to a creditor invoice or still has expenses. For example, a report with
		''' no invoice and 2 expenses fails the third test.
		''' </summary>
		Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
			' The LEFT JOIN and GROUP BY give exactly one row per existing report, with
			' ExpenseCount 0 when it has no expenses. ItemID is concatenated into the SQL as a
			' number.
			Dim dt As Table = DeleteInfo.Portal.GetTableNoCacheUpdate("SELECT ExpenseReport_ID, ExpenseReport_Reimbursement_PurchaseDocument_ID , COUNT(Expense_ID) AS ExpenseCount, SUM(CASE WHEN Expense_FinancialTransfer_ID IS NOT NULL THEN 1 ELSE 0 END) AS TransferredExpenseCount " &
																		"FROM terpExpensesReports JOIN terpPurchaseDocuments ON PurchaseDocument_ID = ExpenseReport_ID " &
																		"LEFT JOIN terpExpenses ON Expense_ExpenseReport_ID = ExpenseReport_ID " &
																		"WHERE ExpenseReport_ID = " & ItemID & " " &
																		"GROUP BY ExpenseReport_ID, ExpenseReport_Reimbursement_PurchaseDocument_ID")
			' Zero rows means the report row or its purchase document row is missing, so the
			' status cannot be checked and the delete is refused.
			If dt.RowCount <> 1 Then Throw New BW2CancelledException("Cannot validate export report status", Nothing)
			If CLng(dt.GetValue(0, "ExpenseReport_Reimbursement_PurchaseDocument_ID")) <> 0 Then Throw New BW2CancelledException("An expense report with existing creditor invoices cannot be deleted", Nothing)
			If CInt(dt.GetValue(0, "ExpenseCount")) > 0 Then Throw New BW2CancelledException("An expense reports with expense lines cannot be deleted", Nothing)
		End Sub

#End Region

#Region "Controls"

		''' <summary>
		''' Replaces the grid's default delete for expense lines: lines are detached from the
		''' report, not deleted. Events from other controls pass straight to the base.
		''' </summary>
		Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
			If sender.Name = ExpenseTreeGridName Then
				Dim TG As TreeGrid = sender
				Select Case e.Name
					Case "MenuItem.DeleteItem"
						' Marks the delete event as handled before the base handler is called at
						' the end of this method.
						e.Handled = True
						' Lines may be detached only while the report is in progress. Afterwards
						' the line cache, read-only state and the saved report are refreshed.
						If CLng(Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").Value) = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id Then
							DeleteExpenseReportItems(TG)
							UpdateHasLines()
							Me.Save()
						Else
							Dim MsgKey As String = "ExpenseReportWrongStatus"
							' Interactive UI-thread calls get a message box; any other caller,
							' such as automation, gets a cancelled exception carrying the same
							' message key.
							If (Portal.Application.Interactive And Portal.Application.OnWinFormsUIThread) Then
								MyBase.MsgBox(MsgKey, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
							Else
								Throw New BW2CancelledException(MsgKey, Nothing)
							End If
						End If
				End Select
			End If
			MyBase.OnControlEvent(sender, e)
		End Sub

		''' <summary>
		''' Asks for confirmation, then detaches every selected expense in one transaction: each
		''' expense loses its report link and goes back to the submitted status.
		''' </summary>
		Private Sub DeleteExpenseReportItems(ByVal TG As TreeGrid)
			Dim IsMultiselection As Boolean = TG.AreMultipleRowsSelected()

			' A prompt key configured on the grid wins; otherwise the generic singular or plural
			' delete prompt is chosen from the selection count.
			Dim MsgKey As String = TG.DeletionPromptKey
			If MsgKey = "" Then
				If IsMultiselection Then
					MsgKey = "BW2ItemsDeletePrompt"
				Else
					MsgKey = "BW2ItemDeletePrompt"
				End If
			End If

			If Host.BusinessItem.MsgBox(MsgKey, "BW2ItemDeleteTitle", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") = MessageBoxButton.Yes Then
                ' Selected row IDs are the expense IDs opened below.
                Dim IDs As Long() = TG.GetSelectedIDs()

                Dim bi As BusinessItem = Nothing
				Try
                    ' All expense saves are queued on one script with a begin-transaction and
                    ' commit-on-execute, so either every selected expense is detached or none are.
                    Using DBS = Portal.CreateDBScript()
                        DBS.AddBeginTransaction()
                        DBS.AddCommitAllTransactionsOnExecute()
                        For i As Integer = 0 To IDs.Count - 1
                            ' Each expense is opened for write and saved and closed into the
                            ' script; nothing reaches the database before DBS.Execute.
                            bi = MyBase.OpenItem(IDs(i), BusinessItem.OpenStyle.OpenForWrite, Nothing)
                            bi.Properties.Item("Expense_ExpenseReport_ID").ManagedValue = Nothing
                            bi.Properties.Item("Expense_Status_Dimension_ID").ManagedValue = CustomerServices.Dimensions.ExpenseStatusSubmitted.Id
                            bi.SaveAndCloseToDBScript(DBS, False)
                        Next
                        DBS.Execute()
                    End Using

				Catch ex As PelriVexException
					' The exception's Mark is turned into a caption key, and its caption is shown
					' as the message instead of propagating the exception.
					Dim sMark As String = CStr(ex.Mark)
					Me.MsgBox(MyBase.GetCaptionByKey(sMark), "DeleteException", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Finally
					' Only the last opened expense is referenced here; it is closed if an error
					' left it open.
					If bi IsNot Nothing AndAlso Not bi.IsClosed Then bi.Close()
					' Runs whether or not the detach succeeded, so read-only and menu state follow
					' the report's current status and line cache.
					SetReadOnly()
				End Try
			End If
		End Sub

#End Region

#End Region

#Region "State Maintenance"

        ''' <summary>
        ''' Extends the base account defaults with a tax code and a product. Existing values are
        ''' never overwritten.
        ''' </summary>
        Protected Overrides Sub SetAccountRelatedProperties()
            MyBase.SetAccountRelatedProperties()
            If Me.Properties.Item("PurchaseDocument_Taxcode_ID").IsEmpty Then
                If Me.CompanyId <> 0 Then
                    ' The company's expense-report tax code is read from the cache; a report
                    ' without a company is skipped.
                    Me.Properties.Item("PurchaseDocument_Taxcode_ID").Value = Portal.Cache.GetItemID(Me.CompanyId, "[{Company_ExpenseReport_Taxcode_ID}]")
                End If
            End If

            If Me.Properties.Item("ExpenseReport_Product_ID").IsEmpty Then
                Dim accountId As Long = Me.Properties.Item("PurchaseDocument_Account_ID").ValueAsInt64
                If accountId <> 0 Then
                    ' The product and variant come from the account's purchase defaults. Any row
                    ' count other than 1 leaves both properties empty.
                    Dim tbl As Table = Me.GetTable("SELECT Account_Purchase_Product_ID, Account_Purchase_ProductVariant_ID FROM terpAccounts WHERE Account_ID = " & accountId)
                    If tbl.RowCount = 1 Then
                        Dim productId As Long = tbl.GetValue(0, "Account_Purchase_Product_ID")
                        Dim productVariantId As Long = tbl.GetValue(0, "Account_Purchase_ProductVariant_ID")
                        Me.Properties.Item("ExpenseReport_Product_ID").Value = productId
                        Me.Properties.Item("RuntimePV_ExpenseReport_ProductVariant_ID").Value = productVariantId
                    End If
                End If
            End If
		End Sub

		''' <summary>
		''' Adds expense-report locking to the base read-only logic.
		''' </summary>
		Protected Overrides Sub SetReadOnly()
			MyBase.SetReadOnly()
			' On an editable report, the employee and the reimbursable flag are locked once lines
			' exist, because UpdateHasLines copies the lines' currency or means of payment onto
			' the report.
			If Not MyBase.ReadOnly Then
				Me.Properties.Item("PurchaseDocument_Personnel_ID").ReadOnly = Me.HasLines
				Me.Properties.Item("ExpenseReport_Reimbursable").ReadOnly = Me.HasLines
			End If

			' The key check lets this run when the add-expenses menu has not been registered.
			If Me.Menus.KeyExists(AddExpensesMenuKey) Then
				' The menu is enabled only for an editable report that is in progress; for
				' example, a released report disables it even if editing is otherwise allowed.
				Me.Menus.Item(AddExpensesMenuKey).Enabled = Not MyBase.ReadOnly AndAlso CType(Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").Value, Long) = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id
			End If

		End Sub

		''' <summary>
		''' Points auto numbering at the expense report's own number sequence filter instead of the
		''' base purchase document filter.
		''' </summary>
		Protected Overrides Sub SetAutoNumberFilter()
			MyBase.SetAutoNumberFilter()
			Me.Properties.Item("Runtime_AutoNumberFilter").ManagedValue = "PurchaseDocument_Number_ExpenseReport"
		End Sub

		''' <summary>
		''' Non-reimbursable reports produce no payable document, so the base currency check of the
		''' financial account is skipped for them.
		''' </summary>
		Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
			If Not Me.Properties.Item("ExpenseReport_Reimbursable").ValueAsBoolean Then
				Return True
			End If
			Return MyBase.CheckFinancialAccountCurrencyIsValid()
		End Function

#End Region

#Region "Helpers"

		''' <summary>
		''' Copies company, site and, for reimbursable reports, the payable account from the
		''' employee record. An employee ID of 0 or a missing employee row leaves the document
		''' unchanged.
		''' </summary>
		Private Sub UpdatePersonnelData()

			Dim personnelID As Long = CLng(Me.Properties.Item("PurchaseDocument_Personnel_ID").Value)
			If personnelID <> 0 Then
				Dim sql As String = "SELECT Personnel_Company_ID, Personnel_CompanySite_ID, Personnel_Account_ID FROM terpPersonnels WHERE Personnel_ID = " & personnelID
				Dim dt As Table = Portal.GetTable(sql)

				If dt.RowCount > 0 Then
					' GetValue without a row index reads the first row; the query filters by
					' primary key, so there is at most one.
					Me.Properties.Item("PurchaseDocument_Company_ID").Value = CLng(dt.GetValue("Personnel_Company_ID"))
					Me.Properties.Item("PurchaseDocument_CompanySite_ID").Value = CLng(dt.GetValue("Personnel_CompanySite_ID"))
					' A non-reimbursable report keeps no account, matching
					' ResetReimbursementValues, which clears it.
					If Me.Properties.Item("ExpenseReport_Reimbursable").ValueAsBoolean Then
						Me.Properties.Item("PurchaseDocument_Account_ID").Value = CLng(dt.GetValue("Personnel_Account_ID"))
					End If
				End If

			End If

		End Sub

		''' <summary>
		''' Refreshes m_HasLines from the database and keeps the report's reimbursement currency or
		''' means of payment in line with its expenses, then re-applies read-only state.
		''' </summary>
		Private Sub UpdateHasLines()
			Dim setMeansOfPayment As Boolean = False
			Dim setReimbursementCurrency As Boolean = False
			Dim isReimbursible As Boolean = Me.Properties.Item("ExpenseReport_Reimbursable").ValueAsBoolean
			' Only a saved, in-progress report is inspected. Other reports count as having no
			' lines here, which unlocks nothing because those statuses are already read-only.
			If Me.ID <> 0 AndAlso CLng(Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").Value) = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id Then
				' TOP 1 takes one sample line. The code assumes every line of the report shares
				' the same currency or means of payment, as the wizard is called with those values
				' locked.
				Dim dt As Table = Me.Portal.GetTable("SELECT TOP 1 Expense_Reimbursement_Currency_ID, Expense_MeansOfPayment_ID " & "FROM terpExpenses " & "WHERE Expense_ExpenseReport_ID=" & Me.ID)
				' No lines: both flags are set, so both the reimbursement currency and the means
				' of payment are cleared below.
				If dt.RowCount = 0 Then
					m_HasLines = False
					setMeansOfPayment = True
					setReimbursementCurrency = True
				Else
					m_HasLines = True
					If isReimbursible Then
						' Reimbursable reports take their reimbursement currency from the lines. A
						' line without one is treated as inconsistent data and stops the refresh.
						Dim datasource As Long = CLng(dt.GetValue("Expense_Reimbursement_Currency_ID"))
						If datasource <> 0 Then
							' The value is written only when it differs, so a matching currency
							' triggers no property change.
							If CLng(Me.Properties.Item("ExpenseReport_Reimbursement_Currency_ID").Value) <> datasource Then
								Me.Properties.Item("ExpenseReport_Reimbursement_Currency_ID").ManagedValue = datasource
							End If
						Else
							Throw New InvalidOperationException("Reimbursable expense report with expenses without currency")
						End If
						setReimbursementCurrency = True
					Else
						' Non-reimbursable reports take their means of payment from the lines
						' instead.
						Dim datasource As Long = CLng(dt.GetValue("Expense_MeansOfPayment_ID"))
						If CLng(Me.Properties.Item("ExpenseReport_MeansOfPayment_ID").Value) <> datasource Then
							Me.Properties.Item("ExpenseReport_MeansOfPayment_ID").ManagedValue = datasource
						End If
						setMeansOfPayment = True
					End If
				End If
				' Whichever field is kept, the other one is cleared. For example, a reimbursable
				' report with lines keeps the currency and resets the means of payment to 0.
				If setMeansOfPayment AndAlso CLng(Me.Properties.Item("ExpenseReport_Reimbursement_Currency_ID").Value) <> 0 Then
					Me.Properties.Item("ExpenseReport_Reimbursement_Currency_ID").ManagedValue = 0
				End If
				If setReimbursementCurrency AndAlso CLng(Me.Properties.Item("ExpenseReport_MeansOfPayment_ID").Value) <> 0 Then
					Me.Properties.Item("ExpenseReport_MeansOfPayment_ID").ManagedValue = 0
				End If
			Else
				m_HasLines = False
			End If
			' Runs last so the locks and menu use the freshly set m_HasLines.
			Me.SetReadOnly()
		End Sub

		''' <summary>
		''' Clears every value that only makes sense for a reimbursable report. It is called when
		''' the flag is turned off, and Date.MinValue stands for an empty due date.
		''' </summary>
		Private Sub ResetReimbursementValues()

			Me.Properties.Item("PurchaseDocument_Account_ID").ManagedValue = 0
			Me.Properties.Item("PurchaseDocument_AccountPaymentDetail_ID").ManagedValue = 0
			Me.Properties.Item("PurchaseDocument_BankAccount_ID").ManagedValue = 0
			Me.Properties.Item("PurchaseDocument_FinancialAccount_ID").ManagedValue = 0
			Me.Properties.Item("PurchaseDocument_DateDue").ManagedValue = Date.MinValue
			Me.Properties.Item("PurchaseDocument_TaxCode_ID").ManagedValue = 0
			Me.Properties.Item("PurchaseDocument_PaymentCondition_ID").ManagedValue = 0
			Me.Properties.Item("ExpenseReport_Product_ID").ManagedValue = 0
			Me.Properties.Item("ExpenseReport_ProductVariant_ID").ManagedValue = 0
			Me.Properties.Item("ExpenseReport_Reimbursement_Currency_ID").ManagedValue = 0
			Me.Properties.Item("ExpenseReport_AmountTotalReimbursementCurrency").ManagedValue = 0

		End Sub

        ''' <summary>
        ''' Keeps the required flags and the container visibility in step with the reimbursable
        ''' flag; callers always run both together through this method.
        ''' </summary>
        Private Sub UpdateReimbursementState()
            UpdateReimbursementRequirements()
            UpdateReimbursementContainerVisibility()
        End Sub

        ''' <summary>
        ''' Each reimbursement field is mandatory exactly when the report is reimbursable, so
        ''' validation of a non-reimbursable report ignores the fields that ResetReimbursementValues
        ''' cleared.
        ''' </summary>
        Private Sub UpdateReimbursementRequirements()

            Dim IsReimbursible As Boolean = CBool(Me.Properties.Item("ExpenseReport_Reimbursable").Value)
            Me.Properties.Item("PurchaseDocument_Account_ID").RequiresValue = IsReimbursible
            Me.Properties.Item("PurchaseDocument_AccountPaymentDetail_ID").RequiresValue = IsReimbursible
            Me.Properties.Item("PurchaseDocument_BankAccount_ID").RequiresValue = IsReimbursible
            Me.Properties.Item("PurchaseDocument_FinancialAccount_ID").RequiresValue = IsReimbursible
            Me.Properties.Item("PurchaseDocument_DateDue").RequiresValue = IsReimbursible
            Me.Properties.Item("ExpenseReport_Product_ID").RequiresValue = IsReimbursible
            Me.Properties.Item("ExpenseReport_ProductVariant_ID").RequiresValue = IsReimbursible
            Me.Properties.Item("PurchaseDocument_TaxCode_ID").RequiresValue = IsReimbursible

        End Sub

        ''' <summary>
        ''' Shows the reimbursement container only for reimbursable reports. Without a host, such as
        ''' before layout or when the item is not displayed, nothing is done.
        ''' </summary>
        Private Sub UpdateReimbursementContainerVisibility()
            If Not Me.Host Is Nothing Then
                If CBool(Me.Properties.Item("ExpenseReport_Reimbursable").Value) Then
                    Me.Host.Container("ReimbursementContainer").Visible = True
                Else
                    Me.Host.Container("ReimbursementContainer").Visible = False
                End If
            End If
        End Sub

#End Region

#Region "Callable Actions"

        ''' <summary>
        ''' Callable action that opens the add-expenses wizard, preset for this report. It does
        ''' nothing unless the report is in progress.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub ReportExpenses()
            If CLng(Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").Value) = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id Then
                Dim bi As BusinessItem = Me.CreateItem(CustomerServices.Objects.ReportExpensesWizard.Guid, False)
                bi.Properties.Item("Runtime_Personnel_ID").Value = CLng(Me.Properties.Item("PurchaseDocument_Personnel_ID").Value)
                ' The flag is passed as a byte, the value the wizard's runtime property takes.
                bi.Properties.Item("Runtime_Reimbursable").Value = CByte(Me.Properties.Item("ExpenseReport_Reimbursable").Value)
                ' Reimbursable reports fix the wizard's currency to the document currency.
                ' Non-reimbursable ones fix the means of payment, and the currency is locked in
                ' both cases, so added expenses match what UpdateHasLines expects.
                If Me.Properties.Item("ExpenseReport_Reimbursable").ValueAsBoolean Then
                    bi.Properties.Item("Runtime_Currency_ID").Value = CLng(Me.Properties.Item("PurchaseDocument_Currency_ID").Value)
                    bi.Properties.Item("Runtime_Currency_ID").ReadOnly = True
                Else
                    bi.Properties.Item("Runtime_MeansOfPayment_ID").Value = CLng(Me.Properties.Item("ExpenseReport_MeansOfPayment_ID").Value)
                    bi.Properties.Item("Runtime_MeansOfPayment_ID").ReadOnly = True
                    bi.Properties.Item("Runtime_Currency_ID").ReadOnly = True
                End If
                bi.Properties.Item("Runtime_Company_ID").Value = CLng(Me.Properties.Item("PurchaseDocument_Company_ID").Value)

                ' The dialog is modal; once it closes, the line cache, copied currency or means of
                ' payment and the locks are refreshed, then the report is saved.
                bi.ShowDialog()
                UpdateHasLines()
                Me.Save()
            End If
        End Sub

        ''' <summary>
        ''' Releases the report, but only if it has lines. The report is refreshed and saved first,
        ''' so the line check reflects stored data, and a report without lines is left in progress.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatus_Released()
            UpdateHasLines()
            Me.Save()
            If HasLines() Then
                ' Moves both the report status and the generic edit status to released and records
                ' the releasing user and time.
                Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").ManagedValue = CustomerServices.Dimensions.ExpenseReportStatusReleased.Id
                Me.Properties.Item("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id
                Me.Properties.Item("ExpenseReport_Released_Personnel_ID").ManagedValue = Portal.CurrentInstance.User.ID
                Me.Properties.Item("ExpenseReport_Released_Date").ManagedValue = Date.Now
                ' Read-only state is re-applied before saving, so the released report locks and
                ' the add-expenses menu is disabled.
                Me.SetReadOnly()
                Me.Save()
            End If

        End Sub

        ''' <summary>
        ''' Approves the report and records the approving user and time. It does not check the
        ''' current status.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatus_Approved()
            Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").ManagedValue = CustomerServices.Dimensions.ExpenseReportStatusApproved.Id
            Me.Properties.Item("ExpenseReport_Visa_Personnel_ID").ManagedValue = Portal.CurrentInstance.User.ID
            Me.Properties.Item("ExpenseReport_Visa_Date").ManagedValue = Date.Now
            Me.SetReadOnly()
            Me.Save()
        End Sub

        ''' <summary>
        ''' Reopens the report for editing. The transferred financial documents are removed first,
        ''' so a cancelled confirmation or a failed check leaves the status unchanged.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatus_InProgress()
            Me.OnBeforeSetEditableStatus()
            Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").ManagedValue = CustomerServices.Dimensions.ExpenseReportStatusInProgress.Id
            Me.Properties.Item("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusInProcess.Id
            ' Approval and release stamps are cleared, so the report must go through release and
            ' approval again.
            Me.Properties.Item("ExpenseReport_Visa_Personnel_ID").ManagedValue = Nothing
            Me.Properties.Item("ExpenseReport_Visa_Date").ManagedValue = Nothing
            Me.Properties.Item("ExpenseReport_Released_Personnel_ID").ManagedValue = Nothing
            Me.Properties.Item("ExpenseReport_Released_Date").ManagedValue = Nothing
            Me.SetReadOnly()
            Me.Save()
        End Sub

        ''' <summary>
        ''' Deletes the financial documents created from this report's expenses in one transaction
        ''' before the report becomes editable. It does nothing when no expense has one.
        ''' </summary>
        Protected Sub OnBeforeSetEditableStatus()
            Dim sql As New StringBuilder
            sql.Append("SELECT Expense_ID, FinancialDocument_ID, FinancialDocument_BOID")
            sql.Append(", FinancialDocument_Cancellation, FinancialDocument_Cancellation_FinancialDocument_ID")
            sql.Append(", FinancialDocument_Status_Dimension_ID")
            sql.Append(", FinancialDocument_FinancialTransfer_ID, Expense_FinancialTransfer_ID")
            sql.Append(" FROM terpFinancialDocuments JOIN terpExpenses ON Expense_ID = FinancialDocument_Expense_ID")
            sql.Append(" WHERE Expense_ExpenseReport_ID = ").Append(Me.ID)
            Dim dt As Table = Me.Portal.GetTable(sql.ToString())
            If dt.RowCount = 0 Then
                Return
            End If

            ' Only UI-thread callers are asked to confirm; answering anything but Yes aborts with
            ' a user-cancelled exception. Callers on other threads proceed without a prompt.
            If Me.Application.OnWinFormsUIThread Then
                If Me.MsgBox("TransferredDocumentEditWarning", MyBase.GetCurrentCaption, MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") <> MessageBoxButton.Yes Then
                    Throw New BW2CancelledByUserException("User cancelled", Nothing)
                End If
            End If

            ' All deletions share one script and transaction, so one failed check below throws
            ' before Execute and no document is deleted.
            Using DBS As DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                For i As Integer = 0 To dt.RowCount - 1
                    Dim ExpenseTransferId As Long = CLng(dt.GetValue(i, "FinancialDocument_ID"))
                    Dim ExpenseTransferBOId As Long = CLng(dt.GetValue(i, "FinancialDocument_BOID"))
                    Dim FinancialDocumentTransferId As Long = CLng(dt.GetValue(i, "FinancialDocument_FinancialTransfer_ID"))
                    Dim ExpenseId As Long = CLng(dt.GetValue(i, "Expense_ID"))
                    Dim ExpenseTransferId2 As Long = CLng(dt.GetValue(i, "Expense_FinancialTransfer_ID"))

                    ' The financial document must point to the same transfer as its expense. For
                    ' example, transfer 0, or 12 against an expense transfer of 15, stops the
                    ' whole operation.
                    If FinancialDocumentTransferId = 0 OrElse FinancialDocumentTransferId <> ExpenseTransferId2 Then
                        Throw New InvalidOperationException(String.Format("Expense {0} has been transfered as a financial document {1}, which has a wrong transfer id: actual {2}, expected {3}", ExpenseId, ExpenseTransferId, FinancialDocumentTransferId, ExpenseTransferId2))
                    End If

                    ' Only released, non-cancellation documents that were not themselves cancelled
                    ' may be removed; anything else aborts.
                    If CBool(dt.GetValue(i, "FinancialDocument_Cancellation")) OrElse CLng(dt.GetValue(i, "FinancialDocument_Cancellation_FinancialDocument_ID")) <> 0 OrElse
                            CLng(dt.GetValue(i, "FinancialDocument_Status_Dimension_ID")) <> FinancialDocumentBase.FinancialDocumentStatus.ID.Released Then
                        Throw New InvalidOperationException(String.Format("Expense {0} has been transfered as a financial document {1}, which is either a cancellation document or has a wrong status", ExpenseId, ExpenseTransferId))
                    End If

                    Dim deleteInfo As DeleteInfo = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDeleteInfo(Nothing)
                    ' This flag on the delete info allows deleting documents that the transfer
                    ' would otherwise keep read-only.
                    deleteInfo.CustomItem("IgnoreTransferredTransactionsReadOnly") = True
                    deleteInfo.DeleteItem(ExpenseTransferId, ExpenseTransferBOId)
                    ' The delete is queued into the shared script, not run immediately.
                    OblaTec.BW2Browser.Portal.CurrentInstance.PerformDeleteInfo(deleteInfo, DBS)
                Next
                DBS.Execute()
            End Using
        End Sub

        ''' <summary>
        ''' Callable action that turns an approved reimbursable report into a creditor invoice and
        ''' opens that invoice for editing.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub TransferToCreditorInvoice()
            ' The IDs are captured before SaveAndClose, because the current item cannot be used
            ' after it is closed.
            Dim expenseReportId As Long = Me.ID
            Dim expenseReportBOid As Long = MyBase.BusinessObject.ID

            Try
                ' Saving and closing first lets the report be reopened fresh for write through the
                ' start item and changed inside one script.
                MyBase.SaveAndClose()

                Dim creditorInvoiceGUId As String = Nothing
                Dim expenseReportItem As ExpenseReport = Nothing
                Try
                    ' The reopened item is another instance of this class, so the protected
                    ' CreateCreditorInvoiceToDBScript can be called on it.
                    expenseReportItem = Portal.CurrentInstance.Application.StartItem.OpenItem(expenseReportId, expenseReportBOid, BusinessItem.OpenStyle.OpenForWrite)
                    Using dbs As DBScript = Portal.CurrentInstance.CreateDBScript()
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()
                        creditorInvoiceGUId = expenseReportItem.CreateCreditorInvoiceToDBScript(dbs)
                        ' Invoice, invoice lines, the report link and the status update are
                        ' committed together here.
                        dbs.Execute()
                    End Using
                Finally
                    ' The reopened report is closed even if creating the invoice throws.
                    If expenseReportItem IsNot Nothing AndAlso Not expenseReportItem.IsClosed Then expenseReportItem.Close()
                End Try
                ' The invoice is opened only when a GUID was returned, that is after the script
                ' has executed.
                If Not String.IsNullOrEmpty(creditorInvoiceGUId) Then
                    Portal.CurrentInstance.OpenItem(creditorInvoiceGUId, BusinessItem.OpenStyle.OpenForWrite).Show()
                End If

            Catch lex As LocalizableException
                Portal.CurrentInstance.Trace.Log(lex, Nothing)
                Portal.CurrentInstance.Application.StartItem.MsgBox(lex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Catch ex As BW2SecurityException
                Portal.CurrentInstance.Trace.Log(ex, Nothing)
                Portal.CurrentInstance.Application.StartItem.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the creditor invoice and its lines into dbs, links the invoice to the report and
        ''' queues the status update; it returns the invoice GUID. Nothing is written until the
        ''' caller executes the script, so any exception here leaves the database unchanged.
        ''' </summary>
        Protected Function CreateCreditorInvoiceToDBScript(dbs As DBScript) As String
            ' Preconditions: approved status, reimbursable, and no invoice already linked.
            If Me.Properties.Item("PurchaseDocument_Status_Dimension_ID").ValueAsInt64 <> CustomerServices.Dimensions.ExpenseReportStatusApproved.Id Then
                Throw New InvalidOperationException("Cannot create a creditor invoice from an expense report in other status than [Approved]")
            End If
            If Not Me.Properties.Item("ExpenseReport_Reimbursable").ValueAsBoolean Then
                Throw New InvalidOperationException("Cannot create a creditor invoice from a non-reimbursable expense report")
            End If
            If Me.Properties.Item("ExpenseReport_Reimbursement_PurchaseDocument_ID").ValueAsInt64 <> 0 Then
                Throw New InvalidOperationException("Expense report is already linked with a creditor invoice")
            End If

            '--- Find all expenses with the same financial account and currency. Then create the creditor invoice -------
            Dim sqlExpenses As String = "SELECT Expense_ID, Expense_Reimbursement_CurrencyRate, Service_CostAmount, Service_CostAmountCC, Service_CostAmountBC" &
                ", Expense_CostAmountTax, Expense_CostAmountTaxCC, Expense_CostAmountTaxBC" &
                ", Expense_CostAmountReimbursementCurrency" &
                ", MeansOfPayment_FinancialAccount_ID, MeansOfPayment_Personnel_ID, MeansOfPayment_Company_ID, MeansOfPayment_Reimbursable" &
                ", Expense_Reimbursement_FinancialAccount_ID, Expense_Reimbursement_Currency_ID" &
                " FROM terpExpenses" &
                " JOIN terpServices ON Service_ID = Expense_ID" &
                " JOIN terpMeansOfPayments ON Expense_MeansOfPayment_ID = MeansOfPayment_ID" &
                " WHERE Expense_ExpenseReport_ID = " & Me.ID &
                " ORDER BY MeansOfPayment_FinancialAccount_ID"

            '--- Read expenses data ---
            Dim dtExpenses As Table = Me.GetTable(sqlExpenses)
            ' A report without expenses cannot produce an invoice.
            If dtExpenses.RowCount = 0 Then
                Throw New InvalidOperationException("Expense report contains no expenses. Creditor invoice cannot be created")
            End If

            '--- Initialize the creditor invoice data ---
            Dim personnelId As Long = Me.Properties.Item("PurchaseDocument_Personnel_ID").ValueAsInt64
            ' The report's financial account must match every expense's reimbursement financial
            ' account, which is checked below.
            Dim financialAccountId As Long = Me.Properties.Item("PurchaseDocument_FinancialAccount_ID").ValueAsInt64
            Dim taxcodeId As Long = Me.Properties.Item("PurchaseDocument_Taxcode_ID").ValueAsInt64
            If taxcodeId = 0 Then
                Throw New InvalidOperationException("Expense report has no tax code")
            End If

            '--- Check that each expense has the right employee, the right company and is reimbursable ---
            For i As Integer = 0 To dtExpenses.RowCount - 1
                If Not CBool(dtExpenses.GetValue(i, "MeansOfPayment_Reimbursable")) Then
                    Throw New InvalidOperationException("Expense report contains a non reimbursable expense")
                End If
                If CLng(dtExpenses.GetValue(i, "MeansOfPayment_Company_ID")) <> CompanyId Then
                    Throw New InvalidOperationException("Expense report contains an expense reported on a wrong company")
                End If
                If CLng(dtExpenses.GetValue(i, "MeansOfPayment_Personnel_ID")) <> personnelId Then
                    Throw New InvalidOperationException("Expense report contains an expense reported by a wrong employee")
                End If
                If CLng(dtExpenses.GetValue(i, "Expense_Reimbursement_Currency_ID")) <> CurrencyId Then
                    Throw New InvalidOperationException("Expense report contains an expense with a wrong reimbursement currency")
                End If
                If CLng(dtExpenses.GetValue(i, "Expense_Reimbursement_FinancialAccount_ID")) <> financialAccountId Then
                    Throw New InvalidOperationException("Expense report contains an expense with a wrong reimbursement financial account")
                End If
            Next

            '--- Create creditor invoice object ---
            Dim biInvoice As Invoice = DirectCast(Me.CreateItem(Nortavex.Business.Constants.Purchase.Objects.Invoice.Guid, False), Invoice)
            biInvoice.Properties.Item("PurchaseDocument_Company_ID").ManagedValue = Me.Properties.Item("PurchaseDocument_Company_ID").Value
            biInvoice.Properties.Item("PurchaseDocument_CompanySite_ID").ManagedValue = Me.Properties.Item("PurchaseDocument_CompanySite_ID").Value

            ' The subject joins the business object's text, the report number and the employee's
            ' text with spaces. The invoice number is the report number, " - " and the employee's
            ' short name.
            Dim subject As String = Portal.Cache.GetItemTextMedium(Me.BusinessObject.ID) & " " & Me.Properties.Item("PurchaseDocument_Number").ValueAsString & " " & Portal.Cache.GetItemTextMedium(Me.Properties.Item("PurchaseDocument_Personnel_ID").ValueAsInt64)
            Dim documentNumber As String = Me.Properties.Item("PurchaseDocument_Number").ValueAsString & " - " & Portal.Cache.GetItemText(Me.Properties.Item("PurchaseDocument_Personnel_ID").ValueAsInt64, "[{Personnel_ShortName}]")
            biInvoice.Properties.Item("PurchaseDocument_Number").ManagedValue = documentNumber

            biInvoice.Properties.Item("PurchaseDocument_Subject").Value = subject
            biInvoice.Properties.Item("PurchaseDocument_Account_ID").ManagedValue = Me.Properties.Item("PurchaseDocument_Account_ID").Value
            biInvoice.Properties.Item("PurchaseDocument_BankAccount_ID").ManagedValue = Me.Properties.Item("PurchaseDocument_BankAccount_ID").Value
            ' The invoice is written in the report's reimbursement currency, which UpdateHasLines
            ' copies from the expenses.
            Dim invoiceCurrencyId As Long = Me.Properties.Item("ExpenseReport_Reimbursement_Currency_ID").ValueAsInt64
            biInvoice.Properties.Item("PurchaseDocument_AccountPaymentDetail_ID").ManagedValue = Me.Properties.Item("PurchaseDocument_AccountPaymentDetail_ID").Value
            biInvoice.Properties.Item("PurchaseDocument_Currency_ID").ManagedValue = invoiceCurrencyId
            biInvoice.Properties.Item("PurchaseDocument_Date").ManagedValue = Me.Properties.Item("PurchaseDocument_Date").Value
            biInvoice.Properties.Item("PurchaseDocument_FinancialAccount_ID").ManagedValue = financialAccountId
            biInvoice.Properties.Item("PurchaseDocument_Taxcode_ID").ManagedValue = taxcodeId
            biInvoice.Properties.Item("PurchaseDocument_PaymentCondition_ID").ManagedValue = Me.Properties.Item("PurchaseDocument_PaymentCondition_ID").Value

            ' Sums over all expenses: invoiceTotalAmount in reimbursement currency,
            ' invoiceTotalAmountCc as cost plus tax in company currency.
            Dim invoiceTotalAmount As Decimal = 0D
            Dim invoiceTotalAmountCc As Decimal = 0D
            For i As Integer = 0 To dtExpenses.RowCount - 1
                Dim sAmountCc As Decimal = CDec(dtExpenses.GetValue(i, "Service_CostAmountCC"))
                Dim sAmountCc_tax As Decimal = CDec(dtExpenses.GetValue(i, "Expense_CostAmountTaxCC"))
                Dim sCurrencyAmount As Decimal = CDec(dtExpenses.GetValue(i, "Expense_CostAmountReimbursementCurrency"))
                invoiceTotalAmount = invoiceTotalAmount + sCurrencyAmount
                invoiceTotalAmountCc = invoiceTotalAmountCc + sAmountCc + sAmountCc_tax
            Next


            ' A zero total is rejected; it would also divide by zero in the rate computation
            ' below.
            If invoiceTotalAmount = 0 Then
                Throw New InvalidOperationException("Total amount in invoice currency is zero. Creditor invoice cannot be created")
            End If
            ' When invoice and company currency are the same, both totals must match exactly and
            ' the rate is 1. Otherwise the rate is company amount over invoice amount; for
            ' example, 110.00 CC for 100.00 invoice currency gives 1.1.
            If biInvoice.Properties.Item("PurchaseDocument_Currency_ID").ValueAsInt64 = biInvoice.Properties.Item("PurchaseDocument_CC_Currency_ID").ValueAsInt64 Then
                If invoiceTotalAmountCc <> invoiceTotalAmount Then
                    Throw New InvalidOperationException(String.Format("Total amounts in invoice currency and company currency should be the same if document and company currencies are equal. Expense report [{0}], currency [{1}], amount [{2:f2}], amount cc [{3:f2}]", Me.Properties.Item("PurchaseDocument_Number").ValueAsString, invoiceCurrencyId, invoiceTotalAmount, invoiceTotalAmountCc))
                End If
                biInvoice.Properties.Item("PurchaseDocument_Input_CurrencyRate").ManagedValue = 1
            Else
                biInvoice.Properties.Item("PurchaseDocument_Input_CurrencyRate").ManagedValue = invoiceTotalAmountCc / invoiceTotalAmount
            End If
            ' The invoice total is set explicitly to the sum in invoice currency.
            biInvoice.Properties.Item("PurchaseDocument_InvoiceTotal").Value = invoiceTotalAmount

            ' The invoice header must be queued before its lines, which refer to it through
            ' ResolveID.
            biInvoice.SaveToDBScript(dbs, False)

            '--- Create lines. One line per financial account ---
            Dim financialAccountIdTemp As Long = 0
            Dim lineAmount As Decimal = 0
            Dim lineAmountCC As Decimal = 0
            Dim lineAmountBC As Decimal = 0
            Dim lineAmountFAC As Decimal = 0

            For i As Integer = 0 To dtExpenses.RowCount - 1
                Dim financialAccountId2 As Long = CLng(dtExpenses.GetValue(i, "MeansOfPayment_FinancialAccount_ID"))
                If financialAccountId2 <> financialAccountIdTemp Then
                    ' Flushes the previous account's sums when the account changes. On the first
                    ' row the account is still 0, and CreateCreditorInvoiceLine ignores that call.
                    CreateCreditorInvoiceLine(dbs, biInvoice, financialAccountIdTemp, lineAmount, lineAmountCC, lineAmountBC, lineAmountFAC)

                    financialAccountIdTemp = financialAccountId2
                    lineAmount = 0
                    lineAmountCC = 0
                    lineAmountBC = 0
                    lineAmountFAC = 0
                End If

                ' Each row adds its reimbursement-currency amount and its cost plus tax in
                ' company, base and financial-account currency.
                lineAmount = lineAmount + CDec(dtExpenses.GetValue(i, "Expense_CostAmountReimbursementCurrency"))
                lineAmountCC = lineAmountCC + CDec(dtExpenses.GetValue(i, "Service_CostAmountCC")) + CDec(dtExpenses.GetValue(i, "Expense_CostAmountTaxCC"))
                lineAmountBC = lineAmountBC + CDec(dtExpenses.GetValue(i, "Service_CostAmountBC")) + CDec(dtExpenses.GetValue(i, "Expense_CostAmountTaxBC"))
                lineAmountFAC = lineAmountFAC + CDec(dtExpenses.GetValue(i, "Service_CostAmount")) + CDec(dtExpenses.GetValue(i, "Expense_CostAmountTax"))
            Next
            ' Flushes the last group, which the loop itself never writes.
            CreateCreditorInvoiceLine(dbs, biInvoice, financialAccountIdTemp, lineAmount, lineAmountCC, lineAmountBC, lineAmountFAC)

            biInvoice.CloseToDBScript(dbs)

            ' The link uses the invoice's unique id through ResolveID, so it resolves to the new
            ' invoice ID when the script runs.
            Me.Properties.Item("ExpenseReport_Reimbursement_PurchaseDocument_ID").ManagedValue = New ResolveID(biInvoice.UniqueId)
            Me.SaveAndCloseToDBScript(dbs, False)
            ' Runs after the link is saved in the same script, so InvoiceRequired is 0. The report
            ' closes as completed when every expense is also transferred, and otherwise stays
            ' approved.
            UpdateClosedStatus(dbs, Me.ID.ToString())

            Return biInvoice.GUID
        End Function

        ''' <summary>
        ''' Adds one invoice line of quantity 1 priced at the group's reimbursement-currency total,
        ''' then checks that the line's computed amounts match the expense sums. An account of 0
        ''' adds nothing.
        ''' </summary>
        Private Sub CreateCreditorInvoiceLine(dbs As DBScript, biInvoice As Invoice, ByVal financialAccountId As Long, ByVal amount As Decimal, ByVal amountCC As Decimal, ByVal amountBC As Decimal, ByVal amountFAC As Decimal)

            If financialAccountId = 0 Then
                Return
            End If

            Dim biInvoiceLine As BusinessItem = biInvoice.CreateDocumentItem()
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_PurchaseDocument_ID").Value = New ResolveID(biInvoice.UniqueId)
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_Product_ID").Value = Me.Properties.Item("ExpenseReport_Product_ID").ValueAsInt64
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_ProductVariant_ID").Value = Me.Properties.Item("ExpenseReport_ProductVariant_ID").ValueAsInt64
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_FinancialAccount_ID").Value = financialAccountId
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_Taxcode_ID").Value = Me.Properties.Item("PurchaseDocument_Taxcode_ID").ValueAsInt64
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_Prize").Value = amount
            ' Explicit pricing keeps the given price instead of letting the product determine it.
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_ExplicitPrizing").Value = True
            biInvoiceLine.Properties.Item("PurchaseDocumentItem_Quantity").Value = 1

            ' Tax is already part of the expense amounts, so the line's computed tax must be 0;
            ' any other tax code result aborts the invoice.
            Dim amountTax As Decimal = biInvoiceLine.Properties.Item("PurchaseDocumentItem_AmountTax").ValueAsDecimal
            If amountTax <> 0 Then
                Throw New InvalidOperationException(String.Format("Creditor invoice lines should value tax amount 0. Actual tax amount [{0:f2}]", amountTax))
            End If
            ' The line's company, base and financial-account currency amounts must equal the
            ' summed expense amounts exactly, so no rounding difference reaches the invoice.
            Dim amountLineCC As Decimal = biInvoiceLine.Properties.Item("PurchaseDocumentItem_AmountCC").ValueAsDecimal
            If amountLineCC <> amountCC Then
                Throw New InvalidOperationException(String.Format("Creditor invoice line has a wrong amount in company currency. Actual [{0:f2}], expected [{1:f2}]", amountLineCC, amountCC))
            End If
            Dim amountLineBC As Decimal = biInvoiceLine.Properties.Item("PurchaseDocumentItem_AmountBC").ValueAsDecimal
            If amountLineBC <> amountBC Then
                Throw New InvalidOperationException(String.Format("Creditor invoice line has a wrong amount in base currency. Actual [{0:f2}], expected [{1:f2}]", amountLineBC, amountBC))
            End If
            Dim amountLineFAC As Decimal = biInvoiceLine.Properties.Item("PurchaseDocumentItem_AmountFAC").ValueAsDecimal
            If amountLineFAC <> amountFAC Then
                Throw New InvalidOperationException(String.Format("Creditor invoice line has a wrong amount in financial account currency. Actual [{0:f2}], expected [{1:f2}]", amountLineFAC, amountFAC))
            End If

            biInvoiceLine.SaveAndCloseToDBScript(dbs, False)
        End Sub

        ''' <summary>
        ''' Shared hook for deleting a creditor invoice: it unlinks the invoice from the report and
        ''' recomputes the status in the same script. InvoiceRequired becomes 1 again, so a closed
        ''' report returns to approved.
        ''' </summary>
        Public Shared Sub OnDeleteCreditorInvoice(dbs As DBScript, expenseReportIdSubquery As String)
            ' The parameter is appended after "=", so it can be a literal ID or a SQL expression
            ' that yields one.
            dbs.AddSQL("UPDATE terpExpensesReports SET ExpenseReport_Reimbursement_PurchaseDocument_ID = NULL WHERE ExpenseReport_ID = " & expenseReportIdSubquery)
            UpdateClosedStatus(dbs, expenseReportIdSubquery)
        End Sub

        ''' <summary>
        ''' Queues an update that sets a released or closed report to approved/released while an
        ''' invoice or an expense transfer is still missing, and otherwise to completed/closed.
        ''' </summary>
        Public Shared Sub UpdateClosedStatus(dbs As DBScript, expenseReportIdSubquery As String)
            '--- Set document status to closed ---
            Dim sqlSetStatus As New StringBuilder()
            sqlSetStatus.AppendLine(";WITH tExpenseReport AS (")
            sqlSetStatus.AppendLine("SELECT ExpenseReport_ID")
            ' An invoice is still needed only for a reimbursable report without a linked invoice.
            sqlSetStatus.AppendLine(", CASE WHEN ExpenseReport_Reimbursable = 1 AND ExpenseReport_Reimbursement_PurchaseDocument_ID IS NULL THEN 1 ELSE 0 END AS InvoiceRequired")
            ' A transfer is still needed while any expense of the report has no financial
            ' transfer.
            sqlSetStatus.AppendLine(", CASE WHEN EXISTS (SELECT 1 FROM terpExpenses WHERE Expense_ExpenseReport_ID = ExpenseReport_ID AND Expense_FinancialTransfer_ID IS NULL) THEN 1 ELSE 0 END AS ExpenseTranferRequired")
            sqlSetStatus.AppendLine("FROM terpExpensesReports")
            sqlSetStatus.Append("WHERE ExpenseReport_ID = ").Append(expenseReportIdSubquery).AppendLine()
            sqlSetStatus.AppendLine(")")
            sqlSetStatus.AppendLine("UPDATE terpPurchaseDocuments SET ")
            sqlSetStatus.Append("PurchaseDocument_Edit_Status_Dimension_ID = CASE WHEN InvoiceRequired = 1 OR ExpenseTranferRequired = 1 THEN ").Append(Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id).Append(" ELSE ").Append(Nortavex.Business.Constants.Purchase.Dimensions.EditStatusClosed.Id).AppendLine(" END")
            sqlSetStatus.Append(", PurchaseDocument_Status_Dimension_ID = CASE WHEN InvoiceRequired = 1 OR ExpenseTranferRequired = 1 THEN ").Append(CustomerServices.Dimensions.ExpenseReportStatusApproved.Id).Append(" ELSE ").Append(CustomerServices.Dimensions.ExpenseReportStatusCompleted.Id).AppendLine(" END")
            sqlSetStatus.AppendLine("FROM tExpenseReport")
            ' Only documents already in released or closed edit status are touched; in-progress
            ' reports keep their status.
            sqlSetStatus.Append("JOIN terpPurchaseDocuments ON PurchaseDocument_ID = ExpenseReport_ID AND PurchaseDocument_Edit_Status_Dimension_ID IN (").Append(Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id).Append(",").Append(Nortavex.Business.Constants.Purchase.Dimensions.EditStatusClosed.Id).Append(")")

            dbs.AddSQL(sqlSetStatus.ToString())
        End Sub

        ''' <summary>
        ''' Queues a recalculation of the report's totals from its expenses. The totals are read
        ''' into the named result set "expensetotals", which the two updates reference through
        ''' placeholders filled when the script runs.
        ''' </summary>
        Public Shared Sub RefreshExpenseReportAmounts(ByVal dbs As DBScript, ByVal DocumentIDSubquery As String)
            ' COALESCE makes every total 0 for a report without expenses instead of NULL.
            dbs.AddSelect("expensetotals", "SELECT COALESCE(SUM(Expense_CostAmountReimbursementCurrency), 0) AS TotalAmountReimbursementCurrency " &
                                ", COALESCE(SUM(Expense_CostAmountTaxCC + Service_CostAmountCC), 0) AS TotalAmountCC " &
                                ", COALESCE(SUM(Expense_CostAmountTaxBC + Service_CostAmountBC), 0) AS TotalAmountBC " &
                                ", COALESCE(SUM(Expense_CostAmountTaxCC), 0) AS TotalAmountTaxCC " &
                                ", COALESCE(SUM(Expense_CostAmountTaxBC), 0) AS TotalAmountTaxBC " &
                                "FROM terpExpenses " &
                                "JOIN terpServices ON Service_ID = Expense_ID " &
                                "WHERE Expense_ExpenseReport_ID = " & DocumentIDSubquery)
            dbs.AddSQL("UPDATE terpExpensesReports SET ExpenseReport_AmountTotalReimbursementCurrency = [{ResultSet.expensetotals.TotalAmountReimbursementCurrency}] " &
                            "WHERE ExpenseReport_ID = " & DocumentIDSubquery)
            ' The plain and financial-account-currency totals take the company-currency sums, and
            ' only the base-currency totals use BC.
            dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_AmountTotal = [{ResultSet.expensetotals.TotalAmountCC}]" &
                               ", PurchaseDocument_AmountTotalCC = [{ResultSet.expensetotals.TotalAmountCC}]" &
                               ", PurchaseDocument_AmountTotalFAC = [{ResultSet.expensetotals.TotalAmountCC}]" &
                               ", PurchaseDocument_AmountTotalBC = [{ResultSet.expensetotals.TotalAmountBC}]" &
                               ", PurchaseDocument_AmountTax = [{ResultSet.expensetotals.TotalAmountTaxCC}]" &
                               ", PurchaseDocument_AmountTaxCC = [{ResultSet.expensetotals.TotalAmountTaxCC}]" &
                               ", PurchaseDocument_AmountTaxFAC = [{ResultSet.expensetotals.TotalAmountTaxCC}]" &
                               ", PurchaseDocument_AmountTaxBC = [{ResultSet.expensetotals.TotalAmountTaxBC}]" &
                               " WHERE PurchaseDocument_ID = " & DocumentIDSubquery)
            ' Posts an update event for the report ID or subquery through the script, so other
            ' listeners learn about the changed totals.
            dbs.Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.UpdateEvent, DocumentIDSubquery, "", Long.MaxValue, Long.MaxValue, "", "")
        End Sub

#End Region

#End Region

    End Class

#Region "Namespaces"

End Namespace

#End Region
