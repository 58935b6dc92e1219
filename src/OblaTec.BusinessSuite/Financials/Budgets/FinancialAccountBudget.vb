' Manages an account budget whose period may be at most one year and shows, in a calculation tree
' grid, planned amounts next to booked balances. OnCreate adds runtime filter properties and SQL
' fragments. OnPropertyValidate keeps the filter dates on whole months inside the budget period.
' OnPropertyChanged rebuilds the fragments and refreshes the grid, whose RefreshingData event
' prunes empty structure rows and fills the calculated columns. On saving, OnBeforeSave records in
' _RecalcBudget whether a changed period should recalculate month amounts, and OnSaveInternal then
' reads that flag while re-saving every budget item in the same script.
Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Financials
Imports OblaTec.BusinessSuite.KnowledgeDesktopUtils
Imports OblaTec.BusinessSuite.Reports
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Utils

Namespace Financials.Budgets
	Public Class FinancialAccountBudget
		Inherits BusinessSuiteBase

		''' <summary>
		''' Set only in OnBeforeSave, and only when a saved budget's period dates changed.
		''' OnSaveInternal reads it to choose between recalculating each item's months and zeroing
		''' months outside the period. It is not reset on other saves, so it keeps the last answer
		''' given on this instance.
		''' </summary>
		Private _RecalcBudget As Boolean = False

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Aktionen, die bei der Erstellung eines neuen Eintrags ausgeführt werden sollen.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' ID 0 marks a budget not yet saved. All four account type filters start switched on.
			' Notifications are held back because OnPropertyChanged would otherwise rebuild
			' Runtime_FinancialAccountTypeFilter, which is only added further down. The earlier
			' suppression state is restored in Finally, so an outer suppression stays intact.
			If ID = 0 Then
				Dim suppressChanged As Boolean = Properties.SuppressPropertyChanged
				Try
					Properties.SuppressPropertyChanged = True
					Properties("FinancialAccountBudget_Filter_Active").ManagedValue = True
					Properties("FinancialAccountBudget_Filter_Passive").ManagedValue = True
					Properties("FinancialAccountBudget_Filter_Income").ManagedValue = True
					Properties("FinancialAccountBudget_Filter_Expense").ManagedValue = True
				Finally
					Properties.SuppressPropertyChanged = suppressChanged
				End Try
			End If

			' Restricts the selectable companies through a framework SQL template that is keyed on
			' the Financials role.
			Properties("FinancialAccountBudget_Company_ID").UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Financials)}]"

			' These runtime properties are added on every create, new or loaded. The starting
			' fragment contains 0=1, so a query that embeds it matches no document items until a
			' filter change replaces it. Each fragment starts and ends with AND so it can be
			' spliced between other conditions.
			Properties.Add("Runtime_FinancialDocumentItemWhere", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ManagedValue = " AND 0=1 AND "
			' Built from the four flags. For a new budget all four are true, so every account type
			' passes.
			Properties.Add("Runtime_FinancialAccountTypeFilter", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ManagedValue = GetSqlFinancialAccountTypeFilter("")

			' The filter dates start empty; OnLayout fills them from the budget period.
			Properties.Add("Filter_DateFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Filter_DateTo", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)

			' There are five dimension filters, each with its own browse definition.
			' OnPropertyChanged keeps at most one of them set at a time.
			Properties.Add("Filter_CostUnit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "538dabd9-d0fb-4d49-89b1-f0b3a3fe3fae"
			Properties.Add("Filter_BusinessUnit_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "2d049165-e6de-4f51-8c24-a9b3d80b887d"
			Properties.Add("Filter_ProfitCenter_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "986a0bd4-0141-41b0-b0d7-321aecd96a3f"
			Properties.Add("Filter_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "37fb636f-8d25-44f6-ac07-ca80c335963e"
			Properties.Add("Filter_Personnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"

			SetDefaultValues()
		End Sub

		''' <summary>
		''' Only for a new budget, it preselects the user's current company when the company
		''' selector cache is enabled and the user holds the "Financial" permission there. Any
		''' exception is logged and swallowed, so a failing cache never stops the item from being
		''' created.
		''' </summary>
		Private Sub SetDefaultValues()
			Try

				If ID = 0 Then
					Dim Permission = "Financial"
					' Set Default-Value for Company
					If CurrentCompanySelectorCache.Instance.Enabled Then
						Dim cache = CurrentCompanySelectorCache.Instance

						Dim currentCompanyId = cache.CurrentUserCompany
						If cache.DoesUserHaveCompanyPermission(currentCompanyId, Permission) Then
							Properties("FinancialAccountBudget_Company_ID").Value = currentCompanyId
						End If
					End If
				End If

			Catch ex As Exception
				Portal.Trace.Log(ex, "Failed to load user setting for a dialog")
			End Try
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Aktionen, die nach der Layoutsage ausgeführt werden sollen.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' The filter start copies the budget start silently. The filter end below is assigned
			' outside the suppressed block, so its change notification is not held back.
			Dim suppressChanged As Boolean = Properties.SuppressPropertyChanged
			Try
				Properties.SuppressPropertyChanged = True
				Properties("Filter_DateFrom").ManagedValue = Properties("FinancialAccountBudget_DateFrom").Value
			Finally
				Properties.SuppressPropertyChanged = suppressChanged
			End Try

			' If the budget already started, the filter ends today. For a budget starting in the
			' future, the filter end equals the start, giving a one-day range.
			If CType(Properties("FinancialAccountBudget_DateFrom").Value, Date) < Date.Now Then
				Properties("Filter_DateTo").ManagedValue = Date.Now
			Else
				Properties("Filter_DateTo").ManagedValue = Properties("FinancialAccountBudget_DateFrom").Value
			End If
		End Sub

		''' <summary>
		''' Rejects a change by setting cancel after showing a translated message. Budget dates must
		''' keep DateFrom on or before DateTo and the period shorter than one year. Filter dates are
		''' snapped to whole months and must stay inside the budget period. MyBase only runs for
		''' values that were not rejected.
		''' </summary>
		Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			If sender.Name = "FinancialAccountBudget_DateFrom" Then
				If NewValue IsNot Nothing AndAlso Not Properties("FinancialAccountBudget_DateTo").IsEmpty Then
					Dim newDateFrom As Date = CDate(NewValue)
					Dim dateTo As Date = CDate(Properties("FinancialAccountBudget_DateTo").Value)
					' Only the date parts are compared, so the time of day never causes a
					' rejection.
					If newDateFrom.Date > dateTo.Date Then
						MsgBox("DateFromSmallerDateTo", "BudgetDateFromValidation", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
						cancel = True
						Return
					ElseIf newDateFrom.AddYears(1).Date <= dateTo.Date Then
						MsgBox("BudgetPeriodMaxOneYear", "BudgetDateFromValidation", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
						cancel = True
						Return
					End If
				End If
			End If
			' Applies the same two checks when the period is changed from its end side.
			If sender.Name = "FinancialAccountBudget_DateTo" Then
				If NewValue IsNot Nothing AndAlso Not Properties("FinancialAccountBudget_DateFrom").IsEmpty Then
					Dim dateFrom As Date = CDate(Properties("FinancialAccountBudget_DateFrom").Value)
					Dim newDateTo As Date = CDate(NewValue)
					If dateFrom.Date > newDateTo.Date Then
						MsgBox("DateFromSmallerDateTo", "BudgetDateToValidation", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
						cancel = True
						Return
					ElseIf dateFrom.AddYears(1).Date <= newDateTo.Date Then
						MsgBox("BudgetPeriodMaxOneYear", "BudgetDateToValidation", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
						cancel = True
						Return
					End If
				End If
			End If
			' Clearing the filter start falls back to the budget start, and it is rejected when
			' the budget start is empty too. The chosen date is then moved back to the month
			' start, but never before the budget start. For example, with a budget starting on the
			' 10th, picking the 20th of that month gives the 10th, while the 20th of the next
			' month gives the 1st of the next month.
			If sender.Name = "Filter_DateFrom" Then
				If NewValue Is Nothing Then
					If Properties("FinancialAccountBudget_DateFrom").IsEmpty Then
						cancel = True
					Else
						NewValue = CDate(Properties("FinancialAccountBudget_DateFrom").Value)
					End If
				End If
				If Not cancel Then
					Dim firstDayOfTheMonth = CType(NewValue, Date).FirstDayOfMonth
					If firstDayOfTheMonth < CDate(Properties("FinancialAccountBudget_DateFrom").Value) Then
						NewValue = Properties("FinancialAccountBudget_DateFrom").Value
					Else
						NewValue = firstDayOfTheMonth
					End If
					' A filter start after the budget end is rejected as well.
					If Not Properties("FinancialAccountBudget_DateFrom").IsEmpty AndAlso Not Properties("FinancialAccountBudget_DateTo").IsEmpty Then
						If CDate(Properties("FinancialAccountBudget_DateFrom").Value) > CDate(NewValue) OrElse CDate(NewValue) > CDate(Properties("FinancialAccountBudget_DateTo").Value) Then
							cancel = True
						End If
					End If
				End If
				' Leaves before the base validation, so a rejected value never reaches MyBase.
				If cancel Then
					MsgBox("DateFromWithinBudgetPeriod", "BudgetFilterDateFromValidation", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
					Exit Sub
				End If
			End If
			' An empty filter end means today. The value moves forward to the month end but never
			' past the budget end. For example, with a budget ending on the 20th, any day of that
			' month becomes the 20th, while an earlier month gives its own last day. Ends before
			' the budget start are rejected below.
			If sender.Name = "Filter_DateTo" Then
				If NewValue Is Nothing Then
					NewValue = Date.Now
				End If
				Dim lastDayOfTheMonth = CType(NewValue, Date).LastDayOfMonth
				If lastDayOfTheMonth > CDate(Properties("FinancialAccountBudget_DateTo").Value) Then
					NewValue = Properties("FinancialAccountBudget_DateTo").Value
				Else
					NewValue = lastDayOfTheMonth
				End If
				If Not Properties("FinancialAccountBudget_DateFrom").IsEmpty AndAlso Not Properties("FinancialAccountBudget_DateTo").IsEmpty Then
					If CDate(Properties("FinancialAccountBudget_DateFrom").Value) > CDate(NewValue) OrElse CDate(NewValue) > CDate(Properties("FinancialAccountBudget_DateTo").Value) Then
						cancel = True
					End If
				End If
			End If
			If cancel Then
				MsgBox("DateToWithinBudgetPeriod", "BudgetFilterDateToValidation", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
				Exit Sub
			End If

			MyBase.OnPropertyValidate(sender, NewValue, cancel)
		End Sub

		''' <summary>
		''' Reacts after the base handling. It keeps the dimension filters exclusive, rebuilds the
		''' SQL fragment that the changed property affects, and refreshes the calculation grid once
		''' even when both fragment groups apply.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			' Setting any dimension filter clears the other four. Without this,
			' GetSqlFinancialDocumentItemWhere would silently use only the first non-empty one in
			' its order. The clearing happens under suppression, so it raises no further change
			' events.
			If sender.Name = "Filter_CostUnit_ID" OrElse
				 sender.Name = "Filter_BusinessUnit_Dimension_ID" OrElse
				 sender.Name = "Filter_ProfitCenter_Dimension_ID" OrElse
				 sender.Name = "Filter_Project_ID" OrElse
				 sender.Name = "Filter_Personnel_ID" Then
				Dim suppressChanged As Boolean = Properties.SuppressPropertyChanged
				Try
					Properties.SuppressPropertyChanged = True
					If sender.Name <> "Filter_CostUnit_ID" Then
						Properties("Filter_CostUnit_ID").ManagedValue = Nothing
					End If
					If sender.Name <> "Filter_BusinessUnit_Dimension_ID" Then
						Properties("Filter_BusinessUnit_Dimension_ID").ManagedValue = Nothing
					End If
					If sender.Name <> "Filter_ProfitCenter_Dimension_ID" Then
						Properties("Filter_ProfitCenter_Dimension_ID").ManagedValue = Nothing
					End If
					If sender.Name <> "Filter_Project_ID" Then
						Properties("Filter_Project_ID").ManagedValue = Nothing
					End If
					If sender.Name <> "Filter_Personnel_ID" Then
						Properties("Filter_Personnel_ID").ManagedValue = Nothing
					End If
				Finally
					Properties.SuppressPropertyChanged = suppressChanged
				End Try
			End If

			Dim refreshTreeGrid As Boolean = False
			If sender.Name = "Filter_DateFrom" OrElse
				 sender.Name = "Filter_DateTo" OrElse
				 sender.Name = "Filter_CostUnit_ID" OrElse
				 sender.Name = "Filter_BusinessUnit_Dimension_ID" OrElse
				 sender.Name = "Filter_ProfitCenter_Dimension_ID" OrElse
				 sender.Name = "Filter_Project_ID" OrElse
				 sender.Name = "Filter_Personnel_ID" Then
				' Both date filters and every dimension filter feed the document item fragment, so
				' each change rebuilds it in full.
				Properties("Runtime_FinancialDocumentItemWhere").Value = GetSqlFinancialDocumentItemWhere()
				refreshTreeGrid = True
			End If

			If sender.Name = "FinancialAccountBudget_Filter_Active" OrElse
				 sender.Name = "FinancialAccountBudget_Filter_Passive" OrElse
				 sender.Name = "FinancialAccountBudget_Filter_Income" OrElse
				 sender.Name = "FinancialAccountBudget_Filter_Expense" Then
				' No prefix is passed, so the fragment is built from the four flags on this item
				' itself.
				Properties("Runtime_FinancialAccountTypeFilter").Value = GetSqlFinancialAccountTypeFilter("")
				refreshTreeGrid = True
			End If

			' Host is absent when the item has no user interface. RefreshData leads to the
			' RefreshingData event handled in OnControlEvent.
			If refreshTreeGrid AndAlso Host IsNot Nothing Then
				CType(Host.Control("TreeGridBudgetCalculation"), TreeGrid).RefreshData()
			End If
		End Sub

		''' <summary>
		''' Selects document items dated on or before the database's current date and inside the
		''' filter range. They must belong to the budget company and carry the status item resolved
		''' from a GUID. Values in [{...}] are placeholders left for the query engine. At most one
		''' dimension condition is appended, the first non-empty one in the order cost unit,
		''' business unit, profit center, project, personnel. For example, with only
		''' Filter_Project_ID = 42, the fragment ends "FinancialDocumentItem_Project_ID = 42 AND ".
		''' </summary>
		Protected Function GetSqlFinancialDocumentItemWhere() As String
			Dim financialDocumentItemFilter As String = " AND d.FinancialDocument_Date <= GETDATE()" & " AND d.FinancialDocument_Date >= [{Filter_DateFrom}]" &
						 " AND d.FinancialDocument_Date <= [{Filter_DateTo}]" &
						 " AND d.FinancialDocument_Company_ID = [{FinancialAccountBudget_Company_ID}] " &
						 "AND d.FinancialDocument_Status_Dimension_ID= [{GetItemIDbyGuid(430af064-8fd8-41da-8d73-d327af625986)}]" &
						 " AND "
			If Not Properties("Filter_CostUnit_ID").IsEmpty Then
				financialDocumentItemFilter += "FinancialDocumentItem_CostUnit_ID = " & CType(Properties("Filter_CostUnit_ID").Value, Long) & " AND "
			ElseIf Not Properties("Filter_BusinessUnit_Dimension_ID").IsEmpty Then
				financialDocumentItemFilter += "FinancialDocumentItem_BusinessUnit_Dimension_ID = " & CType(Properties("Filter_BusinessUnit_Dimension_ID").Value, Long) & " AND "
			ElseIf Not Properties("Filter_ProfitCenter_Dimension_ID").IsEmpty Then
				financialDocumentItemFilter += "FinancialDocumentItem_ProfitCenter_Dimension_ID = " & CType(Properties("Filter_ProfitCenter_Dimension_ID").Value, Long) & " AND "
			ElseIf Not Properties("Filter_Project_ID").IsEmpty Then
				financialDocumentItemFilter += "FinancialDocumentItem_Project_ID = " & CType(Properties("Filter_Project_ID").Value, Long) & " AND "
			ElseIf Not Properties("Filter_Personnel_ID").IsEmpty Then
				financialDocumentItemFilter += "FinancialDocumentItem_Personnel_ID = " & CType(Properties("Filter_Personnel_ID").Value, Long) & " AND "
			End If
			Return financialDocumentItemFilter
		End Function

		''' <summary>
		''' The prefix lets Report read the Runtime_ copies of the flags instead of the originals.
		''' In VB an empty flag converts to False. Rows without an account (a.FinancialAccount_ID IS
		''' NULL) always pass. For example, only Active and Expense set gives "IN
		''' (assetId,expenseId)", and no flag set leaves only the rows without an account.
		''' </summary>
		Protected Function GetSqlFinancialAccountTypeFilter(Optional ByVal prefix As String = "") As String
			Dim accountTypes As New List(Of Long)

			Dim financialAccountTypeFilter As String = " AND 0=1 AND "
			If CType(Properties(prefix + "FinancialAccountBudget_Filter_Active").Value, Boolean) Then
				accountTypes.Add(Constants.Finance.Dimensions.FinancialAccountTypeAsset.Id)
			End If
			If CType(Properties(prefix + "FinancialAccountBudget_Filter_Passive").Value, Boolean) Then
				accountTypes.Add(Constants.Finance.Dimensions.FinancialAccountTypeLiability.Id)
			End If
			If CType(Properties(prefix + "FinancialAccountBudget_Filter_Income").Value, Boolean) Then
				accountTypes.Add(Constants.Finance.Dimensions.FinancialAccountTypeRevenue.Id)
			End If
			If CType(Properties(prefix + "FinancialAccountBudget_Filter_Expense").Value, Boolean) Then
				accountTypes.Add(Constants.Finance.Dimensions.FinancialAccountTypeExpense.Id)
			End If

			If accountTypes.Count > 0 Then
				financialAccountTypeFilter = " AND (a.FinancialAccount_ID IS NULL OR a.FinancialAccount_Type_Dimension_ID IN (" & TextConverter.Join(accountTypes.ToArray, ",") & ")) AND "
			Else
				financialAccountTypeFilter = " AND a.FinancialAccount_ID IS NULL AND "
			End If
			Return financialAccountTypeFilter
		End Function

		''' <summary>
		''' Queues a new budget and a copy of each stored budget item in one script that begins a
		''' transaction and commits when executed. Header fields come from this item's in-memory
		''' values, while the lines come from the database, so unsaved line edits are not copied.
		''' Status is not among the copied fields. Every created item is tracked and closed in
		''' Finally, including when the copy fails.
		''' </summary>
		Public Sub DeepClone(showCopy As Boolean)
			Dim itmCopy As BusinessItem = Nothing
			Dim listOfAllItems As New List(Of BusinessItem)
			Try
				itmCopy = Portal.CreateItem("4293e9cd-dfab-4141-a421-74eaa64b2e2a", False) 'FinancialAccountBudget
				listOfAllItems.Add(itmCopy)
				Dim copyScript As DBScript = Portal.CreateDBScript
				copyScript.AddBeginTransaction()
				copyScript.AddCommitAllTransactionsOnExecute()

				itmCopy.Properties("FinancialAccountBudget_Priority_Dimension_ID").Value = Properties("FinancialAccountBudget_Priority_Dimension_ID").Value
				itmCopy.Properties("FinancialAccountBudget_Flag_Dimension_ID").Value = Properties("FinancialAccountBudget_Flag_Dimension_ID").Value


				' The name gets a space plus the translated "CopyExtension" caption in the user's
				' language.
				itmCopy.Properties("FinancialAccountBudget_Name").Value = CStr(Properties("FinancialAccountBudget_Name").Value) & " " & Portal.Translation.GetFieldCaption("CopyExtension", Portal.User.CurrentLanguage, "")
				itmCopy.Properties("FinancialAccountBudget_DateFrom").Value = Properties("FinancialAccountBudget_DateFrom").Value
				itmCopy.Properties("FinancialAccountBudget_DateTo").Value = Properties("FinancialAccountBudget_DateTo").Value
				itmCopy.Properties("FinancialAccountBudget_Company_ID").Value = Properties("FinancialAccountBudget_Company_ID").Value
				itmCopy.Properties("FinancialAccountBudget_AccountChart_Dimension_ID").Value = Properties("FinancialAccountBudget_AccountChart_Dimension_ID").Value

				itmCopy.SaveAndCloseToDBScript(copyScript, False)

				' Reads all stored lines of this budget by its ID. An empty result copies only the
				' header.
				Dim tblInvoiceAnalysisLines As Table = Portal.GetTable("SELECT * FROM twofFinancialAccountsBudgetsItems WHERE FinancialAccountBudgetItem_FinancialAccountBudget_ID =" & CType(ID, String))
				For intLine As Integer = 0 To tblInvoiceAnalysisLines.RowCount - 1

					Dim itmInvoiceAnalysisLine As BusinessItem = Portal.CreateItem("13db5f76-4613-47bd-afa7-b1ec3bc96394", Nothing, True) 'FinancialAccountBudgetItem

					listOfAllItems.Add(itmInvoiceAnalysisLine)
					' The new header has no ID until the script runs, so the parent link is a
					' ResolveID that refers to the copy's UniqueId and is resolved inside the
					' script.
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_FinancialAccountBudget_ID").Value = New ResolveID(itmCopy.UniqueId)
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_Priority_Dimension_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_Priority_Dimension_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_Flag_Dimension_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_Flag_Dimension_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_FinancialAccount_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_FinancialAccount_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_CostUnit_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_CostUnit_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_BusinessUnit_Dimension_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_BusinessUnit_Dimension_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_ProfitCenter_Dimension_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_ProfitCenter_Dimension_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_Project_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_Project_ID")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_Personnel_ID").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_Personnel_ID")
					' The total and the twelve month amounts are copied as stored, without
					' recalculation.
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountTotalCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountTotalCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountJanCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountJanCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountFebCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountFebCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountMarCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountMarCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountAprCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountAprCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountMayCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountMayCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountJunCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountJunCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountJulCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountJulCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountAugCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountAugCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountSepCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountSepCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountOctCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountOctCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountNovCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountNovCC")
					itmInvoiceAnalysisLine.Properties("FinancialAccountBudgetItem_AmountDecCC").Value = tblInvoiceAnalysisLines.GetValue(intLine, "FinancialAccountBudgetItem_AmountDecCC")


					itmInvoiceAnalysisLine.SaveAndCloseToDBScript(copyScript, False)
				Next
				' Nothing is written before this call. If it throws, the copy is never opened and
				' Finally still closes every item.
				copyScript.Execute()

				If showCopy Then
					Portal.OpenItem(itmCopy.GUID, BusinessItem.OpenStyle.Normal).Show()
				End If
			Finally
				For Each itemToClose In listOfAllItems
					If itemToClose IsNot Nothing AndAlso Not itemToClose.IsClosed Then
						itemToClose.Close()
					End If
				Next
			End Try
		End Sub

		''' <summary>
		''' Löscht nicht benötigte rows
		''' </summary>
		Protected Shared Sub DeleteRowsWithoutLeaf(t As Table, portal As Portal)
			' Repeats passes over the structure rows. Each pass removes rows without an account
			' (account ID 0) whose children, as reported by the hierarchy tool, have all been
			' removed already, and it stops after a pass that removes nothing. The tool works on a
			' clone, so it still knows the original children after deletions. Removed IDs are
			' recorded in rowsWithChildren. For example, with node A holding only B and B holding
			' nothing, pass one removes B, pass two removes A, and pass three ends the loop. Rows
			' with an account and all their ancestors stay.
			Using dbs = portal.CreateDBScript()
				Dim ht = New HierarchicalTableTool(dbs.Portal, t.Clone(), "FinancialAccountStructure_ID", "FinancialAccountStructure_Parent_FinancialAccountStructure_ID", "")
				Dim rowsWithChildren = New Hashtable
				Dim rowsDeleted = True
				While rowsDeleted
					Dim parentsToRemove = New List(Of Long)
					For intRowIndex = 0 To t.RowCount - 1
						If CType(t.GetValue(intRowIndex, "FinancialAccountStructure_FinancialAccount_ID"), Long) = 0 Then
							Dim parentIDToRemove As Long = CType(t.GetValue(intRowIndex, "FinancialAccountStructure_ID"), Long)
							Dim parentContainsChildren As Boolean = False
							For Each childID In ht.GetChildren(parentIDToRemove)
								If Not rowsWithChildren.ContainsKey(childID) Then
									parentContainsChildren = True
									Exit For
								End If
							Next
							If Not parentContainsChildren Then parentsToRemove.Add(parentIDToRemove)
						End If
					Next
					If parentsToRemove.Count > 0 Then
						For Each parentIDtoDelete In parentsToRemove
							Dim rowIndex = t.GetRowIndex(parentIDtoDelete, "FinancialAccountStructure_ID")
							rowsWithChildren.Add(parentIDtoDelete, Nothing)
							t.DeleteRow(rowIndex)
						Next
					End If
					rowsDeleted = parentsToRemove.Count > 0
				End While
			End Using
		End Sub

		''' <summary>
		''' Before the grid shows data, it prunes empty structure rows. A new budget only gets the
		''' empty calculated columns, so the grid has them to bind. A saved one is filled from the
		''' current filters and the budget end.
		''' </summary>
		Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			Select Case sender.Name
				Case "TreeGridBudgetCalculation"
					Select Case e.Name
						Case "RefreshingData"
							Dim t As Table = CType(e, TreeGrid.RefreshingData).Table
							DeleteRowsWithoutLeaf(t, Portal)
							If ID = 0 Then
								If Not t.Columns.Exists("FinancialAccountCalculation_Budget") Then
									AddFinancialAccountCalculationColumns(t)
								End If
							Else
								' In VB, empty dimension filters convert to 0 and empty dates to
								' the default date.
								Dim data = New FinancialAccountBudgetCalculationData(ID, CType(Properties("Filter_DateFrom").Value, DateTime), CType(Properties("Filter_DateTo").Value, DateTime), CType(Properties("FinancialAccountBudget_DateTo").Value, DateTime), CType(Properties("Filter_CostUnit_ID").Value, Long), CType(Properties("Filter_BusinessUnit_Dimension_ID").Value, Long), CType(Properties("Filter_ProfitCenter_Dimension_ID").Value, Long), CType(Properties("Filter_Project_ID").Value, Long), CType(Properties("Filter_Personnel_ID").Value, Long))
								Dim companyId = CType(Properties("FinancialAccountBudget_Company_ID").Value, Long)
								CalculateBudgetForTable(t, Portal, data, companyId)
							End If
					End Select
			End Select
		End Sub

		''' <summary>
		''' Appends the five calculated columns. Callers check for the first one before calling, so
		''' each table receives the set once.
		''' </summary>
		Public Shared Sub AddFinancialAccountCalculationColumns(ByVal t As Table)
			t.Columns.Add("FinancialAccountCalculation_Budget", DataTypeEnum.tDecimal)
			t.Columns.Add("FinancialAccountCalculation_BudgetTotal", DataTypeEnum.tDecimal)
			t.Columns.Add("FinancialAccountCalculation_CurrentAccountBalance", DataTypeEnum.tDecimal)
			t.Columns.Add("FinancialAccountCalculation_EstimatedAccountBalance", DataTypeEnum.tDecimal)
			t.Columns.Add("FinancialAccountCalculation_CompanyCurrency", DataTypeEnum.tString)
		End Sub

		''' <summary>
		''' Shared, so it also works without an open form. Each row gets its budget amount and total
		''' from GetBudgetsForFinancialAccounts, keyed by FinancialAccount_ID, or 0 when the account
		''' has no budget. When data is Nothing, the columns are only added and stay empty.
		''' </summary>
		Public Shared Sub CalculateBudgetForTable(t As Table, portal As Portal, data As FinancialAccountBudgetCalculationData, companyId As Long)
			DeleteRowsWithoutLeaf(t, portal)
			If Not t.Columns.Exists("FinancialAccountCalculation_Budget") Then
				AddFinancialAccountCalculationColumns(t)
			End If
			'Init Column Values
			If data IsNot Nothing Then
				Dim companyCurrency = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(companyId)
				Dim companyCurrencyText = portal.Cache.GetItemText(companyCurrency.Id, "Short")
				Dim Budgets = FinancialAccountBudgetCalculation.GetBudgetsForFinancialAccounts(data)
				For intRowIndex As Integer = 0 To t.RowCount - 1
					Dim accountId As Long = CType(t.GetValue(intRowIndex, "FinancialAccount_ID"), Long)
					Dim Amount As Decimal = 0
					If Budgets.ContainsKey(accountId) Then Amount = Budgets(accountId).Amount
					t.SetValue(intRowIndex, "FinancialAccountCalculation_Budget", Amount)

					Dim TotalValue As Decimal = 0
					If Budgets.ContainsKey(accountId) Then TotalValue = Budgets(accountId).TotalAmount
					t.SetValue(intRowIndex, "FinancialAccountCalculation_BudgetTotal", TotalValue)

					' The balance sign follows the account type. Asset and expense accounts use
					' Soll minus Haben, liability and revenue accounts use Haben minus Soll, and
					' any other type shows 0. For example, an expense row with Soll 1200 and Haben
					' 200 shows 1000, and with 500 remaining budget the estimate is 1500.
					Dim accountTypeId As Long = CType(t.GetValue(intRowIndex, "FinancialAccount_Type_Dimension_ID"), Long)
					Dim CurrentAccountBalance As Decimal = 0
					If accountTypeId = Constants.Finance.Dimensions.FinancialAccountTypeAsset.Id OrElse accountTypeId = Constants.Finance.Dimensions.FinancialAccountTypeExpense.Id Then
						CurrentAccountBalance = CType(t.GetValue(intRowIndex, "Soll"), Decimal) - CType(t.GetValue(intRowIndex, "Haben"), Decimal)
					ElseIf accountTypeId = Constants.Finance.Dimensions.FinancialAccountTypeLiability.Id OrElse accountTypeId = Constants.Finance.Dimensions.FinancialAccountTypeRevenue.Id Then
						CurrentAccountBalance = CType(t.GetValue(intRowIndex, "Haben"), Decimal) - CType(t.GetValue(intRowIndex, "Soll"), Decimal)
					End If
					t.SetValue(intRowIndex, "FinancialAccountCalculation_CurrentAccountBalance", CurrentAccountBalance)

					Dim EstimatedAccountBalance As Decimal = CurrentAccountBalance
					If Budgets.ContainsKey(accountId) Then
						EstimatedAccountBalance += Budgets(accountId).AmountRemaining
					End If

					t.SetValue(intRowIndex, "FinancialAccountCalculation_EstimatedAccountBalance", EstimatedAccountBalance)
					t.SetValue(intRowIndex, "FinancialAccountCalculation_CompanyCurrency", companyCurrencyText)
				Next
			End If
		End Sub

		''' <summary>
		''' ReadOnly is reset first so the base class can recompute it from scratch. Only saved,
		''' visible, editable budgets get the extra rules. Any status other than the one resolved
		''' from the GUID locks the name and the details grid. In that status, company and account
		''' chart lock only once budget items exist.
		''' </summary>
		Protected Overrides Sub SetReadOnly()
			Me.ReadOnly = False
			MyBase.SetReadOnly()
			If Not Me.ReadOnly AndAlso ID <> 0 AndAlso Visible Then
				Dim status = CType(Properties("FinancialAccountBudget_Status_Dimension_ID").Value, Long)
				Dim hasItems As Boolean = False
				Dim parentLocked As Boolean = False
				If status <> Portal.GetItemIDbyGUID("3bfae7b1-9dd1-4735-a049-9932dade22c8") Then 'Bearbeiten 
					parentLocked = True
				Else
					Dim Query = "SELECT COUNT(*) FROM twofFinancialAccountsBudgetsItems WHERE FinancialAccountBudgetItem_FinancialAccountBudget_ID = " & CType(ID, String)
					hasItems = CType(Portal.GetSQLValue(Query), Long) > 0
				End If
				Properties("FinancialAccountBudget_Name").ReadOnly = parentLocked
				Dim tg = CType(Host.Control("TreeGridDetails"), TreeGrid)
				tg.ReadOnly = parentLocked
				tg.EnableActions = parentLocked
				Properties("FinancialAccountBudget_Company_ID").ReadOnly = If(parentLocked, True, hasItems)
				Properties("FinancialAccountBudget_AccountChart_Dimension_ID").ReadOnly = If(parentLocked, True, hasItems)
			End If
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)

			' Only saved budgets whose period dates changed are asked. The dialog defaults to No.
			' Cancel throws, which aborts the save.
			If Not Cancel AndAlso ID <> 0 Then
				If Properties("FinancialAccountBudget_DateFrom").HasChanged OrElse Properties("FinancialAccountBudget_DateTo").HasChanged Then
					Select Case Ask(Of IInteractive)(YesNoCancelResult.No, "RecalculateBudgetConfirmation", "RecalculateBudgetConfirmationTitle", False, Nothing, New String() {"Kopieren", "Berechnen", "Abbruch"})
						Case YesNoCancelResult.No
							_RecalcBudget = False
						Case YesNoCancelResult.Yes
							_RecalcBudget = True
						Case YesNoCancelResult.Cancel
							Throw New Exception("Operation cancelled")
					End Select
				End If
			End If
		End Sub

		''' <summary>
		''' Runs on every save after the base save. It loads the IDs and object IDs of all stored
		''' items of this budget and opens them under this item. Each one is updated and queued into
		''' the same script as the header. With no rows, ReDim to -1 gives empty arrays and the loop
		''' does nothing.
		''' </summary>
		Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
			Dim tblBudgetItems As Table
			Dim aryFinancialAccountBudgetItemsID() As Long
			Dim aryFinancialAccountBudgetItemsBOID() As Long
			MyBase.OnSaveInternal(dbs, propertyResolver)
			tblBudgetItems = Portal.GetTable("SELECT FinancialAccountBudgetItem_ID, FinancialAccountBudgetItem_BOID FROM twofFinancialAccountsBudgetsItems WHERE FinancialAccountBudgetItem_FinancialAccountBudget_ID = " & CType(ID, String))
			ReDim aryFinancialAccountBudgetItemsID(tblBudgetItems.RowCount - 1)
			ReDim aryFinancialAccountBudgetItemsBOID(tblBudgetItems.RowCount - 1)
			For i = 0 To tblBudgetItems.RowCount - 1
				aryFinancialAccountBudgetItemsID(i) = CType(tblBudgetItems.GetValue(i, "FinancialAccountBudgetItem_ID"), Long)
				aryFinancialAccountBudgetItemsBOID(i) = CType(tblBudgetItems.GetValue(i, "FinancialAccountBudgetItem_BOID"), Long)
			Next
			Dim Items() As BusinessItem = Nothing
			Try
				Items = Portal.OpenItems(Me, aryFinancialAccountBudgetItemsID, aryFinancialAccountBudgetItemsBOID, BusinessItem.OpenStyle.Normal, Nothing)

				Dim dtFrom = CType(Properties("FinancialAccountBudget_DateFrom").Value, Date)
				Dim dtTo = CType(Properties("FinancialAccountBudget_DateTo").Value, Date)
				For Each Item In Items
					If _RecalcBudget Then
						CType(Item, FinancialAccountBudgetItem).CalculateMonthBudget()
					Else
						'Clear Amount field which are outside of the changed budget period
						For i As Integer = 1 To 12
							Dim inPeriod As Boolean
							If dtFrom.Year = dtTo.Year Then
								inPeriod = dtFrom.Month <= i And dtTo.Month >= i
							Else
								inPeriod = dtFrom.Month <= i Or dtTo.Month >= i
							End If
							If Not inPeriod Then
								' The MonthShort name for i is spliced into the property name, so
								' those names must match the Jan to Dec parts of the amount
								' properties.
								Item.Properties("FinancialAccountBudgetItem_Amount" + [Enum].GetName(GetType(MonthShort), i) + "CC").Value = 0
							End If
						Next
					End If
					' After months are zeroed, the item's sum is recomputed so its total matches
					' the remaining months.
					If Not _RecalcBudget Then
						CType(Item, FinancialAccountBudgetItem).CalculateBudgetSum()
					End If
					Item.SaveAndCloseToDBScript(dbs, False)
				Next

			Finally
				' Each close error is swallowed, so one failing item neither stops the others from
				' closing nor replaces the original exception.
				If Items IsNot Nothing Then
					For Each Item In Items
						Try
							Item.Close()
						Catch
						End Try
					Next
				End If
			End Try
		End Sub

		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()

			' Runs once layout is complete because SetReadOnly needs the TreeGridDetails control
			' from Host.
			SetReadOnly()
		End Sub

		Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As BusinessObjectInfo)
			MyBase.OnServerEventItemCreated(ItemID, boi)

			CheckRefreshTGBudgetCalculation(ItemID, boi, True)
		End Sub

		Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)
			MyBase.OnServerEventItemDeleted(ItemID, boi)

			' Passes False because a deleted item can no longer be opened to find its parent
			' budget.
			CheckRefreshTGBudgetCalculation(ItemID, boi, False)
		End Sub

		Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
			MyBase.OnServerEventItemUpdated(ItemID, boi)

			CheckRefreshTGBudgetCalculation(ItemID, boi, True)
		End Sub

		''' <summary>
		''' Reacts only to budget item objects and only while a Host exists. For created and updated
		''' items, it opens the item and refreshes only when the item belongs to this budget. For
		''' deletions, it refreshes unconditionally. The read-only rules are reapplied because they
		''' depend on whether items exist.
		''' </summary>
		Private Sub CheckRefreshTGBudgetCalculation(ItemID As Long, boi As BusinessObjectInfo, Optional checkItem As Boolean = True)
			If boi.GUID = "13db5f76-4613-47bd-afa7-b1ec3bc96394" AndAlso Host IsNot Nothing Then 'Item from twofFinancialAccountsBudgetsItems
				Dim budgetItem As BusinessItem = Nothing
				Try
					If checkItem Then 'Item create/update/delete
						budgetItem = Portal.OpenItem(ItemID, BusinessItem.OpenStyle.Normal, Nothing)
						If budgetItem IsNot Nothing Then
							If CType(budgetItem.Properties("FinancialAccountBudgetItem_FinancialAccountBudget_ID").Value, Long) = ID Then
								CType(Host.Control("TreeGridBudgetCalculation"), TreeGrid).InvalidateData()
								SetReadOnly()
							End If
						End If
					Else 'Item/Transaction Deleted no item available
						CType(Host.Control("TreeGridBudgetCalculation"), TreeGrid).InvalidateData()
						SetReadOnly()
					End If
				Finally
					If budgetItem IsNot Nothing AndAlso Not budgetItem.IsClosed Then
						budgetItem.Close()
					End If
				End Try
			End If
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub SetEditStatus_Editing()
			' The status is set silently, and the read-only rules are reapplied before Save. Save
			' passes through OnBeforeSave and OnSaveInternal like any other save.
			Properties("FinancialAccountBudget_Status_Dimension_ID").ManagedValue = Portal.GetItemIDbyGUID("3bfae7b1-9dd1-4735-a049-9932dade22c8") 'In Bearbeitung
			SetReadOnly()
			Save()
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub SetEditStatus_Released()
			Properties("FinancialAccountBudget_Status_Dimension_ID").ManagedValue = Portal.GetItemIDbyGUID("5c34a95e-412f-4bf9-9615-3341b67af528") 'Freigegeben
			SetReadOnly()
			Save()
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub SetEditStatus_Closed()
			Properties("FinancialAccountBudget_Status_Dimension_ID").ManagedValue = Portal.GetItemIDbyGUID("fa9a179b-180a-4570-9490-775417538484") 'Geschlossen
			SetReadOnly()
			Save()
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub CopyBudget()
			' Copies and then opens the new budget.
			Me.DeepClone(True)
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub Report()
			' The four account type flags are mirrored into Runtime_ properties, added if missing,
			' so the wizard can receive and return them along with the filters. The Runtime_ flags
			' are what GetSqlFinancialAccountTypeFilter reads below.
			Dim loadsame() As String = {"FinancialAccountBudget_Filter_Active", "FinancialAccountBudget_Filter_Passive", "FinancialAccountBudget_Filter_Income", "FinancialAccountBudget_Filter_Expense"}
			Dim loadfromprops() As String = {"Filter_DateFrom", "Filter_DateTo", "Filter_CostUnit_ID", "Filter_BusinessUnit_Dimension_ID", "Filter_ProfitCenter_Dimension_ID", "Filter_Project_ID", "Filter_Personnel_ID",
											 "Runtime_FinancialAccountBudget_Filter_Active", "Runtime_FinancialAccountBudget_Filter_Passive", "Runtime_FinancialAccountBudget_Filter_Income", "Runtime_FinancialAccountBudget_Filter_Expense"} 'PropertyWerte übertragen
			Dim FinancialAccountBudgetReportDialog As BusinessItem = Nothing
			For Each strFieldToLoad In loadsame
				If Not Properties.Exists("Runtime_" & strFieldToLoad) Then
					Properties.Add("Runtime_" & strFieldToLoad, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0).ManagedValue = Properties(strFieldToLoad).Value
				End If
			Next
			Try
				FinancialAccountBudgetReportDialog = CreateItem(Constants.Finance.Objects.BudgetReportWizard.Guid, False)

				' Current values go to the wizard only when this item is visible; otherwise the
				' wizard keeps its own values.
				If Visible Then
					For Each strPropToLoad In loadfromprops
						FinancialAccountBudgetReportDialog.Properties(strPropToLoad).Value = Properties(strPropToLoad).Value
					Next
				End If

				' On OK, the wizard's values are written back onto this item, and both report
				' fragments are added if missing. The report then runs for this budget's ID. The
				' hourglass is ended in Finally, even if the report fails.
				If FinancialAccountBudgetReportDialog.ShowDialog = BusinessItem.BW2DialogResult.OK Then
					Try
						Application.Hourglass()
						For Each strPropToLoad In loadfromprops
							Properties(strPropToLoad).Value = FinancialAccountBudgetReportDialog.Properties(strPropToLoad).Value
						Next

						If Not Properties.Exists("Runtime_Report_FinancialDocumentItemWhere") Then
							Properties.Add("Runtime_Report_FinancialDocumentItemWhere", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ManagedValue = GetSqlFinancialDocumentItemWhere()
						End If

						If Not Properties.Exists("Runtime_Report_FinancialAccountTypeFilter") Then
							Properties.Add("Runtime_Report_FinancialAccountTypeFilter", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).ManagedValue = GetSqlFinancialAccountTypeFilter("Runtime_")
						End If

						Using engine As New ReportEngine(Me, Constants.Finance.Objects.BudgetReport.Guid, New Long() {ID}, False, New Long() {ID})
							engine.ShowReport()
						End Using
					Finally
						Application.EndHourglass()
					End Try
				End If
			Finally
				' The wizard item is closed whether the dialog was confirmed, cancelled or failed.
				If FinancialAccountBudgetReportDialog IsNot Nothing AndAlso Not FinancialAccountBudgetReportDialog.IsClosed Then
					FinancialAccountBudgetReportDialog.Close()
				End If
			End Try


		End Sub
	End Class
End Namespace
