' Reads a semicolon-separated salary export and checks that all rows share one currency and
' exchange rate. It then sums each row's amount onto its debit and credit accounts, per cost unit.
' The dialog collects company, site, date and text, and on Proceed the user picks a file.
' ImportCompoundTransactions then fills a transactional DB script, which is executed only after
' the whole file has been processed. A row's cost unit comes from its cost center code, or else
' from its employee number, using lookup tables loaded once per import. The totals become one
' released collective document with an entry for each non-zero debit or credit total.
Imports OblaTec.BW2Global.Log
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.BW2Client.Extensions
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global


Namespace Financials
	''' <summary>Imports a WinSalary export file as a compound document into a specific company/company site.</summary>
	Public Class ImportWinSalary
		Inherits BusinessSuiteBase

		''' <summary>
		''' Zero-based field positions within each CSV record; positions 3 and 11 are never read.
		''' </summary>
		Private Enum CsvColumns
			DebitAccount = 0
			CreditAccount = 1
			TransactionDate = 2
			ReferenceNumber = 4
			TransactionText = 5
			Currency = 6
			Amount = 7
			AmountForeignCurrency = 8
			ExchangeRate = 9
			CostCenter = 10
			EmployeeNumber = 12
		End Enum

		''' <summary>
		''' Keyed by account code and cost unit id, e.g. "6000:42". The same account booked against
		''' two cost units therefore gives two separate totals, and rows without a cost unit share
		''' the key "6000:0".
		''' </summary>
		Private Class AccountConsolidationDictionary
			Inherits Dictionary(Of String, AccountConsolidation)

			''' <summary>
			''' Adds one row's amount to its entry's debit or credit side, creating the entry on
			''' first use. A negative amount is booked as its absolute value on the opposite side,
			''' and the foreign amount moves with it. For example, amount -50 with isDebit True adds
			''' 50 to Credit. The returned entry is not used by the caller.
			''' </summary>
			Public Function AddTransaction(accountCode As String, costUnitId As Long, amount As Decimal, amountForeignCurrency As Decimal, isDebit As Boolean) As AccountConsolidation
				Dim consolidation = DirectCast(Nothing, AccountConsolidation)
				Dim consolidationKey = String.Empty
				' use also cost unit id as the key
				consolidationKey = accountCode & ":" & CStr(costUnitId)

				If Me.ContainsKey(consolidationKey) Then
					consolidation = Me(consolidationKey)
				Else
					consolidation = New AccountConsolidation With {
						.AccountCode = accountCode,
						.CostUnitId = costUnitId
					}
					Me.Add(consolidationKey, consolidation)
				End If

				If amount < 0 Then
					amount = Math.Abs(amount)
					amountForeignCurrency = Math.Abs(amountForeignCurrency)
					isDebit = Not isDebit
				End If

				If isDebit Then
					consolidation.Debit += amount
					consolidation.DebitForeignCurrency += amountForeignCurrency
				Else
					consolidation.Credit += amount
					consolidation.CreditForeignCurrency += amountForeignCurrency
				End If

				Return consolidation
			End Function

		End Class

		''' <summary>
		''' Running totals for one account and cost unit pair. Debit and Credit come from the Amount
		''' column and end up in AmountDisplayCC, while the ForeignCurrency fields come from the
		''' foreign amount column and end up in AmountDisplay. Debit and credit are accumulated
		''' separately and never netted.
		''' </summary>
		Private Class AccountConsolidation
			Public AccountCode As String
			Public Debit As Decimal
			Public Credit As Decimal
			Public DebitForeignCurrency As Decimal
			Public CreditForeignCurrency As Decimal
			Public CostUnitId As Long
		End Class

		''' <summary>
		''' Loads both lookup tables once at construction, covering this company's cost units and
		''' those with no company. Each row lookup afterwards is an in-memory dictionary access.
		''' </summary>
		Private Class CostUnitResolver
			Private ReadOnly boundPortal As Portal
			Private ReadOnly employeeNumberToCostUnitMapping As IDictionary(Of Int32, Long)
			Private ReadOnly costUnitCodeToCostUnitMapping As IDictionary(Of String, Long)

			Public Sub New(ownerPortal As Portal, companyId As Long)
				Me.boundPortal = ownerPortal
				employeeNumberToCostUnitMapping = LoadEmployeeNumberToCostUnitMapping(companyId)
				costUnitCodeToCostUnitMapping = LoadCostUnitCodeToCostUnitMapping(companyId)
			End Sub

			''' <summary>
			''' A missing mapping is not an error here. Employee number 0, an empty mapping, or an
			''' unknown number all return 0, meaning no cost unit.
			''' </summary>
			Public Function GetCostUnitIdByEmployeeNumber(employeeNumber As Int32) As Long
				If employeeNumber = 0 Then
					Return 0
				Else
					If Not employeeNumberToCostUnitMapping.Any() Then
						Return 0
					End If
					Dim costUnitId = CLng(0)

					If employeeNumberToCostUnitMapping.TryGetValue(employeeNumber, costUnitId) Then
						Return costUnitId
					End If
					Return 0
				End If
			End Function

			''' <summary>
			''' Unlike the employee lookup, an unknown code throws a translated message formatted
			''' with the code, and an empty code returns 0. The dictionary uses the default string
			''' comparer, so the code's case must match exactly.
			''' </summary>
			Public Function GetCostUnitIdByCostUnitCode(costUnitCode As String) As Long
				If String.IsNullOrEmpty(costUnitCode) Then
					Return 0
				Else
					Dim costUnitId = CLng(0)

					If costUnitCodeToCostUnitMapping.TryGetValue(costUnitCode, costUnitId) Then
						Return costUnitId
					End If
					Throw New Exception(String.Format(boundPortal.Translation.GetFieldCurrentCaption("WinSalaryImportCostCenterNotFound", Nothing), costUnitCode, 0))
				End If
			End Function

			''' <summary>
			''' ToDictionary throws if a code occurs twice, for instance on a company cost unit and
			''' on one with no company.
			''' </summary>
			Private Function LoadCostUnitCodeToCostUnitMapping(companyId As Long) As IDictionary(Of String, Long)
				Dim sql As String = $"SELECT CostUnit_Code, CostUnit_ID
