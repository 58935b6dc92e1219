' Maintains one accounting entry line of a financial document. The amount the user enters in the
' entry currency is kept in step with derived amounts in company currency (CC), base currency (BC)
' and the financial account's currency (FAC), with account sign, accounting side sign and tax
' applied. OnCreate takes currencies and rates from the parent document, and OnPropertyChanged
' then pushes each change down a chain: display amount, CC display, BC display, FAC display. The
' Update* helpers turn display amounts into signed booking amounts and read the stored rates, so
' the Calculate*Rate helpers must run first. On save the entry queues company checks, deletes VAT
' entries it generated earlier and regenerates them in the same DB script.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Organization
Imports OblaTec.BusinessSuite.Financials.Documents
Imports OblaTec.BusinessSuite.Org
Imports OblaTec.BusinessSuite.Permissions
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Taxes
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.Extensions
Imports Nortavex.Shared

Namespace Financials
Public Class AccountingEntry
	Inherits FinancialsBase

	''' <summary>
	''' Used only by OnBeforeSave, which logs a failed validation here and then rethrows.
	''' </summary>
	Private Shadows Shared Trace As New TraceSource("Business.Financials.GeneralLedger")

	''' <summary>
	''' Set in OnCreate only when the parent is a FinancialDocumentBase. The parent-type checks in
	''' OnLayout and OnPropertyChanged are skipped while it is Nothing, and its Closed event closes
	''' this entry.
	''' </summary>
	Private WithEvents m_par As BusinessItem
	''' <summary>
	''' Account balance in FAC that excludes this entry's own amount. UpdateBalance adds AmountFAC
	''' to it. It is reset to 0 when there is no account or when the balance lookup throws.
	''' </summary>
	Private m_OldBalance As Decimal

	''' <summary>
	''' Stays False until OnLayout runs. Until then UpdateBalance does nothing, and a change of
	''' account skips the balance query.
	''' </summary>
	Private m_UpdateBalance As Boolean

	''' <summary>
	''' The accounting side is written under this key on every save and read back in OnCreate for
	''' new entries, so a new line starts on the side that was saved last.
	''' </summary>
	Private Const AccountingSideUserSettingsKey = "AccountingSide"

	''' <summary>
	''' When Nothing, OnBeforeSave validates with ValidationSettings.TaxValidation().
	''' </summary>
	Friend Property InvariantValidationSettings As AccountingEntryValidator.ValidationSettings

	''' <summary>
	''' Returns 0 when there is no parent or the parent has no company property. Callers treat 0 as
	''' a reason to skip company-currency lookups.
	''' </summary>
	Private ReadOnly Property CompanyId As Int64
		Get
			If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("FinancialDocument_Company_ID") Then
				Return CType(Me.Parent.Properties("FinancialDocument_Company_ID").Value, Int64)
			Else
				Return 0 'to avoid exception Can not access company currencies before login has been completed
			End If

		End Get
	End Property

	Private ReadOnly Property CurrencyId As Int64
		Get
			Return CType(Properties("FinancialDocumentItem_Currency_ID").Value, Int64)
		End Get
	End Property

	Private ReadOnly Property CompanyCurrencyId As Int64
		Get
			Return CType(Properties("FinancialDocumentItem_CC_Currency_ID").Value, Int64)
		End Get
	End Property

	Private ReadOnly Property FinancialAccountCurrencyId As Int64
		Get
			Return CType(Properties("FinancialDocumentItem_FAC_Currency_ID").Value, Int64)
		End Get
	End Property

	''' <summary>
	''' Guarded by the same company-property test as CompanyId. When that test fails it falls back
	''' to today's date for rate lookups.
	''' </summary>
	Private ReadOnly Property DocumentDate As Date
		Get
			If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("FinancialDocument_Company_ID") Then
				Return CType(Me.Parent.Properties("FinancialDocument_Date").Value, Date)
			Else
				Return Date.Today
			End If
		End Get
	End Property

	''' <summary>
	''' Read with ValueAsInt64, unlike the CType reads in the other ID properties. Callers test the
	''' property for IsEmpty before they use this.
	''' </summary>
	Private ReadOnly Property TaxcodeId As Int64
		Get
			Return Me.Properties("FinancialDocumentItem_Taxcode_ID").ValueAsInt64
		End Get
	End Property

	''' <summary>
	''' Shared menu hook. It adds a property-change action for the Verified flag only when the menu
	''' already has a "propertychange" entry.
	''' </summary>
	Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Int64, ByVal boi As BusinessObjectInfo)

		If sharedactions.MenuItem.KeyExists("propertychange") Then
			sharedactions.AddPropertyChangeActions(sharedactions.MenuItem.Item("propertychange"), ItemID, boi, New PropertyChangeActionInfo() {New PropertyChangeActionInfo("FinancialDocumentItem_Verified", PropertyChangeActionInfo.ExpansionMode.None, False)})
		End If


	End Sub

	''' <summary>
	''' Sets up runtime properties and the tax calculator, then sets the side sign. For a new entry
	''' it also seeds currencies and rates from the parent, sets the amount bounds and computes the
	''' first amounts. Finally it links the entry to its parent document.
	''' </summary>
	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()

		Try

			'Need to be added in advance to speed up the UI in the MDDocument
			Me.Properties.Add("Runtime_AmountTax", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
			' The Runtime_* properties must exist before UpdateAmount at the end of the
			' sub-request block, because UpdateAmount writes Runtime_AmountTax.
			Me.Properties.Add("Runtime_AmountTaxBC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
			Me.Properties.Add("Runtime_AmountTaxCC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
			Me.Properties.Add("Runtime_AmountTaxFAC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
			Me.Properties.Add("Runtime_Balance", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)

			' Resolved before UpdateAmount runs, which calls TaxCalculator whenever a tax code is
			' set.
			TaxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)()

			' With sub-requests suppressed, only the parent linking below runs. No sign, currency,
			' rate or amount is derived.
			If Not Me.SuppressSubRequests Then

				' The debit side gets -1 and every other side +1. Example: a debit of 100 on an
				' account whose sign is 1 becomes an Amount of -100 in UpdateAmount.
				If CType(Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value, Int64) = Nortavex.Business.Constants.Finance.Dimensions.AccountingSideDebit.Id Then
					Me.Properties("FinancialDocumentItem_Sign").ManagedValue = -1D
				Else
					Me.Properties("FinancialDocumentItem_Sign").ManagedValue = 1D
				End If

				Dim cc = CurrencyCalculatorFactory.Instance

				' Currency seeding applies only to entries not yet saved, so rates stored on
				' existing entries are not recomputed on open.
				If Me.ID = 0 Then

					If Me.Parent IsNot Nothing Then

						' Inside a cancellation document, new entries carry CancellationSign -1.
						If Me.Parent.Properties.Exists("FinancialDocument_Cancellation") AndAlso CType(Me.Parent.Properties("FinancialDocument_Cancellation").Value, Boolean) Then
							Me.Properties("FinancialDocumentItem_CancellationSign").Value = -1D
						End If

						' Only set when a company is known. With company 0 the CC currency keeps
						' whatever value it already had.
						If Me.CompanyId <> 0 Then

							Me.Properties("FinancialDocumentItem_CC_Currency_ID").Value = cc.GetCompanyCurrency(Me.CompanyId).Id

						End If

						' The entry takes the parent's runtime currency if the parent has one.
						' Otherwise it takes the company currency read just above.
						If Me.Parent.Properties.Exists("Runtime_Currency_ID") Then
							Me.Properties("FinancialDocumentItem_Currency_ID").Value = Me.Parent.Properties("Runtime_Currency_ID").Value
						Else
							Me.Properties("FinancialDocumentItem_Currency_ID").Value = Me.CompanyCurrencyId
						End If

						If Me.Parent.Properties.Exists("Runtime_Input_CurrencyRate") Then
							Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = Me.Parent.Properties("Runtime_Input_CurrencyRate").Value
						End If

						' Skipped without a company, because the company rate lookup needs a
						' company ID.
						If Me.CompanyId <> 0 Then
							Me.CalculateCompanyCurrencyRate()
						End If
					Else

						' Thrown inside the Try, so the empty Catch below ends the remaining setup
						' quietly. The SaveAndNew menu is still added.
						Throw New CurrencyException("Cannot assign exchange rate, if an accounting entry is created not in a context of a financial document")
					End If


					' When the parent supplied no input rate, the rate for the entry currency at
					' the document date is looked up instead.
					If Me.Properties("FinancialDocumentItem_Input_CurrencyRate").IsEmpty Then

						Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = cc.GetExchangeRate(Me.CurrencyId, Me.CompanyId, Me.DocumentDate)
					End If

					' New entries start with account sign 1. Choosing an account replaces it with
					' the sign of that account's type.
					Me.Properties("FinancialDocumentItem_FinancialAccountSign").Value = 1D
				End If

				'If accounting entry is linked to sales / purchase document, set display amount max / min 
				If Me.Parent.Properties.Exists("FinancialDocument_Cancellation") Then

					' A cancellation document allows only non-positive display amounts (max 0).
					' Any other document with that property allows only non-negative ones (min 0).
					If CType(Me.Parent.Properties("FinancialDocument_Cancellation").Value, Boolean) Then
						Me.Properties("FinancialDocumentItem_AmountDisplay").MaxValue = "0"
					Else
						Me.Properties("FinancialDocumentItem_AmountDisplay").MinValue = "0"
					End If

				End If

				' When the entry currency is the company currency, the rate between them is fixed
				' and cannot be edited.
				If Me.CurrencyId = Me.CompanyCurrencyId Then
					Me.Properties("FinancialDocumentItem_Input_CurrencyRate").ReadOnly = True
				End If

				' Computes tax and the signed Amount from the display amount seeded so far.
				Me.UpdateAmount()

			End If

			If TypeOf Me.Parent Is FinancialDocumentBase Then

				Me.m_par = Me.Parent

				' Same test as ID = 0. Only new entries are tied to the parent document ID, given
				' the parent's currency and given the last saved accounting side.
				If Not Me.ID <> 0 Then

					Me.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = Me.Parent.ID

					If Me.Parent.Properties.Exists("Runtime_Currency_ID") Then
						Me.Properties("FinancialDocumentItem_Currency_ID").Value = Me.Parent.Properties("Runtime_Currency_ID").Value
					End If

					If UserSettings.KeyExists(AccountingSideUserSettingsKey) Then

						Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = UserSettings.GetLong(AccountingSideUserSettingsKey)
					End If

				End If

			End If

		Catch

		End Try

		' Added outside the Try, so the menu exists even when setup above fails.
		Me.Menus.Add("SaveAndNew", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")

	End Sub

	Protected Overrides Sub OnFillToolBar()
		MyBase.OnFillToolBar()

		' Gives the toolbar the same save-and-new command that the SaveAndNew menu entry offers.
		Me.AddSaveNewButtonToToolbar()

	End Sub

	''' <summary>
	''' Loads the account balance that excludes this entry, then turns on balance tracking. It also
	''' adjusts which controls are editable for this parent type and for transfer-linked entries.
	''' </summary>
	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()

		Try

			'''''''''''''' Aktualisiere alten Kontosaldo '''''''''''''''''''''''''''''''''''''''''

			Dim FinancialAccountID As Int64 = CType(Me.Properties("FinancialDocumentItem_FinancialAccount_ID").Value, Int64)
			' Without an account no balance is queried, and m_OldBalance keeps its current value.
			If Not FinancialAccountID = 0 Then
				Try

				'Calculate old balance (to be deducted by FinancialDocumentItem_AmountDisplayFAC)
				Me.m_OldBalance =
					GetFinancialAccountBalance(
						CType(Me.Parent.Properties("FinancialDocument_Company_ID").Value, Int64),
						FinancialAccountID,
						Me.Parent.ID,
						CType(Me.Parent.Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Int64),
						CType(Me.ID, String),
						Date.MinValue,
						"FAC"
					)
				Catch ex As Exception
					' If the balance lookup throws, the running balance is shown relative to 0
					' instead of stopping layout.
					Me.m_OldBalance = 0D
				End Try
			End If

			' Must be set before UpdateBalance, which does nothing while the flag is False. From
			' here on, account changes query the balance again.
			m_UpdateBalance = True
			Me.UpdateBalance()

			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

			If Not Me.ReadOnly Then

				'''''''''''RechnTyp''''''''''''''''''''

				If Me.m_par IsNot Nothing Then

					' Compared by GUID. For this one parent object type, currency and input rate
					' stay editable on screen.
					If Me.m_par.BusinessObject.GUID = "e35e0fb9-e48e-459d-8bf9-e26080229e18" Then

						For Each sub_c In Me.Properties("FinancialDocumentItem_Currency_ID").GetControls
							sub_c.Enabled = True
						Next

						For Each sub_c In Me.Properties("FinancialDocumentItem_Input_CurrencyRate").GetControls
							sub_c.Enabled = True
						Next

					End If

				End If

				'''''''''''''''''''''''''''''''''''''''''''''''''''''''''

				If Not Me.Properties("FinancialDocumentItem_FinancialTransfer_ID").IsEmpty Then

					' Entries linked to a financial transfer lock the same four fields that
					' OnBeforeSave refuses to save once changed.
					Me.Properties("FinancialDocumentItem_AmountDisplay").ReadOnly = True
					Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").ReadOnly = True
					Me.Properties("FinancialDocumentItem_Taxcode_ID").ReadOnly = True
					Me.Properties("FinancialDocumentItem_FinancialAccount_ID").ReadOnly = True

				End If
			End If


		Catch

		End Try

	End Sub

	''' <summary>
	''' Handles the Control+N hotkey, which creates a sibling entry and saves this one, and the
	''' button that stores the booking text for the chosen account.
	''' </summary>
	Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
		MyBase.OnControlEvent(sender, e)

		Select Case e.Name
			Case "CheckHotKey"
				Select Case e.StringArgument("Shortcut")
					Case "Control+N"
						' Marked handled even when the entry is read-only, so Control+N is
						' consumed here in every case.
						e.Handled = True
						If Not Me.ReadOnly Then
							If Me.Parent IsNot Nothing AndAlso GetType(FinancialDocumentBase).IsAssignableFrom(Me.Parent.GetType) Then
								Try
									' The new sibling is created in the same parent and copies the
									' document ID and currency. Only then is this entry saved and
									' closed.
									Dim new_accountingentry As BusinessItem = Me.Parent.CreateItem(Me.BusinessObject.GUID, False)
									new_accountingentry.Properties("FinancialDocumentItem_FinancialDocument_ID").ManagedValue = Me.Properties("FinancialDocumentItem_FinancialDocument_ID").Value
									new_accountingentry.Properties("FinancialDocumentItem_Currency_ID").ManagedValue = Me.Properties("FinancialDocumentItem_Currency_ID").Value

									Me.Menus("SaveAndClose").Click()

									' After SaveAndClose, a cleared BusinessObject is taken as a
									' successful close, so the new entry is shown. If this entry
									' is still open, the new one is closed again.
									If Me.BusinessObject Is Nothing Then
										new_accountingentry.Show()
									Else
										new_accountingentry.Close()
									End If

								Catch ex As Exception
									Me.MsgBox(ex.Message, "Prime")
								End Try
							End If

						End If
				End Select
		End Select

		If sender.Name = "btnSaveBookingText" AndAlso e.Name = "Click" Then

			Dim debitId As Int64 = Me.Properties("FinancialDocumentItem_FinancialAccount_ID").ValueAsInt64
			Dim text As String = Me.Properties("FinancialDocumentItem_Text").ValueAsString
			' Both an account and a text are required. Otherwise the user gets the missing-fields
			' message and nothing is stored.
			If debitId = 0 OrElse String.IsNullOrEmpty(text) Then
				Me.MsgBox("MissingFieldInformation", "Prime")
				Return
			End If

			Dim repository = ContainerFactory.GetItem(Of Nortavex.Business.Finance.IFinancialDocumentTextService)()
			' On the debit side the account goes in the first account argument and the call's
			' result is not checked. On any other side it goes in the second argument. Both calls
			' block on .Result.
			If Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Finance.Dimensions.AccountingSideDebit.Id Then
				Dim success As Boolean = repository.SaveTextAsync(text, debitId, 0).Result
				Return
			End If

			' A False result on the credit path is reported as a text combination that already
			' exists.
			If Not repository.SaveTextAsync(text, 0, debitId).Result Then
				Me.ShowInformation("BookingTextCombinationAlreadyInDB", "Prime")
			End If
		End If

	End Sub

	''' <summary>
	''' When the account changes and no tax code is set yet, the account's default tax code is
	''' filled in from the cache. A code the user already chose is kept.
	''' </summary>
	Protected Overrides Sub OnSyncUIState(ByVal reason As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)

		MyBase.OnSyncUIState(reason)

		If reason IsNot Nothing Then

			Select Case reason.Name

				Case "FinancialDocumentItem_FinancialAccount_ID"

					Dim bp_taxcode As BusinessProperty = Me.Properties("FinancialDocumentItem_Taxcode_ID")

					If bp_taxcode.IsEmpty Then

						' Despite the variable name, this is the financial account ID taken from
						' the changed property.
						Dim linkedcreditor As Int64 = CType(reason.Value, Int64)
						Dim defaulttaxcode As Int64 = Portal.Cache.GetItemID(linkedcreditor, "[{FinancialAccount_Default_Taxcode_ID}]")

						' A default of 0 means the account has none, so the tax code stays empty.
						If defaulttaxcode <> 0 Then
							bp_taxcode.Value = defaulttaxcode
						End If
					End If

			End Select
		End If

	End Sub

	''' <summary>
	''' Rounds an entered display amount to the accounting precision of the entry currency, or of
	''' the base currency when no currency is set. Zero skips rounding.
	''' </summary>
	Protected Overrides Sub OnPropertyValidate(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
		MyBase.OnPropertyValidate(sender, NewValue, cancel)

		Select Case sender.Name
			Case "FinancialDocumentItem_AmountDisplay"
				Dim value = CType(NewValue, Decimal)
				If value <> 0 Then
					Dim currencyid As Int64 = Me.CurrencyId
					If currencyid = 0 Then
						currencyid = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
					End If
					Dim roundedvalue = CurrencyCalculatorFactory.Instance.RoundAccountingAmount(value, currencyid)
					' Only a nonzero rounding difference replaces NewValue. Example: in a currency
					' that rounds to two decimals, 12.345 comes back with a nonzero Difference and
					' is swapped for the rounded value.
					If roundedvalue.Difference <> 0 Then
						NewValue = roundedvalue.Value
					End If
				End If
		End Select
	End Sub

	''' <summary>
	''' Propagates each edit through the dependent amounts. Assigning Value to another handled
	''' property re-enters this handler under that property's case, so one edit can run several
	''' cases in turn. Everything is skipped while sub-requests are suppressed.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)

		MyBase.OnPropertyChanged(sender, OldValue)

		If Not Me.SuppressSubRequests Then

			Select Case sender.Name

				Case "FinancialDocumentItem_AmountDisplay"

					' Tax and the signed Amount are refreshed first. Assigning the CC display
					' below then triggers the AmountDisplayCC case, which updates the CC, BC and
					' FAC figures.
					Me.UpdateAmount()

					Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

					'Aktualisiere Kontenwährung-KTO aufgrund Buchungswährung-Buchungsbetrag 
					Me.Properties("FinancialDocumentItem_AmountDisplayCC").Value = Calculator.ChangeUsingRate(CType(sender.Value, Decimal), Me.CurrencyId, Me.CompanyCurrencyId, CType(Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value, Decimal))

				Case "FinancialDocumentItem_AmountDisplayCC"
					' AmountCC comes from the signed Amount. The BC display must be refreshed
					' before the FAC display, because the FAC display may copy it or convert from
					' it.
					Me.UpdateAmountCC()
					Me.UpdateAmountDisplayBC()
					Me.UpdateAmountDisplayFAC()

				Case "FinancialDocumentItem_AmountDisplayBC"
					Me.UpdateAmountBC()
					Me.UpdateAmountDisplayFAC()

				Case "FinancialDocumentItem_AmountDisplayFAC"
					Me.UpdateAmountFAC()


				' The base rate is recalculated first. Then, except under the parent type with the
				' second GUID, the input rate is replaced by the cross rate between entry and
				' company currency at the document date.
				Case "FinancialDocumentItem_Currency_ID"

					Me.CalculateCurrencyRate()
					Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

					If Not Me.m_par Is Nothing AndAlso Me.m_par.BusinessObject.GUID = "cea78745-81f2-4dc7-af41-b307bb5b34bf" Then
					Else
						'update currency rate between entry and company currency
						If Me.CurrencyId <> 0 AndAlso Me.CompanyCurrencyId <> 0 Then
							Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = Calculator.GetCrossRate(Me.CurrencyId, Me.CompanyCurrencyId, Me.CompanyId, Me.DocumentDate)
						End If
					End If

					' The input rate is editable only when the two currencies differ and the
					' parent is of the type with the first GUID.
					If Me.CurrencyId = Me.CompanyCurrencyId Then
						Me.Properties("FinancialDocumentItem_Input_CurrencyRate").ReadOnly = True
					Else

						If Not Me.m_par Is Nothing AndAlso Me.m_par.BusinessObject.GUID = "e35e0fb9-e48e-459d-8bf9-e26080229e18" Then
							Me.Properties("FinancialDocumentItem_Input_CurrencyRate").ReadOnly = False
						Else
							Me.Properties("FinancialDocumentItem_Input_CurrencyRate").ReadOnly = True
						End If

					End If

				Case "FinancialDocumentItem_Input_CurrencyRate"

					' All three rates are recalculated in this order, because the FAC rate may
					' copy CurrencyRate or CC_CurrencyRate.
					Me.CalculateCurrencyRate()
					Me.CalculateCompanyCurrencyRate()
					Me.CalculateFinancialCurrencyRate()

					Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

					'Aktualisiere Kontenwährung-KTO aufgrund Buchungswährung-Buchungsbetrag 
					Me.Properties("FinancialDocumentItem_AmountDisplayCC").Value = Calculator.ChangeUsingRate(CType(Me.Properties("FinancialDocumentItem_AmountDisplay").Value, Decimal), Me.CurrencyId, Calculator.GetCompanyCurrency(Me.CompanyId).Id, CType(sender.Value, Decimal))

					' Tax is converted in the order CC, BC, FAC, because UpdateAmountTaxBC reads
					' the CC tax and UpdateAmountTaxFAC may read the BC tax.
					If Not Me.Properties("FinancialDocumentItem_Taxcode_ID").IsEmpty Then
						Me.UpdateAmountTaxCC()

						Me.UpdateAmountTaxBC()

						Me.UpdateAmountTaxFAC()
					End If

				Case "FinancialDocumentItem_FAC_CurrencyRate"
					Me.UpdateAmountDisplayFAC()

				Case "FinancialDocumentItem_CurrencyRate"
					Me.UpdateAmountDisplayBC()

				Case "FinancialDocumentItem_CC_CurrencyRate"
					Me.UpdateAmountTaxBC()

				' A new tax code changes the signed Amount, so each booking amount derived from it
				' is recomputed.
				Case "FinancialDocumentItem_Taxcode_ID"
					Me.UpdateAmount()
					Me.UpdateAmountCC()
					Me.UpdateAmountBC()
					Me.UpdateAmountFAC()

				' UpdateAmount writes Runtime_AmountTax, so every tax recalculation arrives here
				' and refreshes the CC, BC and FAC tax figures.
				Case "Runtime_AmountTax"
					Me.UpdateAmountTaxCC()
					Me.UpdateAmountTaxBC()
					Me.UpdateAmountTaxFAC()

				Case "FinancialDocumentItem_FAC_Currency_ID"

					Me.CalculateFinancialCurrencyRate()
					Me.UpdateAmountDisplayFAC()

				Case "FinancialDocumentItem_FinancialAccount_ID"

					'Finanzkonto ID
					Dim fin_account_id As Int64

					' Clearing the account resets the account sign to 1 and the old balance to 0.
					If sender.IsEmpty Then
						'Setze fin. Vorzeichen
						Me.Properties("FinancialDocumentItem_FinancialAccountSign").ManagedValue = 1D

						Me.m_OldBalance = 0D

					Else
						'''''''''''''''''''''''''FinancialAccountSign---
						fin_account_id = CType(sender.Value, Int64)

						' The account sign is the CustomMoney01 value of the account's type
						' dimension, read through the cache.
						Dim account_typ_id As Int64 = Portal.Cache.GetItemID(fin_account_id, "[{FinancialAccount_Type_Dimension_ID}]")
						Dim account_sign As Decimal = Portal.Cache.GetItemDecimal(account_typ_id, "[{Dimension_CustomMoney01}]")

						'Setzen des Finanzkontenzeichens in die Buchung
						Me.Properties("FinancialDocumentItem_FinancialAccountSign").ManagedValue = account_sign
						'''''''''''''''''''''''''---------------------
						Dim fin_account_currency_id = Portal.Cache.GetItemID(fin_account_id, "[{FinancialAccount_Currency_ID}]")
						'Fremdwährung setzen

						Me.Properties("FinancialDocumentItem_FAC_Currency_ID").ManagedValue = fin_account_currency_id

						'Calculate old balance (to be deducted by FinancialDocumentItem_AmountDisplayFAC)
						If Me.m_UpdateBalance Then
							' Queried only after OnLayout has enabled balance tracking. A missing
							' parent, a parent without a company or a failed query leaves the old
							' balance at 0.
							Try

								If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("FinancialDocument_Company_ID") Then
									Me.m_OldBalance = GetFinancialAccountBalance(
										CType(Me.Parent.Properties("FinancialDocument_Company_ID").Value, Int64),
										CType(Me.Properties("FinancialDocumentItem_FinancialAccount_ID").Value, Int64),
										Me.Parent.ID,
										CType(Me.Parent.Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Int64),
										CType(Me.ID, String),
										Date.MinValue,
										"FAC"
									)
								Else
									Me.m_OldBalance = 0D
								End If
							Catch ex As Exception

								Me.m_OldBalance = 0D
							End Try
						End If

					End If
					' With the new account sign and FAC currency in place, all booking amounts and
					' the balance are recomputed.
					Me.UpdateAmount()
					Me.UpdateAmountCC()
					Me.UpdateAmountBC()
					Me.UpdateAmountFAC()
					Me.UpdateBalance()

					' Only when the document ID is a plain ID rather than a ResolveID. Then, for
					' documents of the type with the first GUID, the entry currency follows the
					' new account's currency.
					If TypeOf Me.Properties("FinancialDocumentItem_FinancialDocument_ID").Value IsNot ResolveID Then

						If Portal.GetItemBOID(CType(Me.Properties("FinancialDocumentItem_FinancialDocument_ID").Value, Int64)) = Portal.GetItemIDbyGUID("e35e0fb9-e48e-459d-8bf9-e26080229e18") Then
							Me.Properties("FinancialDocumentItem_Currency_ID").Value = Portal.Cache.GetItemID(CType(sender.Value, Int64), "[{FinancialAccount_Currency_ID}]")
						End If

					End If


					' The booking text is filled only while the entry is visible.
					If Me.Visible Then
						MyBase.FillBookingText(False)
					End If

				Case "FinancialDocumentItem_AmountFAC"
					Me.UpdateBalance()

				' Matched against an ID looked up by GUID, unlike the constant used in OnCreate.
				' That ID gives sign -1, anything else +1.
				Case "FinancialDocumentItem_AccountingSide_Dimension_ID"

					If CType(Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value, Int64) = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0") Then
						Me.Properties("FinancialDocumentItem_Sign").ManagedValue = -1D
					Else
						Me.Properties("FinancialDocumentItem_Sign").ManagedValue = 1D
					End If

					Me.UpdateAmount()
					' Changing the side only negates the existing BC, CC and FAC amounts instead
					' of converting them again. Example: an AmountCC of 50 becomes -50.
					Me.Properties("FinancialDocumentItem_AmountBC").Value = CDec(Me.Properties("FinancialDocumentItem_AmountBC").Value) * (-1)
					Me.Properties("FinancialDocumentItem_AmountCC").Value = CDec(Me.Properties("FinancialDocumentItem_AmountCC").Value) * (-1)
					Me.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(Me.Properties("FinancialDocumentItem_AmountFAC").Value) * (-1)

			End Select

		End If

	End Sub

	''' <summary>
	''' Recalculates all three rates in the order that CalculateFinancialCurrencyRate relies on.
	''' </summary>
	Public Sub UpdateCurrencyRates()
		Me.CalculateCurrencyRate()
		Me.CalculateCompanyCurrencyRate()
		Me.CalculateFinancialCurrencyRate()
	End Sub

	''' <summary>
	''' Rate of the entry currency to the base currency. If the company currency is the base, the
	''' input rate (entry to company) already is that rate. If the entry currency is the base, the
	''' rate is 1. Otherwise it is looked up for the document date.
	''' </summary>
	Private Sub CalculateCurrencyRate()
		Dim cc = CurrencyCalculatorFactory.Instance

		If Me.CompanyCurrencyId = cc.BaseCurrency.Id Then
			Me.Properties("FinancialDocumentItem_CurrencyRate").Value = Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value
		ElseIf Me.CurrencyId = cc.BaseCurrency.Id Then
			Me.Properties("FinancialDocumentItem_CurrencyRate").Value = 1
		Else
			Me.Properties("FinancialDocumentItem_CurrencyRate").Value = cc.GetExchangeRate(Me.CurrencyId, Me.CompanyId, Me.DocumentDate)
		End If

	End Sub

	Private Sub CalculateCompanyCurrencyRate()
		Dim cc = CurrencyCalculatorFactory.Instance
		' The company currency needs no lookup when it is the base currency, so the rate is 1.
		If Me.CompanyCurrencyId = cc.BaseCurrency.Id Then
			Me.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = 1
		Else
			Me.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = cc.GetExchangeRate(Me.CompanyCurrencyId, Me.CompanyId, Me.DocumentDate)
		End If
	End Sub

	''' <summary>
	''' Must run after the other two rate helpers. The FAC rate copies CurrencyRate or
	''' CC_CurrencyRate when the account currency matches the entry or company currency.
	''' </summary>
	Private Sub CalculateFinancialCurrencyRate()
		Dim cc = CurrencyCalculatorFactory.Instance
		' No account currency yet, so the FAC rate keeps its value.
		If Me.FinancialAccountCurrencyId = 0 Then
			Return
		End If
		If Me.FinancialAccountCurrencyId = cc.BaseCurrency.Id Then

			Me.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = 1
		ElseIf Me.FinancialAccountCurrencyId = Me.CurrencyId Then

			Me.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = Me.Properties("FinancialDocumentItem_CurrencyRate").Value
		ElseIf Me.FinancialAccountCurrencyId = Me.CompanyCurrencyId Then

			Me.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = Me.Properties("FinancialDocumentItem_CC_CurrencyRate").Value
		Else
			Me.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = cc.GetExchangeRate(Me.FinancialAccountCurrencyId, Me.CompanyId, Me.DocumentDate)
		End If

	End Sub

	''' <summary>
	''' Extends the account lookup filter. Accounts are offered only if item security is off for
	''' them or they are linked to the document's company. For two parent types, accounts excluded
	''' from manual entries are hidden as well.
	''' </summary>
	Protected Overrides Sub SetUserValidationRulesSQL()

		MyBase.SetUserValidationRulesSQL()

		If Me.Parent IsNot Nothing Then

			With Me.Properties("FinancialDocumentItem_FinancialAccount_ID")

				If Me.Parent.Properties.Exists("FinancialDocument_Company_ID") Then

					Dim CompanyId As Int64 = CType(Me.Parent.Properties("FinancialDocument_Company_ID").Value, Int64)

					' " AND " is inserted only when a rule already exists, so the first clause
					' never starts with a dangling operator.
					If Not String.IsNullOrEmpty(.UserValidationRuleSQL) Then
						.UserValidationRuleSQL &= " AND "
					End If

					.UserValidationRuleSQL &=
						" (FinancialAccount_ItemSecurityActive = 0 " &
						"  OR FinancialAccount_ID IN " &
						" (SELECT ItemSecuritySetting_Item_ID " &
						" FROM terpItemsSecuritySettings " &
						"  WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID " &
						"AND ItemSecuritySetting_Related_Item_ID = " & CompanyId & " ))"

				End If

				If Me.Parent.BusinessObject.GUID = "b7d22a49-9eea-4704-ab6a-176d9a4a5865" OrElse
				   Me.Parent.BusinessObject.GUID = "cea78745-81f2-4dc7-af41-b307bb5b34bf" Then


					If Not String.IsNullOrEmpty(.UserValidationRuleSQL) Then
						.UserValidationRuleSQL &= " AND "
					End If

					.UserValidationRuleSQL &=
						"(FinancialAccount_NotForManualEntries = 0)"


				End If

			End With

		End If

	End Sub


	''' <summary>
	''' Runtime_AmountTax is computed from the unsigned display amount. Amount applies the account
	''' and side signs and, for inclusive codes, removes the tax.
	''' </summary>
	Private Sub UpdateAmount()

		Dim fin_amount As Decimal = CType(Me.Properties("FinancialDocumentItem_AmountDisplay").Value, Decimal)
		If Me.Properties("FinancialDocumentItem_Taxcode_ID").IsEmpty Then
			Me.Properties("Runtime_AmountTax").Value = 0
		ElseIf TaxCalculator.IsInclusive(Me.TaxcodeId) Then
			Me.Properties("Runtime_AmountTax").Value = TaxCalculator.GetTaxGross(Me.TaxcodeId, fin_amount)
		Else
			Me.Properties("Runtime_AmountTax").Value = TaxCalculator.GetTaxNet(Me.TaxcodeId, fin_amount)
		End If

		fin_amount *= CType(Properties("FinancialDocumentItem_FinancialAccountSign").Value, Decimal)
		fin_amount *= CType(Properties("FinancialDocumentItem_Sign").Value, Decimal)

		' Example: display 119 with account sign 1 and debit sign -1 gives fin_amount -119. For an
		' inclusive code the GetTaxGross value for -119 is subtracted, so if it is -19, Amount is
		' -100. A net or missing code keeps -119.
		If Me.Properties("FinancialDocumentItem_Taxcode_ID").IsEmpty OrElse Not TaxCalculator.IsInclusive(Me.TaxcodeId) Then
			Me.Properties("FinancialDocumentItem_Amount").ManagedValue = fin_amount
		Else
			Me.Properties("FinancialDocumentItem_Amount").ManagedValue = fin_amount - TaxCalculator.GetTaxGross(Me.TaxcodeId, fin_amount)
		End If
	End Sub

	''' <summary>
	''' Converts the signed Amount to company currency with the input rate. The company currency
	''' comes from GetCompanyCurrency here, not from the CC currency property.
	''' </summary>
	Private Sub UpdateAmountCC()
		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
		Me.Properties("FinancialDocumentItem_AmountCC").Value = Calculator.ChangeUsingRate(CType(Me.Properties("FinancialDocumentItem_Amount").Value, Decimal), Me.CurrencyId, Calculator.GetCompanyCurrency(Me.CompanyId).Id, CType(Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value, Decimal))
	End Sub

	''' <summary>
	''' The BC display is copied from the CC display when the company currency is the base, and from
	''' the entry display when the entry currency is the base. Otherwise it is converted with
	''' CurrencyRate.
	''' </summary>
	Private Sub UpdateAmountDisplayBC()
		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

		'Fill BookingDisplay value depending on Currency
		If Me.CompanyCurrencyId = Calculator.BaseCurrency.Id Then
			Me.Properties("FinancialDocumentItem_AmountDisplayBC").Value = CType(Me.Properties("FinancialDocumentItem_AmountDisplayCC").Value, Decimal)
		ElseIf Me.CurrencyId = Calculator.BaseCurrency.Id Then
			Me.Properties("FinancialDocumentItem_AmountDisplayBC").Value = Me.Properties("FinancialDocumentItem_AmountDisplay").Value
		Else
			Me.Properties("FinancialDocumentItem_AmountDisplayBC").Value = Calculator.ChangeUsingRate(CType(Me.Properties("FinancialDocumentItem_AmountDisplay").Value, Decimal), Me.CurrencyId, Calculator.BaseCurrency.Id, CType(Me.Properties("FinancialDocumentItem_CurrencyRate").Value, Decimal))
		End If
	End Sub


	''' <summary>
	''' Signed counterpart of the BC display, converted from Amount with CurrencyRate. It inherits
	''' Amount's signs and tax removal.
	''' </summary>
	Private Sub UpdateAmountBC()
		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
		Me.Properties("FinancialDocumentItem_AmountBC").Value = Calculator.ChangeUsingRate(CType(Me.Properties("FinancialDocumentItem_Amount").Value, Decimal), Me.CurrencyId, CurrencyCalculatorFactory.Instance.BaseCurrency.Id, CType(Me.Properties("FinancialDocumentItem_CurrencyRate").Value, Decimal))
	End Sub

	''' <summary>
	''' The checks run in the order company, entry, base currency. The first match copies that
	''' display amount. Any other account currency is converted from the BC display at the document
	''' date. The result is set through ManagedValue.
	''' </summary>
	Private Sub UpdateAmountDisplayFAC()

		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

		If Me.FinancialAccountCurrencyId = Me.CompanyCurrencyId Then

			Me.Properties("FinancialDocumentItem_AmountDisplayFAC").ManagedValue = CDec(Me.Properties("FinancialDocumentItem_AmountDisplayCC").Value)

		ElseIf Me.FinancialAccountCurrencyId = Me.CurrencyId Then

			Me.Properties("FinancialDocumentItem_AmountDisplayFAC").ManagedValue = CDec(Me.Properties("FinancialDocumentItem_AmountDisplay").Value)

		ElseIf Me.FinancialAccountCurrencyId = Calculator.BaseCurrency.Id Then
			Me.Properties("FinancialDocumentItem_AmountDisplayFAC").ManagedValue = CDec(Me.Properties("FinancialDocumentItem_AmountDisplayBC").Value)
		Else
			Me.Properties("FinancialDocumentItem_AmountDisplayFAC").ManagedValue =
				Calculator.Change(
					CType(Me.Properties("FinancialDocumentItem_AmountDisplayBC").Value, Decimal),
					Calculator.BaseCurrency.Id,
					FinancialAccountCurrencyId,
					Me.CompanyId,
					Me.DocumentDate
				)
		End If

	End Sub

	Private Sub UpdateAmountFAC()

		' Matching currencies reuse Amount or AmountCC, which are already signed. Only the last
		' case signs the FAC display itself and removes inclusive tax the same way UpdateAmount
		' does.
		If Me.CurrencyId = Me.FinancialAccountCurrencyId Then
			Me.Properties("FinancialDocumentItem_AmountFAC").Value = Me.Properties("FinancialDocumentItem_Amount").Value

		ElseIf Me.CompanyCurrencyId = Me.FinancialAccountCurrencyId Then
			Me.Properties("FinancialDocumentItem_AmountFAC").Value = Me.Properties("FinancialDocumentItem_AmountCC").Value

		Else

			'Amount Display Right
			Dim fin_amount As Decimal = CType(Me.Properties("FinancialDocumentItem_AmountDisplayFAC").Value, Decimal)
			fin_amount *= CType(Properties("FinancialDocumentItem_FinancialAccountSign").Value, Decimal)
			fin_amount *= CType(Properties("FinancialDocumentItem_Sign").Value, Decimal)

			If Me.Properties("FinancialDocumentItem_Taxcode_ID").IsEmpty OrElse Not TaxCalculator.IsInclusive(Me.TaxcodeId) Then
				Me.Properties("FinancialDocumentItem_AmountFAC").Value = fin_amount
			Else
				Me.Properties("FinancialDocumentItem_AmountFAC").Value = fin_amount - TaxCalculator.GetTaxGross(Me.TaxcodeId, fin_amount)
			End If
		End If

	End Sub

	''' <summary>
	''' The running balance is m_OldBalance plus this entry's AmountFAC. It is 0 without an account,
	''' and nothing changes before OnLayout.
	''' </summary>
	Private Sub UpdateBalance()

		If Me.m_UpdateBalance Then

			If Me.Properties("FinancialDocumentItem_FinancialAccount_ID").IsEmpty Then
				Me.Properties("Runtime_Balance").ManagedValue = 0
			Else
				Me.Properties("Runtime_Balance").ManagedValue = Me.m_OldBalance + CType(Me.Properties("FinancialDocumentItem_AmountFAC").Value, Decimal)
			End If
		End If

	End Sub

	''' <summary>
	''' Needs a current Runtime_AmountTaxCC, so it runs after UpdateAmountTaxCC. The else branch
	''' converts CC tax to base with CC_CurrencyRate.
	''' </summary>
	Private Sub UpdateAmountTaxBC()
		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

		If Me.CurrencyId = Calculator.BaseCurrency.Id Then
			Me.Properties("Runtime_AmountTaxBC").Value = Me.Properties("Runtime_AmountTax").Value

		ElseIf Me.CompanyCurrencyId = Calculator.BaseCurrency.Id Then
			Me.Properties("Runtime_AmountTaxBC").Value = Me.Properties("Runtime_AmountTaxCC").Value

		Else
			Me.Properties("Runtime_AmountTaxBC").Value = Calculator.ChangeUsingRate(CType(Me.Properties("Runtime_AmountTaxCC").Value, Decimal), Calculator.GetCompanyCurrency(Me.CompanyId).Id, Calculator.BaseCurrency.Id, CType(Me.Properties("FinancialDocumentItem_CC_CurrencyRate").Value, Decimal))
		End If

	End Sub


	''' <summary>
	''' Converts the entry-currency tax with the input rate, the same way the CC display amount is
	''' derived.
	''' </summary>
	Private Sub UpdateAmountTaxCC()

		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
		Me.Properties("Runtime_AmountTaxCC").Value = Calculator.ChangeUsingRate(CType(Me.Properties("Runtime_AmountTax").Value, Decimal), Me.CurrencyId, Me.CompanyCurrencyId, CType(Me.Properties("FinancialDocumentItem_Input_CurrencyRate").Value, Decimal))
	End Sub

	''' <summary>
	''' Matches the account currency against entry, company and base currency in that order. Only an
	''' unrelated currency is converted from the BC tax at the document date.
	''' </summary>
	Private Sub UpdateAmountTaxFAC()
		Dim Calculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

		If Me.FinancialAccountCurrencyId = Me.CurrencyId Then
			Me.Properties("Runtime_AmountTaxFAC").Value = CDec(Me.Properties("Runtime_AmountTax").Value)
		ElseIf Me.FinancialAccountCurrencyId = Me.CompanyCurrencyId Then
			Me.Properties("Runtime_AmountTaxFAC").Value = CDec(Me.Properties("Runtime_AmountTaxCC").Value)
		ElseIf Me.FinancialAccountCurrencyId = Calculator.BaseCurrency.Id Then
			Me.Properties("Runtime_AmountTaxFAC").Value = CDec(Me.Properties("Runtime_AmountTaxBC").Value)
		Else
			Me.Properties("Runtime_AmountTaxFAC").ManagedValue =
				Calculator.Change(
					CType(Me.Properties("Runtime_AmountTaxBC").Value, Decimal),
					Calculator.BaseCurrency.Id,
					FinancialAccountCurrencyId,
					Me.CompanyId,
					Me.DocumentDate
				)
		End If
	End Sub

	''' <summary>
	''' Entries linked to a financial transfer may not change amount, side, tax code or account, and
	''' any such change aborts the save. After that the invariant validator runs; its failure is
	''' logged and rethrown unchanged.
	''' </summary>
	Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)

		MyBase.OnBeforeSave(Cancel)
		If Not Me.Properties("FinancialDocumentItem_FinancialTransfer_ID").IsEmpty Then
			If Me.Properties("FinancialDocumentItem_AmountDisplay").HasChanged OrElse
				Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").HasChanged OrElse
				Me.Properties("FinancialDocumentItem_Taxcode_ID").HasChanged OrElse
				Me.Properties("FinancialDocumentItem_FinancialAccount_ID").HasChanged Then
				Throw New Exception("Operation cancelled")
			End If
		End If
		If Not Cancel Then
			Try
				AccountingEntryValidator.AssertAccountingEntryIsValid(Me, If(Me.InvariantValidationSettings, AccountingEntryValidator.ValidationSettings.TaxValidation()))
			Catch ex As Exception
				Trace.Error1(ex, "Invariant validation failed")
				Throw
			End Try
		End If

	End Sub



	Public Shared Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As Infos.BusinessObjectInfo, ByVal DeleteInfo As OblaTec.BW2Browser.DeleteInfo)

		' Checked unless unchecked deletion is requested without a hard delete. A row is found
		' only when the entry's document has no source document.
		If Not DeleteInfo.IsDeletingUnchecked OrElse DeleteInfo.HardDelete Then

			Dim OriginalAccountingEntries = DeleteInfo.Portal.GetTableNoCacheUpdate("SELECT FinancialDocumentItem_FinancialTransfer_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_ID = " & ItemID & " AND NOT EXISTS (SELECT 1 FROM terpFinancialDocuments WHERE FinancialDocument_ID = FinancialDocumentItem_FinancialDocument_ID AND FinancialDocument_Source_FinancialDocument_ID IS NOT NULL)")

			If OriginalAccountingEntries.RowCount > 0 Then
				Dim transferID As Int64 = CLng(OriginalAccountingEntries.GetValue(0, 0))
				' A nonzero transfer ID blocks the delete with a cancel exception. An empty result
				' or a zero ID lets deletion go on.
				If transferID <> 0 Then
					Throw New BW2CancelledException("AccountingEntriesInVATAccounting")
				End If
			End If

		End If

		' The base class's delete handling runs for every delete not blocked above.
		ReflectionInfo.InvokeBaseClass()

	End Sub


	''' <summary>
	''' Queues the company checks, saves the entry, remembers the side, then replaces this entry's
	''' generated VAT entries inside the same DB script.
	''' </summary>
	Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, propertyResolver As Hashtable)

		' The checks are queued only when the cache holds more than one ID under this GUID, and
		' only for new entries or changed fields.
		If Portal.Cache.GetCachedIDs("73282322-ad0b-4ad0-a08c-4af49deee133").Count() > 1 Then

			If Me.ID = 0 OrElse Me.Properties("FinancialDocumentItem_FinancialAccount_ID").HasChanged Then
				Dim financialAccountId As Int64 = CType(Me.Properties("FinancialDocumentItem_FinancialAccount_ID").Value, Int64)
				If financialAccountId <> 0 Then
					' The mark labels the check. CheckType.Empty fails the script if the query
					' returns a row, which happens only when the account has item security on and
					' no link to this company. The mark is cleared afterwards.
					dbs.AddMark("SalesPurchaseDocumentItemFinancialAccountSecurity")
					Dim qry_company_check As String = "SELECT FinancialAccount_ID FROM terpFinancialAccounts WHERE FinancialAccount_ID = " & financialAccountId & " AND FinancialAccount_ItemSecurityActive = 1 AND NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = " & Me.CompanyId & ")"
					dbs.AddCheck(CheckType.Empty, qry_company_check)
					dbs.AddMark("")
				End If
			End If

			If CType(Me.Properties("FinancialDocumentItem_Taxcode_ID").Value, Int64) <> 0 Then
				If Me.ID = 0 OrElse Me.Properties("FinancialDocumentItem_Taxcode_ID").HasChanged Then
					dbs.AddMark("SalesPurchaseDocumentItemTaxCodeSecurity")
					' Same pattern for the tax code: it fails when the code's company filter is
					' active and no security link to this company exists.
					Dim qry_company_check As String = "SELECT Taxcode_ID FROM terpTaxcodes WHERE Taxcode_ID = " & CType(Me.Properties("FinancialDocumentItem_Taxcode_ID").Value, Int64) & " AND Taxcode_CompanyRelationFilterActive = 1 AND NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_Related_Item_ID = " & Me.CompanyId & ")"
					dbs.AddCheck(CheckType.Empty, qry_company_check)
					dbs.AddMark("")
				End If
			End If


			If CType(Me.Properties("FinancialDocumentItem_CostUnit_ID").Value, Int64) <> 0 Then
				If Me.ID = 0 OrElse Me.Properties("FinancialDocumentItem_CostUnit_ID").HasChanged Then
					dbs.AddMark("SalesPurchaseDocumentItemCostUnitCompany")
					' Fails when the cost unit belongs to a different company than the document's.
					Dim qry_company_check As String = "SELECT CostUnit_ID FROM terpCostUnits WHERE CostUnit_ID = " & CType(Me.Properties("FinancialDocumentItem_CostUnit_ID").Value, Int64) & " AND CostUnit_Company_ID <> " & Me.CompanyId
					dbs.AddCheck(CheckType.Empty, qry_company_check)
					dbs.AddMark("")
				End If
			End If
		End If

		' The base save runs after the checks are queued, so they belong to the same script.
		MyBase.OnSaveInternal(dbs, propertyResolver)

		' Stored on every save, so the next new entry in OnCreate starts on this side.
		UserSettings.SetValue(AccountingSideUserSettingsKey, CLng(Me.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value))

		' Entries already saved may have VAT entries from an earlier save. Both kinds are deleted
		' unchecked so they can be rebuilt below from current values.
		If Me.ID <> 0 Then
			Dim VatMbo = Nortavex.Business.Constants.Finance.Objects.AccountingEntryVat.Id
			Dim NonReclaimableVatMbo = Nortavex.Business.Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Id
			Dim VatItems = Portal.GetTable("SELECT FinancialDocumentItem_ID, FinancialDocumentItem_BOID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_BOID IN (" & VatMbo & ", " & NonReclaimableVatMbo & ") AND FinancialDocumentItem_Related_FinancialDocumentItem_ID=" & Me.ID)
			For i = 0 To VatItems.RowCount - 1

				dbs.AddDeleteItemUnchecked(CLng(VatItems.GetValue(i, "FinancialDocumentItem_ID")), CLng(VatItems.GetValue(i, "FinancialDocumentItem_BOID")))
			Next
		End If

		' The 10000 probe means a code yielding zero tax creates no VAT entries, although earlier
		' ones were still deleted above.
		If (Not Me.Properties("FinancialDocumentItem_Taxcode_ID").IsEmpty AndAlso TaxCalculator.GetTaxGross(Me.TaxcodeId, 10000D) <> 0D) Then

			' These fields are copied unchanged from this entry to each generated VAT entry.
			Dim mbo_properties As String() = New String() {
				"FinancialDocumentItem_FinancialDocument_ID",
				"FinancialDocumentItem_Text",
				"FinancialDocumentItem_Currency_ID",
				"FinancialDocumentItem_CurrencyRate",
				"FinancialDocumentItem_Taxcode_ID",
				"FinancialDocumentItem_CostUnit_ID",
				"FinancialDocumentItem_BusinessUnit_Dimension_ID",
				"FinancialDocumentItem_ProfitCenter_Dimension_ID",
				"FinancialDocumentItem_Project_ID",
				"FinancialDocumentItem_Personnel_ID",
				"FinancialDocumentItem_Priority_Dimension_ID",
				"FinancialDocumentItem_Flag_Dimension_ID",
				"FinancialDocumentItem_Remarks",
				"FinancialDocumentItem_AccountingSide_Dimension_ID",
				"FinancialDocumentItem_Sign",
				"FinancialDocumentItem_CancellationSign",
				"FinancialDocumentItem_CC_Currency_ID",
				"FinancialDocumentItem_CC_CurrencyRate",
				"FinancialDocumentItem_Input_CurrencyRate"}
			Dim mbo As BusinessItem = Me.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntryVat.Guid)

			For i = 0 To mbo_properties.GetUpperBound(0) Step 1
				mbo.Properties(mbo_properties(i)).Value = Me.Properties(mbo_properties(i)).Value
			Next

			' The VAT entry posts to the tax code's account with that account's own sign.
			Dim financialAccountID As Int64 = TaxCalculator.GetTaxAccountID(Me.TaxcodeId)

			mbo.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = financialAccountID

			mbo.Properties("FinancialDocumentItem_FinancialAccountSign").Value = Me.GetFinancialAccountSign(financialAccountID)

			Dim BCurrencyID As Int64 = CType(mbo.Properties("FinancialDocumentItem_Currency_ID").Value, Int64)
			Dim FinancialAccountCurrencyId As Int64 = Portal.Cache.GetItemID(financialAccountID, "[{FinancialAccount_Currency_ID}]")
			Dim CompanyCurrencyId As Int64 = CType(mbo.Properties("FinancialDocumentItem_CC_Currency_ID").Value, Int64)
			' Only the reclaimable quota goes to the VAT entry, rounded to 2 decimals. Example:
			' tax 19 with quota 0.5 gives 9.50.
			Dim quota = TaxCalculator.GetQuota(Me.TaxcodeId)
			Dim taxAmountDisplay = Math.Round(CType(Me.Properties("Runtime_AmountTax").Value, Decimal) * quota, 2)
			Dim taxAmountDisplayBC = Math.Round(CType(Me.Properties("Runtime_AmountTaxBC").Value, Decimal) * quota, 2)
			Dim taxAmountDisplayCC = Math.Round(CType(Me.Properties("Runtime_AmountTaxCC").Value, Decimal) * quota, 2)
			Dim taxAmountDisplayFAC = Math.Round(CType(Me.Properties("Runtime_AmountTaxFAC").Value, Decimal) * quota, 2)

			mbo.Properties("FinancialDocumentItem_AmountDisplay").Value = taxAmountDisplay
			mbo.Properties("FinancialDocumentItem_AmountDisplayBC").Value = taxAmountDisplayBC

			' The VAT account sign times this entry's side sign. Example: account sign 1 and debit
			' -1 give -1, so 9.50 is booked as -9.50.
			Dim mboSign = CType(mbo.Properties("FinancialDocumentItem_FinancialAccountSign").Value, Decimal) * CType(Me.Properties("FinancialDocumentItem_Sign").Value, Decimal)
			mbo.Properties("FinancialDocumentItem_Amount").Value = taxAmountDisplay * mboSign
			mbo.Properties("FinancialDocumentItem_AmountBC").Value = taxAmountDisplayBC * mboSign

			Dim cc = CurrencyCalculatorFactory.Instance

			' CC amounts are reused from the entry-currency or BC amounts when the currencies
			' coincide. Otherwise the quota-scaled CC tax is used.
			If CompanyCurrencyId = BCurrencyID Then
				mbo.Properties("FinancialDocumentItem_AmountDisplayCC").Value = mbo.Properties("FinancialDocumentItem_AmountDisplay").Value
				mbo.Properties("FinancialDocumentItem_AmountCC").Value = mbo.Properties("FinancialDocumentItem_Amount").Value
			ElseIf CompanyCurrencyId = cc.BaseCurrency.Id Then
				mbo.Properties("FinancialDocumentItem_AmountDisplayCC").Value = mbo.Properties("FinancialDocumentItem_AmountDisplayBC").Value
				mbo.Properties("FinancialDocumentItem_AmountCC").Value = mbo.Properties("FinancialDocumentItem_AmountBC").Value
			Else
				mbo.Properties("FinancialDocumentItem_AmountDisplayCC").Value = taxAmountDisplayCC
				mbo.Properties("FinancialDocumentItem_AmountCC").Value = taxAmountDisplayCC * mboSign
			End If

			mbo.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = FinancialAccountCurrencyId

			' FAC figures come from the matching currency where possible. When the VAT account
			' shares this entry's FAC currency, its FAC rate and FAC tax are reused. Otherwise the
			' rate is looked up and the BC tax converted.
			If FinancialAccountCurrencyId = BCurrencyID Then
				mbo.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = CDec(mbo.Properties("FinancialDocumentItem_CurrencyRate").Value)
				mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = mbo.Properties("FinancialDocumentItem_AmountDisplay").Value
				mbo.Properties("FinancialDocumentItem_AmountFAC").Value = mbo.Properties("FinancialDocumentItem_Amount").Value
			ElseIf FinancialAccountCurrencyId = cc.BaseCurrency.Id Then
				mbo.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = 1
				mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = mbo.Properties("FinancialDocumentItem_AmountDisplayBC").Value
				mbo.Properties("FinancialDocumentItem_AmountFAC").Value = mbo.Properties("FinancialDocumentItem_AmountBC").Value
			ElseIf FinancialAccountCurrencyId = CompanyCurrencyId Then
				mbo.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = CDec(mbo.Properties("FinancialDocumentItem_CC_CurrencyRate").Value)
				mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = mbo.Properties("FinancialDocumentItem_AmountDisplayCC").Value
				mbo.Properties("FinancialDocumentItem_AmountFAC").Value = mbo.Properties("FinancialDocumentItem_AmountCC").Value
			ElseIf FinancialAccountCurrencyId = CType(Me.Properties("FinancialDocumentItem_FAC_Currency_ID").Value, Int64) Then
				mbo.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = Me.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value
				mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = taxAmountDisplayFAC
				mbo.Properties("FinancialDocumentItem_AmountFAC").Value = taxAmountDisplayFAC * mboSign
			Else
				mbo.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = cc.GetExchangeRate(FinancialAccountCurrencyId, Me.CompanyId, Me.DocumentDate)
				mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = cc.ChangeUsingRate(taxAmountDisplayBC, cc.BaseCurrency.Id, FinancialAccountCurrencyId, CDec(mbo.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value))
				mbo.Properties("FinancialDocumentItem_AmountFAC").Value = CDec(mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value) * mboSign
			End If

			' An unsaved entry has no ID, so the link uses ResolveID with this entry's UniqueId.
			If Me.ID = 0 Then
				mbo.Properties("FinancialDocumentItem_Related_FinancialDocumentItem_ID").Value = New ResolveID(Me.UniqueId)
			Else
				mbo.Properties("FinancialDocumentItem_Related_FinancialDocumentItem_ID").Value = Me.Properties("FinancialDocumentItem_ID").Value
			End If

			' The non-reclaimable share books to this entry's own account with its sign and FAC
			' currency and rate. It is not booked to the tax account.
			If TaxCalculator.HasNonReclaimablePart(Me.TaxcodeId) Then
				Dim nonReclaimableEntry As BusinessItem = Me.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Guid)
				For i = 0 To mbo_properties.GetUpperBound(0) Step 1
					nonReclaimableEntry.Properties(mbo_properties(i)).Value = Me.Properties(mbo_properties(i)).Value
				Next
				nonReclaimableEntry.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = CType(Me.Properties("FinancialDocumentItem_FinancialAccount_ID").Value, Int64)
				nonReclaimableEntry.Properties("FinancialDocumentItem_FinancialAccountSign").Value = CType(Me.Properties("FinancialDocumentItem_FinancialAccountSign").Value, Decimal)
				nonReclaimableEntry.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = CType(Me.Properties("FinancialDocumentItem_FAC_Currency_ID").Value, Int64)
				nonReclaimableEntry.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = CType(Me.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value, Decimal)
				Dim signOfAccountingEntryAmount As Int32 = Math.Sign(CType(Me.Properties("FinancialDocumentItem_Amount").Value, Decimal))
				Dim taxQuoteNonReclaimable As Decimal = 1 - TaxCalculator.GetQuota(Me.TaxcodeId)
				' Each amount is |total tax| minus |reclaimable part|. Display amounts take the
				' tax sign, booking amounts take the sign of this entry's Amount. Example: tax 19
				' and reclaimable 9.50 give display 9.50, and -9.50 as Amount when Amount is
				' negative.
				nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplay").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTax").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountDisplay").Value, Decimal))) * Math.Sign(CType(Me.Properties("Runtime_AmountTax").Value, Decimal))
				nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayBC").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTaxBC").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountDisplayBC").Value, Decimal))) * Math.Sign(CType(Me.Properties("Runtime_AmountTaxBC").Value, Decimal))
				nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayCC").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTaxCC").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountDisplayCC").Value, Decimal))) * Math.Sign(CType(Me.Properties("Runtime_AmountTaxCC").Value, Decimal))
				nonReclaimableEntry.Properties("FinancialDocumentItem_Amount").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTax").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_Amount").Value, Decimal))) * signOfAccountingEntryAmount
				nonReclaimableEntry.Properties("FinancialDocumentItem_AmountBC").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTaxBC").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountBC").Value, Decimal))) * signOfAccountingEntryAmount
				nonReclaimableEntry.Properties("FinancialDocumentItem_AmountCC").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTaxCC").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountCC").Value, Decimal))) * signOfAccountingEntryAmount
				Dim fCurrencyId As Int64 = CType(nonReclaimableEntry.Properties("FinancialDocumentItem_FAC_Currency_ID").Value, Int64)
				' The FAC amounts copy BC or CC when the currency matches, use the difference
				' again when it matches the VAT entry's FAC currency, and otherwise convert from
				' BC at the document date.
				If fCurrencyId = cc.BaseCurrency.Id Then
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = CType(nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayBC").Value, Decimal)
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountFAC").Value = CType(nonReclaimableEntry.Properties("FinancialDocumentItem_AmountBC").Value, Decimal)
				ElseIf fCurrencyId = CompanyCurrencyId Then
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = CType(nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayCC").Value, Decimal)
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountFAC").Value = CType(nonReclaimableEntry.Properties("FinancialDocumentItem_AmountCC").Value, Decimal)
				ElseIf fCurrencyId = CType(mbo.Properties("FinancialDocumentItem_FAC_Currency_ID").Value, Int64) Then
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTaxFAC").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountDisplayFAC").Value, Decimal))) * Math.Sign(CType(Me.Properties("Runtime_AmountTaxFAC").Value, Decimal))
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountFAC").Value = (Math.Abs(CType(Me.Properties("Runtime_AmountTaxFAC").Value, Decimal)) - Math.Abs(CType(mbo.Properties("FinancialDocumentItem_AmountFAC").Value, Decimal))) * signOfAccountingEntryAmount
				Else
					Dim fExchangeRate As Decimal = CType(nonReclaimableEntry.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value, Decimal)
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = cc.Change(CType(nonReclaimableEntry.Properties("FinancialDocumentItem_AmountDisplayBC").Value, Decimal), cc.BaseCurrency.Id, fCurrencyId, Me.CompanyId, Me.DocumentDate)
					nonReclaimableEntry.Properties("FinancialDocumentItem_AmountFAC").Value = cc.Change(CType(nonReclaimableEntry.Properties("FinancialDocumentItem_AmountBC").Value, Decimal), cc.BaseCurrency.Id, fCurrencyId, Me.CompanyId, Me.DocumentDate)

				End If
				If Me.ID = 0 Then
					nonReclaimableEntry.Properties("FinancialDocumentItem_Related_FinancialDocumentItem_ID").Value = New ResolveID(Me.UniqueId)
				Else
					nonReclaimableEntry.Properties("FinancialDocumentItem_Related_FinancialDocumentItem_ID").Value = Me.Properties("FinancialDocumentItem_ID").Value
				End If
				' Each generated entry is validated before it joins the script. The
				' non-reclaimable entry is queued before the reclaimable VAT entry.
				AccountingEntryValidator.AssertAccountingEntryIsValid(nonReclaimableEntry)
				nonReclaimableEntry.SaveAndCloseToDBScript(dbs)
			End If
			AccountingEntryValidator.AssertAccountingEntryIsValid(mbo)
			mbo.SaveAndCloseToDBScript(dbs)

		End If

	End Sub

	''' <summary>
	''' When the parent document closes, the reference is dropped and this entry closes with it.
	''' </summary>
	Private Sub m_par_Closed(ByVal sender As BusinessItem) Handles m_par.Closed
		Me.m_par = Nothing
		Me.Close()
	End Sub

End Class
End Namespace
