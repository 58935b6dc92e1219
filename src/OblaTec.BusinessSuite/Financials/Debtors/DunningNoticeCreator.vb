' Creates one dunning notice for an account from a group of sales documents. The notice header,
' one line per document and each dunned document's raised reminder count are saved in a single
' transactional script. CreateDunningNotice works in this order: it loads the account's dunning
' type and tax code, falls back to company or registry default settings, and opens the documents.
' It then applies the threshold rule, gathers fee and level through CollectDunningInformation, and
' builds and saves the notice. The settings collection is fetched once per call and passed down to
' every helper. Opened documents are closed in a Finally block whatever the outcome.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Accounting.Shared
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Dunning
Imports Nortavex.Business.Taxes
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.ObjectModel

Namespace Financials.Debtors
	''' <summary>
	''' Most steps are Overridable, so a subclass can replace one rule (threshold, fee, text, line)
	''' and keep the surrounding sequence.
	''' </summary>
	Public Class DunningNoticeCreator
		Implements IDunningNoticeCreator

		''' <summary>
		''' Shared by all instances; used for the warning written when no document in the group
		''' needs dunning.
		''' </summary>
		Private Shared ReadOnly ts As New TraceSource("Business.Financials.Dunning")
		Private ReadOnly Property Portal As Portal
		Private ReadOnly Property SettingsService As IDunningSettingsService

		Public Sub New(portal As Portal, settingsService As IDunningSettingsService)
			Me.Portal = portal
			Me.SettingsService = settingsService
		End Sub

		''' <summary>
		''' Returns an empty DunningResults when the group is empty or below the threshold. Returns
		''' counts with no notice when nothing needs dunning. Otherwise returns fee, level, counts
		''' and the new notice's unique id. Exceptions from AssertDocumentToDun or settings lookup
		''' propagate before anything is written.
		''' </summary>
		Public Function CreateDunningNotice(dunningParameters As DunningParameters, documentsToDunGroup As DocumentsToDunGroup) As DunningResults Implements IDunningNoticeCreator.CreateDunningNotice
			' Returning here skips the database query and the settings load for an empty group.
			If Not documentsToDunGroup.Any Then
				Return New DunningResults
			End If

			' Loaded once and handed to every helper, so all per-document settings lookups use the
			' same snapshot.
			Dim settingsCollection = Me.SettingsService.GetDunningSettings

			' Load dunning info for the documents to be dunned
			Dim table = Me.Portal.GetTable($"SELECT Account_Sales_Remind_Dimension_ID, Account_Sales_Taxcode_ID
FROM terpAccounts
WHERE Account_ID = {dunningParameters.AccountId}")
			' Reads row 0 of the account query; a zero dunning type id finds no settings and leads
			' to the company fallback below.
			Dim accountDunningTypeId = table.GetValueAsInt64(0, "Account_Sales_Remind_Dimension_ID")
			Dim accountTaxCodeId = table.GetValueAsInt64(0, "Account_Sales_Taxcode_ID")

			' Assert restrictions and load dunning type corresponding to account
			Dim accountDunningSettings = GetDunningSettingsById(accountDunningTypeId, settingsCollection)

			'If account has no dunning type specified use appropriate values from company
			If accountDunningSettings Is Nothing Then
				' This fallback tries the company's dunning type, then the registry default, and
				' throws if both are zero.
				accountDunningSettings = GetDunningSettingsByCompanyId(dunningParameters.CompanyId, settingsCollection)
			End If

			' Starts as Nothing so the Finally block can tell whether OpenItems got as far as
			' returning documents.
			Dim biDocumentsToDun As IEnumerable(Of BusinessItem) = Nothing
			Try
				' Open all documents to be dunned
				biDocumentsToDun = Me.Portal.OpenItems(documentsToDunGroup.Select(Function(x) x.DocumentId).ToArray, documentsToDunGroup.Select(Function(x) x.DocumentBoid).ToArray, Nothing, Nothing, Nothing)

				' Determine if dunning is applicable according to dunning settings
				If Not DunningIsApplicableAccordingToSettings(dunningParameters, accountDunningSettings, settingsCollection, biDocumentsToDun) Then
					' Documents already opened are still closed by the Finally block on this early
					' return.
					Return New DunningResults
				End If

				' Collect information about current dunning
				Dim dunningInformation = CollectDunningInformation(dunningParameters, accountDunningSettings, settingsCollection, biDocumentsToDun)

				' None of the opened documents passed DoesDocumentRequireDunning, for example none
				' is an overdue invoice with a positive total.
				If dunningInformation.DocumentRequireDunningCount = 0 Then
					ts.Warning($"Dunning notice is not created. None of these documents require dunning: [{String.Join(", ", biDocumentsToDun.Select(Function(bi) bi.Properties("SalesDocument_Number").ValueAsInt32))}]")
					' Fee zero, level zero, all documents counted as checked, none dunned, and an
					' empty unique id because no notice exists.
					Return New DunningResults(Decimal.Zero, 0, biDocumentsToDun.Count, 0, New ItemUniqueId, biDocumentsToDun.Select(Function(x) x.UniqueId))
				Else
					' Create content of dunning notice
					Dim biDunningNotice = CreateDunningNotice(dunningParameters, accountDunningSettings, accountTaxCodeId, dunningInformation)

					' Save dunning notices and lines
					Using dbs = Me.Portal.CreateTransactionalDBScript
						' First save header of dunning notice
						biDunningNotice.SaveToDBScript(dbs, False)

						' Save lines for this dunning notice
						For Each biDocumentToDun In biDocumentsToDun
							' Every opened document gets a line on the notice. Only those that
							' still require dunning also get their reminder count raised and
							' saved.
							CreateDunningNoticeLineToDBScript(dbs, dunningParameters, accountDunningSettings, settingsCollection, biDunningNotice, biDocumentToDun)
						Next

						' Close dunning notice documents within transaction
						biDunningNotice.CloseToDBScript(dbs)
						' Nothing is persisted before this point; header, lines, document updates
						' and the close are all queued in dbs and run together.
						dbs.Execute()
					End Using

					' DunningLevel is assumed set here, because at least one document required
					' dunning and CollectDunningInformation assigned a level for it.
					Return New DunningResults(dunningInformation.TotalFee,
											  dunningInformation.DunningLevel.Level,
											  biDocumentsToDun.Count,
											  dunningInformation.DocumentRequireDunningCount,
											  biDunningNotice.UniqueId,
											  biDocumentsToDun.Select(Function(x) x.UniqueId))
				End If
			Finally
				If biDocumentsToDun IsNot Nothing Then
					For Each bi In biDocumentsToDun
						' Errors while closing are swallowed, so one failure neither stops the
						' remaining closes nor hides an exception from the Try body.
						Try : BusinessItem.CloseItemIfOpen(bi) : Catch : End Try
					Next
				End If
			End Try
		End Function


		''' <summary>
		''' Running totals built by CollectDunningInformation and read by CreateDunningNotice and
		''' the final result.
		''' </summary>
		Protected Class DunningInformation
			Public Property TotalFee As Decimal
			Public Property DocumentRequireDunningCount As Integer
			''' <summary>
			''' The level from the highest reminder level among dunned documents; its text and
			''' days-until-next-dunning drive the notice.
			''' </summary>
			Public Property DunningLevel As DunningLevel
		End Class

		''' <summary>
		''' Worked example: a positive-balance document of 100 contributes -100 and a
		''' negative-balance one of 250 contributes +250, so the total is 150. With two documents
		''' whose settings each have a threshold of 50, the minimum is 100 and 150 &gt; 100 returns
		''' True. Documents in neither group add zero to the total but still add their threshold.
		''' </summary>
		Protected Overridable Function DunningIsApplicableAccordingToSettings(dunningParameters As DunningParameters, accountSettings As DunningSettings, settingsCollection As IEnumerable(Of DunningSettings), biDocumentsToDun As IEnumerable(Of BusinessItem)) As Boolean
			' Determine if dunning is applicable - it is performed only if total amount of dunned documents (positive minus negative balance->"credit - debit") is greater than sum of thresholds assigned to each document.
			' Note: even if taxes are not included in threshold, we calculate minimum threshold as sum of all thresholds
			Dim totalAmountOfDocumentsToDun =
				biDocumentsToDun.Select(Function(bi)
										  ' Group membership is tested on the document's business
										  ' object id, read from the SalesDocument_BOID property.
										  Dim SalesDocument_GroupID = bi.Properties("SalesDocument_BOID").ValueAsInt64
										  Dim SalesDocument_AmountTotal = bi.Properties("SalesDocument_AmountTotal").ValueAsDecimal

										  If Nortavex.Business.Constants.Sales.Groups.DebtorReminderPositiveBalance.IsMember(SalesDocument_GroupID) Then
											  Return -SalesDocument_AmountTotal

										  ElseIf Nortavex.Business.Constants.Sales.Groups.DebtorReminderNegativeBalance.IsMember(SalesDocument_GroupID) Then
											  Return SalesDocument_AmountTotal

										  Else
											  Return Decimal.Zero
										  End If

										  End Function).Sum
			' Compares against the sum of the thresholds of all opened documents, in the notice
			' currency.
			Dim minimumThreshold = biDocumentsToDun.Select(Function(d) GetSettingByDocumentToDun(accountSettings, settingsCollection, d).GetThreshold(dunningParameters.CurrencyId)).Sum
			' Strict comparison: a total exactly equal to the summed thresholds does not allow
			' dunning.
			Return totalAmountOfDocumentsToDun > minimumThreshold
		End Function

		''' <summary>
		''' Builds the notice item in memory only; saving is done by the caller through the
		''' transactional script.
		''' </summary>
		Protected Overridable Function CreateDunningNotice(dunningParameters As DunningParameters, accountSettings As DunningSettings, accountTaxCodeId As Long, dunningInformation As DunningInformation) As BusinessItem
			Dim biDunningNotice = Me.Portal.CreateItem(Nortavex.Business.Constants.Sales.Objects.Reminder.Guid, False)
			biDunningNotice.Properties("SalesDocument_Account_ID").Value = dunningParameters.AccountId
			biDunningNotice.Properties("SalesDocument_Company_ID").Value = dunningParameters.CompanyId
			biDunningNotice.Properties("SalesDocument_CompanySite_ID").Value = dunningParameters.CompanySiteId
			biDunningNotice.Properties("SalesDocument_Personnel_ID").Value = dunningParameters.PersonnelId
			' A zero contact id leaves the contact property untouched.
			If dunningParameters.ContactId <> 0 Then
				biDunningNotice.Properties("SalesDocument_AccountContact_ID").Value = dunningParameters.ContactId
			End If
			biDunningNotice.Properties("SalesDocument_Currency_ID").Value = dunningParameters.CurrencyId
			biDunningNotice.Properties("SalesDocument_Status_Dimension_ID").Value = Nortavex.Business.Constants.Sales.Dimensions.DocumentStatusDebtor.Id
			biDunningNotice.Properties("SalesDocument_Edit_Status_Dimension_ID").Value = Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id
			biDunningNotice.Properties("SalesDocument_Date").Value = dunningParameters.DunningNoticeDate
			biDunningNotice.Properties("SalesDocumentItem_FinancialAccount_ID").Value = accountSettings.GetFinancialAccountId(dunningParameters.CompanyId)

			' Taxcode id get from account is predefined value. It can be modified by settings if nothing defined
			Dim taxCodeId = accountTaxCodeId
			' The account's tax code wins; only when it is zero is the tax code from the dunning
			' settings for the company used.
			If taxCodeId = 0 Then
				taxCodeId = accountSettings.GetTaxCodeId(dunningParameters.CompanyId)
			End If
			biDunningNotice.Properties("SalesDocument_Taxcode_ID").Value = taxCodeId
			' Must be set before SetDunningNoticeFee, which reads SalesDocument_Taxcode_ID and
			' SalesDocument_Currency_ID from this item.
			biDunningNotice.Properties("SalesDocumentItem_Taxcode_ID").ManagedValue = taxCodeId


			' The notice itself starts with no reminders; reminder counts are tracked on the
			' dunned documents.
			biDunningNotice.Properties("SalesDocument_ReminderCount").ManagedValue = 0

			Me.SetDunningNoticeFee(biDunningNotice, dunningInformation.TotalFee)

			Me.SetDunningNoticeText(biDunningNotice, dunningInformation.DunningLevel)

			' For example, a notice dated on day D with a level whose DaysUntilNextDunning is 14
			' becomes due on D plus 14 days.
			biDunningNotice.Properties("SalesDocument_DateDue").ManagedValue = dunningParameters.DunningNoticeDate.AddDays(dunningInformation.DunningLevel.DaysUntilNextDunning)

			Return biDunningNotice
		End Function

		''' <summary>
		''' Whether the fee is taken as gross or net depends on the tax code. An inclusive code
		''' splits the fee into tax and net with the fee as gross. Otherwise tax is added on top
		''' with the fee as net. The header gets the rounded tax and a gross of net + rounded tax +
		''' the amount rounding difference. The item keeps the unrounded tax, and both rounding
		''' differences are stored separately.
		''' </summary>
		Protected Overridable Sub SetDunningNoticeFee(biDunningNotice As BusinessItem, totalReminderFees As Decimal)
			Dim taxCodeId = biDunningNotice.Properties("SalesDocument_Taxcode_ID").ValueAsInt64

			Dim taxCalculator = ContainerFactory.GetItem(Of ITaxCalculator)(Nothing)
			Dim currencyCalculator = ContainerFactory.GetItem(Of ICurrencyCalculator)(Nothing)

			Dim feeTax As Decimal = Nothing
			Dim feeNet As Decimal = Nothing
			Dim feeGross As Decimal = Nothing

			If taxCalculator.IsInclusive(taxCodeId) Then
				feeTax = taxCalculator.GetTaxGross(taxCodeId, totalReminderFees)
				feeNet = totalReminderFees - feeTax
				feeGross = totalReminderFees
			Else
				feeTax = taxCalculator.GetTaxNet(taxCodeId, totalReminderFees)
				feeGross = totalReminderFees + feeTax
				feeNet = totalReminderFees
			End If

			Dim currencyId = biDunningNotice.Properties("SalesDocument_Currency_ID").ValueAsInt64
			Dim roundedTax = currencyCalculator.RoundSalesTax(feeTax, currencyId)
			' Rounds the net-plus-rounded-tax sum in the notice currency; only its Difference is
			' used below to adjust the gross.
			Dim roundedAmountBase = currencyCalculator.RoundSalesAmount(feeNet + roundedTax.Value, currencyId)
			feeGross = feeNet + roundedTax.Value + roundedAmountBase.Difference
			biDunningNotice.Properties("SalesDocument_AmountTotal").ManagedValue = feeGross
			biDunningNotice.Properties("SalesDocumentItem_Amount").ManagedValue = feeNet
			' Keeps the fee exactly as collected from the settings, before any tax split or
			' rounding.
			biDunningNotice.Properties("SalesDocumentItem_AmountDisplay").ManagedValue = totalReminderFees
			biDunningNotice.Properties("SalesDocument_AmountTax").ManagedValue = roundedTax.Value
			biDunningNotice.Properties("SalesDocumentItem_AmountTax").ManagedValue = feeTax
			biDunningNotice.Properties("SalesDocument_AmountRoundingDiff").ManagedValue = roundedAmountBase.Difference
			biDunningNotice.Properties("SalesDocument_AmountTaxRoundingDiff").ManagedValue = roundedTax.Difference

		End Sub

		''' <summary>
		''' Looks up the level text in the notice's document language and falls back to the current
		''' user's language when that text is null or empty. The DirectCast throws if the item is
		''' not a DocumentBase.
		''' </summary>
		Protected Overridable Sub SetDunningNoticeText(biDunningNotice As BusinessItem, dunningLevel As DunningLevel)
			Dim languageNumber = DirectCast(biDunningNotice, DocumentBase).LanguageNumber

			Dim remindText = dunningLevel.GetText(languageNumber)
			If String.IsNullOrEmpty(remindText) Then
				remindText = dunningLevel.GetText(Me.Portal.User.CurrentLanguageNumber)
			End If

			biDunningNotice.Properties("SalesDocument_HeadDescription").ManagedValue = remindText
		End Sub

		''' <summary>
		''' Queues one notice line copying the dunned document's number, dates, payment condition,
		''' total and id. When the document still requires dunning, its reminder count is raised by
		''' one on both the line and the document.
		''' </summary>
		Protected Overridable Sub CreateDunningNoticeLineToDBScript(dbs As DBScript, dunningParameters As DunningParameters, accountSettings As DunningSettings, settingsCollection As IEnumerable(Of DunningSettings), biDunningNotice As BusinessItem, biDocumentToDun As BusinessItem)
			Dim dateDueOfDocumentToDun = biDocumentToDun.Properties("SalesDocument_DateDue").ValueAsDateTime
			Dim amountTotalOfDocumentToDun = biDocumentToDun.Properties("SalesDocument_AmountTotal").ValueAsDecimal

			Dim biDunningNoticeLine = biDunningNotice.CreateItem(Nortavex.Business.Constants.Sales.Objects.ReminderItem.Guid, False)
			' References the notice by its unique id, because the header has only been queued in
			' dbs and the link must be resolved when the script runs.
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_Reminder_SalesDocument_ID").Value = New ResolveID(biDunningNotice.UniqueId)
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_Number").Value = biDocumentToDun.Properties("SalesDocument_Number").ValueAsInt32
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_Date").Value = biDocumentToDun.Properties("SalesDocument_Date").ValueAsDateTime
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_DateDue").Value = dateDueOfDocumentToDun
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_PaymentCondition_ID").Value = biDocumentToDun.Properties("SalesDocument_PaymentCondition_ID").ValueAsInt64
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_AmountTotal").Value = amountTotalOfDocumentToDun
			biDunningNoticeLine.Properties("SalesDocumentReminderItem_Related_SalesDocument_ID").Value = biDocumentToDun.ID

			' Uses the same check as CollectDunningInformation, so the documents counted there are
			' exactly the ones whose counts are raised here.
			If Me.DoesDocumentRequireDunning(dunningParameters, biDocumentToDun, accountSettings, settingsCollection) Then
				Dim newReminderCount = biDocumentToDun.Properties("SalesDocument_ReminderCount").ValueAsInt32 + 1
				biDunningNoticeLine.Properties("SalesDocumentReminderItem_ReminderCount").Value = newReminderCount

				biDocumentToDun.Properties("SalesDocument_ReminderCount").ManagedValue = newReminderCount
				' Only documents whose count changed are saved here; the rest are left to the
				' caller's Finally block to close.
				biDocumentToDun.SaveAndCloseToDBScript(dbs, False)
			End If

			biDunningNoticeLine.SaveAndCloseToDBScript(dbs, False)
		End Sub

		''' <summary>
		''' Calls AssertDocumentToDun on each document, so one incompatible document aborts the
		''' whole call before anything is saved. The fee is summed only over documents that require
		''' dunning.
		''' </summary>
		Protected Overridable Function CollectDunningInformation(dunningParameters As DunningParameters, accountSettings As DunningSettings, settingsCollection As IEnumerable(Of DunningSettings), biDocumentsToDun As IEnumerable(Of BusinessItem)) As DunningInformation
			Dim di As New DunningInformation

			For Each biDocumentToDun In biDocumentsToDun
				Me.AssertDocumentToDun(dunningParameters, biDocumentToDun)

				If Me.DoesDocumentRequireDunning(dunningParameters, biDocumentToDun, accountSettings, settingsCollection) Then
					di.DocumentRequireDunningCount += 1

					' Get setting for document to dun and calculate reminder level for this document
					Dim setting = GetSettingByDocumentToDun(accountSettings, settingsCollection, biDocumentToDun)

					' Next level is the current reminder count plus one, capped at the settings'
					' MaxLevel. For example, a count of 2 with MaxLevel 2 gives 3, capped to 2, so
					' the document stays at its top level.
					Dim reminderLevel = biDocumentToDun.Properties("SalesDocument_ReminderCount").ValueAsInt32 + 1
					reminderLevel = Math.Min(reminderLevel, setting.MaxLevel)

					' Calculate amount and add it to total fee
					Dim amount = setting.GetFee(dunningParameters.CurrencyId, reminderLevel)
					' Zero or negative fees from the settings are ignored rather than lowering the
					' total.
					If amount > Decimal.Zero Then
						di.TotalFee += amount
					End If

					' Choose reminder level from setting with the heighest priority
					If di.DunningLevel Is Nothing OrElse di.DunningLevel.Level < reminderLevel Then
						di.DunningLevel = setting.GetLevel(reminderLevel)
					End If
				End If
			Next

			Return di
		End Function

		''' <summary>
		''' Throws ArgumentException when account, company, site or currency differ from the
		''' parameters. It also throws when the document is not a released debtor document. When the
		''' registry requires due documents, it throws for a due date later than the notice date.
		''' </summary>
		Protected Overridable Sub AssertDocumentToDun(dunningParameters As DunningParameters, biDocumentToDun As BusinessItem)
			' Document to dun must be compatible with dunning parameters
			Dim accountId = biDocumentToDun.Properties("SalesDocument_Account_ID").ValueAsInt64
			Dim companyId = biDocumentToDun.Properties("SalesDocument_Company_ID").ValueAsInt64
			Dim companySiteId = biDocumentToDun.Properties("SalesDocument_CompanySite_ID").ValueAsInt64
			Dim currencyId = biDocumentToDun.Properties("SalesDocument_Currency_ID").ValueAsInt64
			If dunningParameters.AccountId <> accountId OrElse
				dunningParameters.CompanyId <> companyId OrElse
				dunningParameters.CompanySiteId <> companySiteId OrElse
				dunningParameters.CurrencyId <> currencyId Then
				Throw New ArgumentException("Document to dun is incompatible with dunning parameters")
			End If

			' Check if document to dun has appropriate state
			Dim statusId = biDocumentToDun.Properties("SalesDocument_Status_Dimension_ID").ValueAsInt64
			Dim editStatusId = biDocumentToDun.Properties("SalesDocument_Edit_Status_Dimension_ID").ValueAsInt64
			If statusId <> Nortavex.Business.Constants.Sales.Dimensions.DocumentStatusDebtor.Id OrElse editStatusId <> Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id Then
				Throw New ArgumentException($"Only released documents in debtors can be dunned. {biDocumentToDun.Portal.Cache.GetItemTextMedium(biDocumentToDun.BusinessObject.ID)} [{biDocumentToDun.Properties("SalesDocument_Number").ValueAsString}] violates restriction")
			End If

			If Nortavex.Business.Constants.Sales.Registry.RemindOnlyIfDue.Value Then
				Dim dateDue = biDocumentToDun.Properties("SalesDocument_DateDue").ValueAsDateTime
				If dateDue > dunningParameters.DunningNoticeDate Then
					Throw New ArgumentException($"Dunning only possible for due documents. Document to dun has due date [{dateDue:g}], dunning notice date [{dunningParameters.DunningNoticeDate:g}]")
				End If
			End If

		End Sub

		''' <summary>
		''' A document is dunned only if it is an invoice, has a due date strictly before the notice
		''' date and has a positive total. Its settings must also allow at least one level. Other
		''' documents still appear as lines but do not count.
		''' </summary>
		Protected Overridable Function DoesDocumentRequireDunning(dunningParameters As DunningParameters, biDocumentToDun As BusinessItem, accountSettings As DunningSettings, settingsCollection As IEnumerable(Of DunningSettings)) As Boolean
			' We do not dun other business object than invoice
			If Not biDocumentToDun.BusinessObject.Id = Nortavex.Business.Constants.Sales.Objects.Invoice.Id Then
				Return False
			End If

			' Document is not overdue
			Dim dateDue = biDocumentToDun.Properties("SalesDocument_DateDue").ValueAsDateTime
			' Compares whole days: a due date on the notice date gives 0 and is not overdue, one
			' day earlier gives -1 and is overdue; Date.MinValue means no due date.
			If dateDue = Date.MinValue OrElse DateDiff(DateInterval.Day, dunningParameters.DunningNoticeDate, dateDue) >= 0 Then
				Return False
			End If

			' Do not dun documents with total amount negative or equal to zero
			Dim amountTotal = biDocumentToDun.Properties("SalesDocument_AmountTotal").ValueAsDecimal
			If biDocumentToDun.BusinessObject.Id = Nortavex.Business.Constants.Sales.Objects.Invoice.Id AndAlso amountTotal <= Decimal.Zero Then
				Return False
			End If

			' Get document reminder settings and check if maximum reminder level is not greater than 0
			Dim setting = GetSettingByDocumentToDun(accountSettings, settingsCollection, biDocumentToDun)
			' A MaxLevel of zero means these settings never dun, so such documents are skipped.
			If setting.MaxLevel = 0 Then
				Return False
			End If

			Return True
		End Function

		''' <summary>
		''' A non-zero settings id on the document overrides the account settings; an id not in the
		''' collection yields Nothing.
		''' </summary>
		Protected Overridable Function GetSettingByDocumentToDun(accountSettings As DunningSettings, settingsCollection As IEnumerable(Of DunningSettings), biDocumentToDun As BusinessItem) As DunningSettings
			Dim settingsId = biDocumentToDun.Properties("SalesDocument_SalesReminder_ID").ValueAsInt64
			If settingsId <> 0 Then
				Return GetDunningSettingsById(settingsId, settingsCollection)
			Else
				Return accountSettings
			End If
		End Function

		''' <summary>
		''' Resolves the company's dunning type through the portal cache. Zero falls back to the
		''' registry default reminder type, and if that is also zero a cancellation exception names
		''' the company.
		''' </summary>
		Protected Overridable Function GetDunningSettingsByCompanyId(companyId As Long, settingsCollection As IEnumerable(Of DunningSettings)) As DunningSettings
			Dim id = Me.Portal.Cache.GetItemID(companyId, "[{Company_Sales_Remind_Dimension_ID}]")
			If id <> 0 Then
				Return GetDunningSettingsById(id, settingsCollection)
			Else
				id = Nortavex.Business.Constants.Sales.Registry.DefaultReminderType.ValueId
				If id <> 0 Then
					Return GetDunningSettingsById(id, settingsCollection)
				Else
					Throw New BW2CancelledException("Failed to determine dunning mode for company [" & Me.Portal.Cache.GetItemTextMedium(companyId) & "]", Nothing)
				End If
			End If
		End Function

		''' <summary>
		''' Returns the first entry with the given id, or Nothing when none matches, including for
		''' id zero.
		''' </summary>
		Protected Function GetDunningSettingsById(settingsId As Long, settingsCollection As IEnumerable(Of DunningSettings)) As DunningSettings
			Return settingsCollection.Where(Function(x) x.Id = settingsId).FirstOrDefault
		End Function

	End Class
End Namespace