FROM terpCostUnits
WHERE CostUnit_Company_ID = {companyId} OR CostUnit_Company_ID IS NULL"
				Dim tableRows As IEnumerable(Of ITableRow) = DataTableProviderHelper.GetTableRows(boundPortal.GetTable(sql))
				Dim costUnitIdMapping = tableRows.[Select](Function(r As ITableRow) (r.AsString("CostUnit_Code"), r.AsInt64("CostUnit_ID"))).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
				Return costUnitIdMapping
			End Function

			''' <summary>
			''' Employee numbers must be unique across the joined rows, or ToDictionary throws.
			''' </summary>
			Private Function LoadEmployeeNumberToCostUnitMapping(companyId As Long) As IDictionary(Of Int32, Long)
				Dim sql As String = $"SELECT SalaryEmployeeCostUnit_EmployeeNumber, SalaryEmployeeCostUnit_CostUnit_ID
FROM terpSalaryEmployeeCostUnits
JOIN terpCostUnits ON CostUnit_ID = SalaryEmployeeCostUnit_CostUnit_ID
WHERE CostUnit_Company_ID = {companyId} OR CostUnit_Company_ID IS NULL"
				Dim tableRows As IEnumerable(Of ITableRow) = DataTableProviderHelper.GetTableRows(boundPortal.GetTable(sql))
				Dim costUnitIdMapping = tableRows.[Select](Function(r As ITableRow) (r.AsInt32("SalaryEmployeeCostUnit_EmployeeNumber"), r.AsInt64("SalaryEmployeeCostUnit_CostUnit_ID"))).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
				Return costUnitIdMapping
			End Function
		End Class

		''' <summary>
		''' Declares the dialog's four inputs. The validation SQL limits companies and sites to
		''' those where the user holds the Financials role. The site rule also accepts a site of any
		''' company while Runtime_Company_ID is 0.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			Dim runtime_Company_ID = Properties.Add("Runtime_Company_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
			runtime_Company_ID.BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"
			runtime_Company_ID.UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Financials)}]"

			Dim runtime_CompanySite_ID = Properties.Add("Runtime_CompanySite_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
			runtime_CompanySite_ID.BrowseGUID = "148873ea-e563-40ef-9ebd-f682f95f00f3"
			runtime_CompanySite_ID.UserValidationRuleSQL = "([{Runtime_Company_ID}]=0 OR CompanySite_Company_ID=[{Runtime_Company_ID}]) AND [{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Financials)}]"
			Properties.Add("Runtime_Transaction_Date", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
			Properties.Add("Runtime_Transaction_Text", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			SetDefaultValues()
		End Sub

		''' <summary>
		''' Prefers the current company selector when it is enabled and the user has the role there,
		''' and otherwise falls back to the last saved settings. The date is set to today. An
		''' exception is logged and leaves any later defaults unassigned.
		''' </summary>
		Private Sub SetDefaultValues()
			Try
				Dim defaultCompanySet = False
				Dim defaultCompanySiteSet = False
				Dim roleName As String = "Financial"

				If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
					Dim cache = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
					Dim defaultCompanyId = cache.CurrentUserCompany
					Dim defaultCompanySiteId = cache.CurrentUserCompanySite

					If cache.DoesUserHaveCompanyPermission(defaultCompanyId, roleName) Then
						Properties("Runtime_Company_ID").Value = defaultCompanyId
						' Reads the value back so that, if the property did not keep the requested
						' id, the saved setting below is used instead.
						defaultCompanySet = CLng(Properties("Runtime_Company_ID").Value) = defaultCompanyId
					End If

					If cache.DoesUserHaveCompanySitePermission(defaultCompanySiteId, roleName) Then
						Properties("Runtime_CompanySite_ID").Value = defaultCompanySiteId
						defaultCompanySiteSet = CLng(Properties("Runtime_CompanySite_ID").Value) = defaultCompanySiteId
					End If
				End If

				' get default values for company and company site, if this is not resolved from the current selector
				If Not defaultCompanySet Then Properties("Runtime_Company_ID").Value = UserSettings.GetLong("Runtime_Company_ID")
				If Not defaultCompanySiteSet Then Properties("Runtime_CompanySite_ID").Value = UserSettings.GetLong("Runtime_CompanySite_ID")

				' get default values for the rest
				Properties("Runtime_Transaction_Text").Value = UserSettings.GetString("Runtime_Transaction_Text")
				Properties("Runtime_Transaction_Date").Value = Date.Now.Date
			Catch ex As Exception
				Portal.Trace.Log(ex, "Failed to load user setting for a dialog")
			End Try
		End Sub

		''' <summary>
		''' Acts only on a Click of ButtonProceed. It requires non-zero company and site and asks
		''' for a file; cancelling the file dialog returns an empty name and does nothing. Errors
		''' are logged and shown, and the dialog stays open.
		''' </summary>
		Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			Dim closeOnExit = False
			If e.Name = "Click" Then
				Select Case sender.Name
					Case "ButtonProceed"
						Dim companyId = CLng(Properties("Runtime_Company_ID").Value)
						If companyId = 0 Then
							MsgBox("ErrorEnterCompany", "Prime", MessageBoxStyle.Exclamation)
							Return
						End If
						Dim companySiteId = CLng(Properties("Runtime_CompanySite_ID").Value)
						If companySiteId = 0 Then
							MsgBox("ErrorEnterCompanySite", "Prime", MessageBoxStyle.Exclamation)
							Return
						End If
						Dim transactionDate = CDate(Properties("Runtime_Transaction_Date").Value)
						Dim transactionText = CStr(Properties("Runtime_Transaction_Text").Value)

						Dim fileName = Tools.FileDialog.OpenFile("", "Win Salary Export Files (*.fib, *.csv)|*.fib;*.csv")
						If fileName <> "" Then
							Try
								Application.Hourglass()
								Application.StatusProgressVisible = True

								' All writes are collected in dbs and written only by Execute, so
								' an exception while parsing or resolving leaves the database
								' untouched.
								Using dbs = Portal.CreateTransactionalDBScript()
									Try
										UpdateProgressBar(10, "ImportData")

										ImportCompoundTransactions(dbs, fileName, companyId, companySiteId, transactionDate, transactionText)

										dbs.Execute()

										UpdateProgressBar(100, "ImportData")

										closeOnExit = True
									Catch ex As Exception
										Portal.Trace.Log(ex.Message, Me)
										MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical)
										Return
									End Try
								End Using
							Catch ex As Exception
								Portal.Trace.Log(ex.Message, Me)
								MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical)
								Return
							Finally
								Application.EndHourglass()
								Application.StatusProgressVisible = False
							End Try
							' closeOnExit becomes True only after Execute succeeds. The Return
							' statements in the Catch blocks skip this check.
							If closeOnExit Then
								Me.Close()
							End If
						End If
				End Select
			End If
		End Sub

		''' <summary>
		''' Persists the inputs on hide, so SetDefaultValues can restore them the next time the
		''' dialog opens.
		''' </summary>
		Protected Overrides Sub OnHide()
			MyBase.OnHide()
			SaveUserSettings()
		End Sub

		Protected Overridable Sub SaveUserSettings()
			UserSettings.SetValue("Runtime_Company_ID", Properties("Runtime_Company_ID").ValueAsInt64)
			UserSettings.SetValue("Runtime_CompanySite_ID", Properties("Runtime_CompanySite_ID").ValueAsInt64)
			UserSettings.SetValue("Runtime_Transaction_Text", Properties("Runtime_Transaction_Text").ValueAsString)
		End Sub

		''' <summary>
		''' Requires a non-empty text. The file is read with the system default encoding and a ';'
		''' delimiter, and hasHeaders is False, so the first line is treated as data. Nothing
		''' reaches the database here; rows, currency, accounts and entries are only staged into
		''' dbs.
		''' </summary>
		Private Sub ImportCompoundTransactions(dbs As Database.DBScript, fileName As String, companyId As Long, companySiteId As Long,
											   transactionDate As Date, transactionText As String)

			If String.IsNullOrEmpty(transactionText) Then
				Throw New ArgumentException(GetCaptionByKey("WinSalaryImportTextRequired"))
			End If

			Dim resolver = New CostUnitResolver(Me.Portal, companyId)

			Dim amountDictionary = New AccountConsolidationDictionary()

			' currency and rate must be equal for all transactions
			Dim currencyCode As String = Nothing
			' A Nothing currencyCode means no row has been read yet. The first row fixes both code
			' and rate, and each later row must match them exactly.
			Dim currencyRate = CDec(-1)

			Using oRCsvReader = New LumenWorks.Framework.IO.Csv.CsvReader(
				New System.IO.StreamReader(fileName, System.Text.Encoding.Default), False, ";"c)
				While oRCsvReader.ReadNextRecord()

					If currencyCode Is Nothing Then
						currencyCode = oRCsvReader(CInt(CsvColumns.Currency))
						' CDec parses with the current culture, so the file's decimal separator
						' must match it.
						currencyRate = CDec(oRCsvReader(CInt(CsvColumns.ExchangeRate)))
					ElseIf Not currencyCode.Equals(oRCsvReader(CInt(CsvColumns.Currency))) Then
						Throw New System.Exception(GetCaptionByKey("WinSalaryImportDifferentCurrencies"))
					ElseIf Not currencyRate.Equals(CDec(oRCsvReader(CInt(CsvColumns.ExchangeRate)))) Then
						Throw New System.Exception(GetCaptionByKey("WinSalaryImportDifferentRates"))
					End If

					Dim costUnitId = CLng(0)
					' The cost center takes precedence over the employee number, and a row with
					' neither goes to cost unit 0. CInt throws on a non-numeric employee number.
					If Not String.IsNullOrEmpty(oRCsvReader(CInt(CsvColumns.CostCenter))) Then
						costUnitId = resolver.GetCostUnitIdByCostUnitCode(oRCsvReader(CInt(CsvColumns.CostCenter)))
					ElseIf Not String.IsNullOrEmpty(oRCsvReader(CInt(CsvColumns.EmployeeNumber))) Then
						costUnitId = resolver.GetCostUnitIdByEmployeeNumber(CInt(oRCsvReader(CInt(CsvColumns.EmployeeNumber))))
					End If

					' Each row is posted twice with the same amount, so consolidated debits and
					' credits balance overall. For example, a row 6000/1020 of 100 adds Debit 100
					' under "6000:cu" and Credit 100 under "1020:cu".
					amountDictionary.AddTransaction(oRCsvReader(CInt(CsvColumns.DebitAccount)), costUnitId, CDec(oRCsvReader(CInt(CsvColumns.Amount))), CDec(oRCsvReader(CInt(CsvColumns.AmountForeignCurrency))), True)
					amountDictionary.AddTransaction(oRCsvReader(CInt(CsvColumns.CreditAccount)), costUnitId, CDec(oRCsvReader(CInt(CsvColumns.Amount))), CDec(oRCsvReader(CInt(CsvColumns.AmountForeignCurrency))), False)
				End While
			End Using

			' create compound header
			Dim compoundDocHeader = Portal.CreateItem(Constants.Finance.Objects.CollectiveDocument.Guid, True)
			compoundDocHeader.Properties("FinancialDocument_Company_ID").ManagedValue = companyId
			compoundDocHeader.Properties("FinancialDocument_CompanySite_ID").ManagedValue = companySiteId
			compoundDocHeader.Properties("FinancialDocument_Date").ManagedValue = transactionDate
			compoundDocHeader.Properties("FinancialDocument_Text").ManagedValue = transactionText

			' The currency is resolved only after the whole file has been read, and an unknown
			' code throws.
			Dim currencyId = ResolveCurrencyCodeToId(currencyCode)
			compoundDocHeader.Properties("Runtime_Currency_ID").ManagedValue = currencyId
			compoundDocHeader.Properties("Runtime_Input_CurrencyRate").ManagedValue = currencyRate

			compoundDocHeader.Properties("FinancialDocument_Status_Dimension_ID").ManagedValue = Documents.FinancialDocumentBase.FinancialDocumentStatus.ID.Released
			' introduce a dummy guid to prevent mapping
			Dim docGuidBusProp = compoundDocHeader.Properties("FinancialDocument_ReleasedGuid")
			docGuidBusProp.ManagedValue = System.Guid.NewGuid().ToString()

			' The header is staged first because the entries below reference it through a
			' ResolveID on its UniqueId rather than a database id.
			compoundDocHeader.SaveToDBScript(dbs, False)

			' transfer consolidated transactions into the compound document
			For Each consolidatedItem In amountDictionary.Values
				' Runs one account query for each consolidated entry.
				Dim accountId = ResolveAccountCodeToId(consolidatedItem.AccountCode, companyId)
				Dim costUnitId = consolidatedItem.CostUnitId

				' An entry with both totals becomes two items rather than a netted one. For
				' example, Debit 300 and Credit 100 give a 300 debit item and a 100 credit item,
				' and a zero side gives no item.
				If consolidatedItem.Debit > 0 Then
					Dim debitItem = compoundDocHeader.CreateItem(Constants.Finance.Objects.AccountingEntry.Guid, False)
					debitItem.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New BusinessObjects.ResolveID(compoundDocHeader.UniqueId)
					debitItem.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = accountId
					debitItem.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")

					' The tax code is read after the account has been assigned. A non-zero value
					' aborts the import, with the account code placed in the message's first
					' (debit) slot.
					If CLng(debitItem.Properties("FinancialDocumentItem_Taxcode_ID").Value) <> 0 Then
						Throw New InvalidOperationException(String.Format(GetCaptionByKey("WinSalaryImportFinancialAccountTax"), consolidatedItem.AccountCode, ""))
					End If

					debitItem.Properties("FinancialDocumentItem_AmountDisplay").Value = consolidatedItem.DebitForeignCurrency
					debitItem.Properties("FinancialDocumentItem_AmountDisplayCC").Value = consolidatedItem.Debit
					debitItem.Properties("FinancialDocumentItem_Text").Value = String.Format(GetCaptionByKey("WinSalaryImportConsolidatedEntriesText"), consolidatedItem.AccountCode)
					debitItem.Properties("FinancialDocumentItem_CostUnit_ID").Value = costUnitId

					debitItem.SaveAndCloseToDBScript(dbs, False)
				End If

				If consolidatedItem.Credit > 0 Then
					Dim creditItem = compoundDocHeader.CreateItem(Constants.Finance.Objects.AccountingEntry.Guid, False)
					creditItem.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New BusinessObjects.ResolveID(compoundDocHeader.UniqueId)
					creditItem.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = accountId
					creditItem.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")

					' Same check as on the debit side, but the account code goes into the second
					' (credit) slot.
					If CLng(creditItem.Properties("FinancialDocumentItem_Taxcode_ID").Value) <> 0 Then
						Throw New InvalidOperationException(String.Format(GetCaptionByKey("WinSalaryImportFinancialAccountTax"), "", consolidatedItem.AccountCode))
					End If

					creditItem.Properties("FinancialDocumentItem_AmountDisplay").Value = consolidatedItem.CreditForeignCurrency
					creditItem.Properties("FinancialDocumentItem_AmountDisplayCC").Value = consolidatedItem.Credit
					creditItem.Properties("FinancialDocumentItem_Text").Value = String.Format(GetCaptionByKey("WinSalaryImportConsolidatedEntriesText"), consolidatedItem.AccountCode)
					creditItem.Properties("FinancialDocumentItem_CostUnit_ID").Value = costUnitId

					creditItem.SaveAndCloseToDBScript(dbs, False)
				End If

			Next

			' Closes the header only after all entries have been staged.
			compoundDocHeader.CloseToDBScript(dbs)
		End Sub

		''' <summary>
		''' Scans every cached id of the object type and compares each item's formatted text
		''' case-insensitively. The first match is returned, or 0 if there is none.
		''' </summary>
		Private Function FindIDInner(BOID As Long, Find As String, Format As String) As Long
			Dim IDs() As Long
			IDs = Me.Portal.Cache.GetCachedIDs(BOID)
			For Each id As Long In IDs
				Dim text As String
				text = Me.Portal.Cache.GetItemText(id, Format)
				If String.Compare(Find, text, True) = 0 Then
					Return id
				End If
			Next
			Return 0
		End Function

		Private Function ResolveCurrencyCodeToId(currency As String) As Long
			Dim id = FindIDInner(Constants.Finance.Objects.Currency.ID, currency, "[{Currency_Code}]")
			If id = 0 Then
				Throw New Exception(GetCaptionByKey("WinSalaryImportCurrencyNotFound") & currency)
			End If
			Return id
		End Function

		''' <summary>
		''' Accepts only active accounts with this code that need no activation and are either
		''' unsecured or secured for this company, with secured accounts sorted first. One row
		''' returns that account. Several rows whose first is secured and second is not return the
		''' secured one, for example a company-secured account alongside an unsecured one with the
		''' same code. Otherwise, including no rows, it throws with the code and row count.
		''' </summary>
		Private Function ResolveAccountCodeToId(accountCode As String,
											companyId As Long) As Long

			Dim sql As String = "SELECT FinancialAccount_ID, FinancialAccount_ItemSecurityActive FROM terpFinancialAccounts " &
			"WHERE FinancialAccount_Code = " & CDBStr(accountCode) & " AND " &
			"FinancialAccount_ImportRequiresActivation = 0 AND " &
			"FinancialAccount_Active = 1 AND " &
			"(FinancialAccount_ItemSecurityActive = 0 OR FinancialAccount_ID IN ((SELECT ItemSecuritySetting_Item_ID FROM terpItemsSecuritySettings " &
			"WHERE ItemSecuritySetting_Related_Item_ID = " & companyId.ToString & "))) " &
			"ORDER BY FinancialAccount_ItemSecurityActive DESC"
			Dim table = Portal.GetTableNoCacheUpdate(sql)
			If table.RowCount = 1 Then
				Return CLng(table.GetValue(0, 0))
			ElseIf table.RowCount > 1 AndAlso CBool(table.GetValue(0, "FinancialAccount_ItemSecurityActive")) AndAlso Not CBool(table.GetValue(1, "FinancialAccount_ItemSecurityActive")) Then
				' return the mapping of the security active account, so that the user can use the same account both at company and main level
				Return CLng(table.GetValue(0, 0))
			Else
				Dim msg = GetCaptionByKey("WinSalaryImportAccountNotFound")
				msg = String.Format(msg, accountCode, table.RowCount)

				Throw New Exception(msg)
			End If
		End Function


	End Class

End Namespace
