' Account business object that adapts its form to the company/individual flag, checks data before
' saving, queues geocoding when the postal address changes, and offers shared actions for the
' selected accounts. Account_IsIndividualAccount drives much of the class: the type dropdown sets
' it, OnPropertyChanged clears the personal fields when it becomes False, and OnSyncUIState and
' OnLayoutComplete call UpdateAccountType to switch pages and the dropdown caption. OnSaveInternal
' adds salutation deletes and geocoding requests to the same DBScript as the save itself. Sales
' and purchase totals are computed once per instance into cached arrays and copied into runtime
' properties created in OnCreate.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.Runtime.CompilerServices
Imports OblaTec.BusinessSuite.Personnels
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business.Location
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.CRM.Projects.Campaigns
Imports Nortavex.Business
Imports System.Device.Location
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.BW2Client.Extensions

Namespace Accounts
	''' <summary>
	''' Implements IGeocodable through SetCoordinate, which writes a coordinate pair into
	''' Account_Latitude/Account_Longitude or clears both when given Nothing.
	''' </summary>
	Public Class Account
		Inherits AccountBase
		Implements IGeocodable

		#Region "Overriden Functions"

		''' <summary>
		''' Add the menus and properties at creation time
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub OnCreate()
			' The base call runs first so the base menus and properties exist before the
			' account-specific ones are added.
			MyBase.OnCreate()

			'*****************
			' ACHTUNG: bitte keine neuen Menüpunkte hier einfügen, weil die vorher verwendeten IDs
			' für die CE des PDA verwendet werden
			'*****************

			'Add the menu
			Dim mtAccountType = Me.Menus.Add("AccountMaskType", "CompanyAddress", "accounts", "")
			' The keys of these two child items are handled in OnMenuItemClickInternal, and
			' UpdateAccountType copies their caption, tooltip and picture onto the parent
			' dropdown.
			mtAccountType.Add("IsCompanyAccount", "CompanyAddress", "accounts", "")
			mtAccountType.Add("IsIndividualAccount", "Account_IsIndividualAccount", "accountsindividual", "")

			' Added as a menu only; AddSaveNewButtonToToolbar puts it on the toolbar during
			' OnFillToolBar.
			Me.Menus.Add("SaveAndNew", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")

			' These eight decimal properties start at 0. RefreshAccountTotals fills them from
			' slots 0 to 7 of the sales or purchase statistics array, in the order they are
			' declared here.
			Me.Properties.Add("Runtime_TotalCurrentYear", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_TotalLastYear", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_OpenInvoices", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_OpenAbos", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_OpenOffers", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_OpenOrders", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_OpenCreditNotes", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add("Runtime_BuyingPower", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)
			' If the base class cancelled, no further check runs and no exception is thrown.
			If Cancel = True Then Return
			Dim security As CompanySecurityValidation = GetCompanySecurityValidation()
			If security IsNot Nothing Then
				security.Assert()
			End If

			' When this registry switch is on, a linked financial account must use the account's
			' currency. A zero on either side skips the check. Example: if the sales financial
			' account's cached currency ID is 3 and Account_Sales_Currency_ID is 5, the save fails
			' with SalesFinancialAccountCheckCurrency.
			If Portal.RegistryEntryBoolean("5c535ae5-570e-49fe-ac46-4c9d432ada16") Then
				If CLng(Me.Properties("Account_Sales_FinancialAccount_ID").Value) <> 0 AndAlso _
					CLng(Me.Properties("Account_Sales_Currency_ID").Value) <> 0 AndAlso _
					Me.Portal.Cache.GetItemID(CLng(Me.Properties("Account_Sales_FinancialAccount_ID").Value), "[{FinancialAccount_Currency_ID}]") <> CLng(Me.Properties("Account_Sales_Currency_ID").Value) Then
					Throw New OblaTec.BW2Global.BW2Exception("SalesFinancialAccountCheckCurrency")
				End If
				' The same rule for the purchase side, with its own message key.
				If CLng(Me.Properties("Account_Purchase_FinancialAccount_ID").Value) <> 0 AndAlso _
					CLng(Me.Properties("Account_Purchase_Currency_ID").Value) <> 0 AndAlso _
					Me.Portal.Cache.GetItemID(CLng(Me.Properties("Account_Purchase_FinancialAccount_ID").Value), "[{FinancialAccount_Currency_ID}]") <> CLng(Me.Properties("Account_Purchase_Currency_ID").Value) Then
					Throw New OblaTec.BW2Global.BW2Exception("PurchaseFinancialAccountCheckCurrency")
				End If
			End If

			Dim boSalesDepSlipNoReport = Me.Properties("Account_Sales_DepSlip_NoReport")
			'verhindern, dass Einzahlungsscheine auf "nicht ausgeben" gesetzt werden, wenn beim Kunden ein Standard-Report eingetragen wurde. Auf der Maske und in der VCA
			If Me.ID <> 0 AndAlso boSalesDepSlipNoReport.HasChanged AndAlso boSalesDepSlipNoReport.ValueAsBoolean = True Then
				Dim q = "SELECT TOP 1 1 FROM terpAccountsDocumentsSettings WHERE AccountDocumentSetting_Account_ID = " & CStr(Me.ID) & vbCrLf & "AND AccountDocumentSetting_DepSlip_Report_ID <> 0"
				If CBool(Me.Portal.GetSQLValue(q)) Then
					' The exception carries the property and its control, so the offending field
					' is the one flagged.
					Throw New BW2InvalidDataException(boSalesDepSlipNoReport, boSalesDepSlipNoReport.FindControl(), Nothing, "")
				End If
			End If

		End Sub

		''' <summary>
		''' If required by the user, this function adds the new AccountMaskType dropdown to the toolbar
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub OnFillToolBar()
			MyBase.OnFillToolBar()

			' Check whether the "AccountType" toolstripbutton is required by the user
			' Check whether the toolstripbutton "Save" exists

			Me.OnAddAccountMaskTypeToToolbar()
			Me.AddSaveNewButtonToToolbar()
		End Sub

		Public Overridable Sub OnAddAccountMaskTypeToToolbar()
			' A "Keep" first tag on this configuration entry suppresses the dropdown. If the entry
			' is missing, the dropdown is added. UpdateAccountType uses the same test to leave the
			' pages alone.
			If Not Portal.ConfigurationInfo.BusinessObjectInfos.Exists("7a997a54-bad4-4722-9a4e-6f9d4f94a73b") OrElse Portal.ConfigurationInfo.BusinessObjectInfos("7a997a54-bad4-4722-9a4e-6f9d4f94a73b").Tags(0) <> "Keep" Then
				Dim mi As BW2Browser.Tools.MenuItem = Me.Menus.FindMenuItem("Save")
				Dim mtAccountType = Me.Menus.Item("AccountMaskType")
				Dim icell As Integer
				' Without a Save item the dropdown gets a new toolbar cell of its own. Otherwise
				' it is placed right after Save, between two separators.
				If mi Is Nothing Then
					icell = Me.Host.ToolBar.AddCell(False)
					Me.Host.ToolBar.Add(mtAccountType, True, icell)
				Else
					Dim position As Integer = Me.Host.ToolBar.GetPosition(mi, 0)
					Me.Host.ToolBar.AddSeparatorAfter(mi, 0)
					' position + 2 steps past the separator just inserted after Save. Example:
					' Save at 4 puts that separator at 5 and the dropdown at 6, followed by
					' another separator.
					Me.Host.ToolBar.AddAtPosition(mtAccountType, position + 2, True, 0)
					Me.Host.ToolBar.AddSeparatorAfter(mtAccountType, 0)
				End If
			End If
		End Sub

		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()

			'Change the header captions etc related to the account type
			UpdateAccountType()
			Me.CheckReadOnly()
		End Sub

		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Dim sBOProperty As String = sender.Name
			Select Case sBOProperty
				Case "Account_IsIndividualAccount"
					' Only the switch to a company account is handled. It clears the person-only
					' fields. Switching to an individual account leaves all fields as they are.
					Select Case CBool(sender.Value)
						Case False
							Me.Properties("Account_Salutation").ManagedValue = Nothing
							Me.Properties("Account_Title").ManagedValue = Nothing
							Me.Properties("Account_FirstName").ManagedValue = Nothing
							Me.Properties("Account_MiddleName").ManagedValue = Nothing
							Me.Properties("Account_Birthday").ManagedValue = Nothing
							Me.Properties("Account_LetterSalutation1").ManagedValue = Nothing
							Me.Properties("Account_LetterSalutation2").ManagedValue = Nothing
							Me.Properties("Account_Pager1").ManagedValue = Nothing
							Me.Properties("Account_Pager2").ManagedValue = Nothing
							Me.Properties("Account_Mobile1").ManagedValue = Nothing
							Me.Properties("Account_Mobile2").ManagedValue = Nothing
					End Select
			End Select
		End Sub

		Protected Overrides Sub OnPostalCodeChanged(ByVal sender As BusinessProperty, ByVal postalCodeId As Long, ByVal countryId As Long, ByVal city As String, ByVal languageId As Long)
			' The language is taken from the postal code only for new accounts and only from
			' Account_PostalCode. Other postal-code properties and existing accounts keep their
			' language. A languageId of 0 changes nothing.
			If Me.ID = 0 AndAlso languageId <> 0 AndAlso String.CompareOrdinal(sender.Name, "Account_PostalCode") = 0 Then
				Me.Properties("Account_Language_Dimension_ID").Value = languageId
			End If
		End Sub

		Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			MyBase.OnPropertyValidate(sender, NewValue, cancel)
			' Item security cannot be turned on while the assignment grid is empty. The test
			' applies only when the base validation did not already cancel and the form is
			' visible. If the grid has no inner table, the change is allowed.
			If cancel = False AndAlso Me.Visible AndAlso sender.Name = "Account_ItemSecurityActive" AndAlso CBool(NewValue) Then
				If Not Me.Host Is Nothing AndAlso Not Me.Host.Control("TGItemSecuritySettings") Is Nothing Then
					Dim tg As BW2Browser.Controls.TreeGrid = Me.Host.Control("TGItemSecuritySettings")
					If tg.InnerTable IsNot Nothing AndAlso tg.InnerTable.RowCount = 0 Then
						cancel = True
						Me.MsgBox("SecuritySettingActiveWithoutAssignments", "Prime", BW2Browser.Forms.MessageBoxStyle.Exclamation, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
					End If
				End If
			End If
		End Sub

		Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
			MyBase.OnSyncUIState(reason)
			' Without a triggering property there is nothing account-specific to sync.
			If reason Is Nothing Then Exit Sub
			Select Case reason.Name
				Case "Account_IsIndividualAccount"
					Me.UpdateAccountType()

				Case "Account_Sales_DiscountGroup_Dimension_ID"
					'Refresh sales discounts if sales discount group changed
					Try
						Dim tg As BW2Browser.Controls.TreeGrid = Me.Host.Control("TGSalesDiscounts")
						tg.RefreshData()
					Catch
					End Try
			End Select
		End Sub

		Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClickInternal(sender, Button)

			Dim sKey As String = sender.Key
			Select Case sKey
				Case "IsCompanyAccount"
					' The menu only sets the flag. Page switching and field clearing are left to
					' the handlers keyed on Account_IsIndividualAccount.
					Me.Properties("Account_IsIndividualAccount").ManagedValue = False
				Case "IsIndividualAccount"
					Me.Properties("Account_IsIndividualAccount").ManagedValue = True
			End Select
		End Sub

		Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, propertyResolver As Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)

			Dim boIndividualAccount As BusinessProperty = Me.Properties("Account_IsIndividualAccount")
			' This step applies only when the flag changed in this save and now marks a company
			' account.
			If (boIndividualAccount.HasChanged AndAlso CBool(boIndividualAccount.Value) = False) Then

				' If account is company account, delete saved personnel salutations
				Dim q As String
				q = "SELECT PersonnelSalutation_ID FROM terpPersonnelsSalutations "
				q += " WHERE PersonnelSalutation_Personnel_ID=[{CurrentUserID}] AND PersonnelSalutation_Item_ID=" & CStr(Me.ID)

				' The query picks the current user's saved salutations for this account. The
				' deletion is queued in the same script as the save, so both are executed
				' together.
				dbs.AddDeleteItemsUnchecked(Me.ReplaceSQL(q, False, Nothing, False), Me.Portal.GetItemIDbyGUID("9cb1db70-b923-40e8-a7e8-b013826595c9"))

			End If

			'synchronize geocoordinates if postal address was changed
			Dim anyAddressDataChanged = (Properties("Account_Street").HasChanged OrElse Properties("Account_City").HasChanged _
				OrElse Properties("Account_Country_Dimension_ID").HasChanged OrElse Properties("Account_HouseNumber").HasChanged _
				OrElse Properties("Account_PostalCode").HasChanged)

			' Non-interactive saves never count coordinate edits as manual, so any address change
			' there queues geocoding. In interactive saves, coordinates typed by the user take
			' precedence over the address.
			Dim geocoordinatesChangedManually As Boolean
			If Not Application.Interactive Then
				geocoordinatesChangedManually = False
			Else
				geocoordinatesChangedManually = (Properties("Account_Latitude").HasChanged OrElse Properties("Account_Longitude").HasChanged)
			End If

			' Example: an edited street alone queues a request. An edited street together with an
			' edited latitude queues nothing, and the block below removes any pending request for
			' this account.
			If anyAddressDataChanged AndAlso Not geocoordinatesChangedManually Then
				Dim geocodingService As IGeocodingService = ContainerFactory.GetItem(Of IGeocodingService)(Nothing)
				Dim data As New Nortavex.Business.Common.PostalAddress()
				data.Street = Properties("Account_Street").ValueAsString
				data.HouseNumber = Properties("Account_HouseNumber").ValueAsString
				data.City = Properties("Account_City").ValueAsString
				data.PostalCode = Properties("Account_PostalCode").ValueAsString
				data.POBox = Properties("Account_POBox").ValueAsString
				data.POBoxPostalCode = Properties("Account_POBox_PostalCode").ValueAsString
				data.POBoxCity = Properties("Account_POBox_City").ValueAsString
				' The country is passed by its cached medium text rather than its dimension ID.
				data.CountryName = Portal.Cache.GetItemTextMedium(Properties("Account_Country_Dimension_ID").ValueAsInt64)
				Dim adressdata As New AddressData(data, UniqueId)
				' The request goes into the save's DBScript, so it is written together with the
				' account changes.
				geocodingService.EnqueueGeocodingRequest(dbs, adressdata, GeocodingServicePriority.Default)
			End If

			' New accounts (ID 0) are skipped because no queue entry can exist for them yet.
			If geocoordinatesChangedManually AndAlso ID <> 0 Then
				ContainerFactory.GetItem(Of Nortavex.Business.Location.IGeocodingService)(Nothing).RemoveFromQueue(ID)
			End If

		End Sub

		''' <summary>
		''' Returns, through the ByRef parameters, the table and column prefix that item-security
		''' handling uses for accounts.
		''' </summary>
		Public Shared Sub GetItemSecurity(ByRef tableName As String, ByRef columnNamePrefix As String)
			tableName = "terpAccounts"
			columnNamePrefix = "Account"
		End Sub

		#End Region

		#Region "Form Events"

		Private Sub UpdateAccountType()
			Try
				' The flag is read inside the Try, so a failed conversion is logged rather than
				' thrown.
				Dim bCheck As Boolean = CBool(Me.Properties("Account_IsIndividualAccount").Value)
				If Portal.ConfigurationInfo.BusinessObjectInfos.Exists("7a997a54-bad4-4722-9a4e-6f9d4f94a73b") AndAlso Portal.ConfigurationInfo.BusinessObjectInfos("7a997a54-bad4-4722-9a4e-6f9d4f94a73b").Tags(0) = "Keep" Then
					Exit Sub
				End If
				Dim cntGeneral As BW2Browser.Forms.Container = Me.Host.Container("ContainerGeneral")
				If bCheck = True Then
					' The individual and company general pages are mutually exclusive. The
					' contacts page below is shown only for company accounts.
					cntGeneral.Pages.Item("pageGeneralIndividual").Visible = True
					cntGeneral.Pages.Item("pageGeneralCompany").Visible = False
				Else
					cntGeneral.Pages.Item("pageGeneralCompany").Visible = True
					cntGeneral.Pages.Item("pageGeneralIndividual").Visible = False
				End If
				cntGeneral = Nothing
				Me.Host.Container("ContainerContacts").Pages.Item("pageAccountsContacts").Visible = Not bCheck
				'Update dropdown
				Dim mtAccountType = Me.Menus("AccountMaskType")
				Dim boCurrentAccountType As BW2Browser.Tools.MenuItem = Nothing
				If bCheck = True Then
					boCurrentAccountType = Me.Menus("IsIndividualAccount")
				Else
					boCurrentAccountType = Me.Menus("IsCompanyAccount")
				End If
				' The dropdown shows the caption, tooltip and picture of the child item that
				' matches the current type.
				mtAccountType.CurrentCaption = boCurrentAccountType.CurrentCaption
				mtAccountType.CurrentToolTipText = boCurrentAccountType.CurrentToolTipText
				mtAccountType.PictureID = boCurrentAccountType.PictureID
			Catch ex As Exception
				Me.Portal.Trace.Log(ex, Me)
			End Try
		End Sub

		''' <summary>
		'''Will refresh the total amounts of the current account.
		''' </summary>
		''' <remarks></remarks>
		Private m_SalesStatistics As Decimal()
		''' <summary>
		''' Cached statistics, computed on the first call per instance and reused afterwards. Of the
		''' nine slots, 0 to 6 come from queries, 7 holds the buying power, and 8 is never written.
		''' </summary>
		Private m_PurchaseStatistics As Decimal()
		Private Sub RefreshAccountTotals(ByVal isSales As Boolean)
			' A new account has no documents, so nothing is computed.
			If Me.ID = 0 Then Exit Sub

			Try

				Dim values As Decimal()
				If isSales Then
					If m_SalesStatistics Is Nothing Then
						' Slot 7 stays 0 unless a credit limit is set.
						m_SalesStatistics = {0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D}
						Dim excludedEditStatus As Long() = {Constants.Sales.Dimensions.EditStatusDeleted.Id, Constants.Sales.Dimensions.EditStatusClosed.Id, Constants.Sales.Dimensions.EditStatusManuallyClosed.Id}
						' The seven queries map index by index to slots 0 to 6. The yearly totals
						' exclude only deleted documents. The open amounts also exclude closed and
						' manually closed documents. Slot 3 is a document count, not an amount.
						Dim statRequests As String() = {
							"SELECT SUM(SalesDocument_AmountTotalCC) As R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND YEAR(SalesDocument_Date) = YEAR(GetDate())" & _
								" AND SalesDocument_BOID IN (" & String.Join(",", Constants.Sales.Groups.Invoices.MemberIds) & ")" & _
								" AND SalesDocument_Edit_Status_Dimension_ID <> " & Constants.Sales.Dimensions.EditStatusDeleted.Id, _
							"SELECT SUM(SalesDocument_AmountTotalCC) As R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND YEAR(SalesDocument_Date) = YEAR(GetDate())-1" & _
								" AND SalesDocument_BOID IN (" & String.Join(",", Constants.Sales.Groups.Invoices.MemberIds) & ")" & _
								" AND SalesDocument_Edit_Status_Dimension_ID <> " & Constants.Sales.Dimensions.EditStatusDeleted.Id, _
							"SELECT SUM(SalesDocument_AmountTotalCC) As R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND SalesDocument_BOID IN (" & String.Join(",", Constants.Sales.Groups.Invoices.MemberIds) & ")" & _
								" AND SalesDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT COUNT(*) AS R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND SalesDocument_BOID = " & Portal.GetItemIDbyGUID("e90fcafb-d9c3-4dd9-b7ba-af73799dece6") & _
								" AND SalesDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT SUM(SalesDocument_AmountTotalCC) As R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND SalesDocument_BOID = " & Portal.GetItemIDbyGUID("eb55afa4-b8e9-4e7f-904a-01f8ed52baed") & _
								" AND SalesDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT SUM(SalesDocument_AmountTotalCC) As R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND SalesDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("3e614930-2f99-4164-a843-89f65ae2bd09").MembersID & ")" & _
								" AND SalesDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT SUM(SalesDocument_AmountTotalCC) As R1 FROM terpSalesDocuments WHERE SalesDocument_Account_ID = " & ID & _
								" AND SalesDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104").MembersID & ")" & _
								" AND SalesDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")"}
						' GetTables runs the batch and returns one table per query, in the same
						' order; each holds a single value read at (0, 0).
						Dim tbls As BW2Browser.Tools.Table() = Me.GetTables("RefreshAccountTotals", statRequests)
						For i As Integer = 0 To 6
							m_SalesStatistics(i) = CDec(tbls(i).GetValue(0, 0))

						Next
						If CDec(Me.Properties("Account_Sales_CreditLimit").Value) <> 0 Then
							' Buying power is credit limit minus open invoices minus open orders
							' plus open credit notes. Example: 10000 − 3000 − 1500 + 200 = 5700.
							m_SalesStatistics(7) = (CDec(Me.Properties("Account_Sales_CreditLimit").Value) - m_SalesStatistics(2) - m_SalesStatistics(5) + m_SalesStatistics(6))
						End If
					End If
					values = m_SalesStatistics
				Else
					If m_PurchaseStatistics Is Nothing Then
						m_PurchaseStatistics = {0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D, 0.0D}
						Dim excludedEditStatus As Long() = {Constants.Purchase.Dimensions.EditStatusDeleted.Id, Constants.Purchase.Dimensions.EditStatusClosed.Id, Constants.Purchase.Dimensions.EditStatusManuallyClosed.Id}
						Dim statRequests As String() = {
							"SELECT SUM(PurchaseDocument_AmountTotalBC) As R1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Account_ID = " & ID & _
								" AND YEAR(PurchaseDocument_Date) = YEAR(GetDate())" & _
								" AND PurchaseDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("0c3e8197-97e8-4700-8c40-8b5be4c422b4").MembersID & ")" & _
								" AND PurchaseDocument_Edit_Status_Dimension_ID <> " & Constants.Purchase.Dimensions.EditStatusDeleted.Id, _
							"SELECT SUM(PurchaseDocument_AmountTotalBC) As R1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Account_ID = " & ID & _
								" AND YEAR(PurchaseDocument_Date) = YEAR(GetDate())-1" & _
								" AND PurchaseDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("0c3e8197-97e8-4700-8c40-8b5be4c422b4").MembersID & ")" & _
								" AND PurchaseDocument_Edit_Status_Dimension_ID <> " & Constants.Purchase.Dimensions.EditStatusDeleted.Id, _
							"SELECT SUM(PurchaseDocument_AmountTotalBC) As R1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Account_ID = " & ID & _
								" AND PurchaseDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("0c3e8197-97e8-4700-8c40-8b5be4c422b4").MembersID & ")" & _
								" AND PurchaseDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT COUNT(*) AS R1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Account_ID = " & ID & _
								" AND PurchaseDocument_BOID = " & Portal.GetItemIDbyGUID("06a1ca3e-6930-4389-a97d-35f8484ceb04") & _
								" AND PurchaseDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT 0", _
							"SELECT SUM(PurchaseDocument_AmountTotalBC) As R1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Account_ID = " & ID & _
								" AND PurchaseDocument_BOID = " & Portal.GetItemIDbyGUID("21fdb334-c54e-4728-8d08-e2ae00d24156") & _
								" AND PurchaseDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")", _
							"SELECT SUM(PurchaseDocument_AmountTotalBC) As R1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Account_ID = " & ID & _
								" AND PurchaseDocument_BOID = " & Portal.GetItemIDbyGUID("2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5") & _
								" AND PurchaseDocument_Edit_Status_Dimension_ID NOT IN (" & String.Join(",", excludedEditStatus) & ")"}
						Dim tbls As BW2Browser.Tools.Table() = GetTables("RefreshAccountTotals", statRequests)
						For i As Integer = 0 To 6
							m_PurchaseStatistics(i) = CDec(tbls(i).GetValue(0, 0))
						Next
						If CDec(Me.Properties("Account_Purchase_CreditLimit").Value) <> 0 Then
							' The same buying-power formula as for sales, using the purchase
							' credit limit and purchase slots 2, 5 and 6.
							m_PurchaseStatistics(7) = (CDec(Me.Properties("Account_Purchase_CreditLimit").Value) - m_PurchaseStatistics(2) - m_PurchaseStatistics(5) + m_PurchaseStatistics(6))
						End If
					End If
					values = m_PurchaseStatistics
				End If
				' Both branches share this copy step; values points at the chosen cached array.
				Me.Properties("Runtime_TotalCurrentYear").ManagedValue = values(0)
				Me.Properties("Runtime_TotalLastYear").ManagedValue = values(1)
				Me.Properties("Runtime_OpenInvoices").ManagedValue = values(2)
				Me.Properties("Runtime_OpenAbos").ManagedValue = values(3)
				Me.Properties("Runtime_OpenOffers").ManagedValue = values(4)
				Me.Properties("Runtime_OpenOrders").ManagedValue = values(5)
				Me.Properties("Runtime_OpenCreditNotes").ManagedValue = values(6)
				Me.Properties("Runtime_BuyingPower").ManagedValue = values(7)
			Catch ex As Exception
				Portal.Trace.Log(ex, "Failed to update sales or purchase statistics for an address", Me)
			End Try
		End Sub

		#End Region

		Protected Overrides Function CreateVCard() As VCard
			Dim vcard = MyBase.CreateVCard()
			' The base vCard is created first and then filled from this account's data.
			vcard.FillFromAccount(Me)
			Return vcard
		End Function

		Protected Overrides Sub SetUserValidationRulesSQL()
			' If the company selector is used, users can not link everything, but only stuff pertaining
			' to the chosen company. 
			' This is implemented in the BankAccount_ID -> RULE-SNIPPET technical property.

			' This method extends the RULE-SNIPPET technical property with additional where-clauses.
			' => Business suite uses this to filter the links by company.
			For Each bp As String In Properties.GetNames()
				Select Case True
					Case bp.EndsWith("_BankAccount_ID")
						'Add dyn where (Property_Company_ID=currentcompany)
						If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
							Dim currentCompanyId As Integer = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.CurrentUserCompany
							If currentCompanyId <> 0 Then
								Dim wc = "BankAccount_Company_ID=" & currentCompanyId
								Me.Properties(bp).UserValidationRuleSQL = wc
							End If
						End If
				End Select
			Next
		End Sub

		''' Geocoding stuff

		Private Const CoordinateDegreeToKilometersRatio As Decimal = 111D

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub GetCoordinates(aci As BusinessObjects.ActionCallerInfo)
			' An empty selection does nothing.
			If aci.RelatedItemIDRange.Count = 0 Then Exit Sub

			Dim bo As BusinessItem = aci.GetCallingBusinessItem(False)
			If bo Is Nothing OrElse bo.Portal Is Nothing Then Exit Sub

			If TypeOf (bo) Is Account Then
				' A calling account is saved and unlocked first, so the query below reads its
				' current address.
				DirectCast(bo, Account).SaveAndUnlock()
			End If

			' Unlike OnSaveInternal, this request sends only street, house number, city and
			' country. No postal code or PO box is included.
			Dim q = "SELECT Account_ID, Account_BOID, Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID " &
				" FROM terpAccounts WHERE Account_ID IN (" & String.Join(", ", aci.RelatedItemIDRange) & ")"

			Dim customers = bo.Portal.GetTableNoCacheUpdate(q) 'do not update cache because only certain fields get queried

			Dim geocodingService = ContainerFactory.GetItem(Of IGeocodingService)(Nothing)

			Using dbs = bo.Portal.CreateDBScript

				' All requests are written in one transaction that commits when the script
				' executes after the loop.
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()

				For row As Integer = 0 To customers.RowCount - 1

					' Each row's ID and BOID together form the unique ID that the geocoding
					' request is keyed to.
					Dim customerUid = New Nortavex.ObjectModel.ItemUniqueId(customers.GetValueAsInt64(row, "Account_ID"), customers.GetValueAsInt64(row, "Account_BOID"))

					Dim data As New Nortavex.Business.Common.PostalAddress()
					data.Street = customers.GetValueAsString(row, "Account_Street")
					data.HouseNumber = customers.GetValueAsString(row, "Account_HouseNumber")
					data.City = customers.GetValueAsString(row, "Account_City")
					data.CountryName = bo.Portal.Cache.GetItemTextMedium(customers.GetValueAsInt64(row, "Account_Country_Dimension_ID"))
					Dim addressdata As New AddressData(data, customerUid)
					geocodingService.EnqueueGeocodingRequest(dbs, addressdata, GeocodingServicePriority.Default)

				Next

				dbs.Execute()
			End Using

			' The message confirms only that the requests were queued. The coordinates arrive
			' later.
			bo.ShowInformation("GeocodingQueued", "Prime", False, Nothing)

		End Sub

		Public Sub SetCoordinate(coordinate As System.Device.Location.GeoCoordinate) Implements IGeocodable.SetCoordinate
			' Nothing clears both coordinates, so the account is left with no position at all
			' rather than a partial one.
			If coordinate IsNot Nothing Then
				Properties("Account_Latitude").Value = coordinate.Latitude
				Properties("Account_Longitude").Value = coordinate.Longitude
			Else
				Properties("Account_Latitude").Value = Nothing
				Properties("Account_Longitude").Value = Nothing
			End If
		End Sub

		Protected Overrides Function GetGoogleMapsQueryProperties() As String()
			Return {"Street",
					"PostalCode",
					"Account_City",
					"Account_HouseNumber",
					"State",
					"Country_Dimension_ID"}
		End Function


#Region "SetAccountActive/SetAccountInactive"

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub SetActive(aci As BusinessObjects.ActionCallerInfo)
			Dim bo As BusinessItem = aci.GetCallingBusinessItem(False)
			' The action needs a calling item and at least one selected account.
			If bo Is Nothing OrElse aci.RelatedItemIDRange.Any() = False Then Exit Sub

			If TypeOf (bo) Is Account Then
				' Saving the calling account first keeps its pending edits from clashing with the
				' bulk update, which opens and saves each account again.
				DirectCast(bo, Account).SaveAndUnlock()
			End If

			SetAccountsActive(bo.Portal, aci.RelatedItemIDRange, True)
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub SetInactive(aci As BusinessObjects.ActionCallerInfo)
			Dim bo As BusinessItem = aci.GetCallingBusinessItem(False)
			If bo Is Nothing OrElse aci.RelatedItemIDRange.Any() = False Then Exit Sub
			If TypeOf (bo) Is Account Then
				DirectCast(bo, Account).SaveAndUnlock()
			End If

			' The query finds selected accounts that still have active campaign targets whose
			' subscription is pending or undefined.
			Dim q = "SELECT DISTINCT(CampaignTarget_Account_ID)" & vbCrLf &
				"FROM terpCampaignTargets " & vbCrLf &
				"WHERE CampaignTarget_Active = 1" & vbCrLf &
				"AND CampaignTarget_Account_ID IN (" & String.Join(", ", aci.RelatedItemIDRange) & ")" & vbCrLf &
				"AND CampaignTarget_SubscriptionStatus IN (" & CInt(Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetSubscriptionStatus.SubscriptionPending) & ", " & CInt(Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetSubscriptionStatus.Undefined) & ")"  'pending-status
			Dim t = bo.Portal.GetTableNoCacheUpdate(q)
			If t.RowCount > 0 Then

				Dim warning As New LocalizableMessage("AccountActiveCampaignTargets", "Account(s) [{accounts}] has active campaign subscriptions. Are you sure you want deactivate them?")
				' The warning lists those accounts by their cached display names, separated by
				' commas.
				warning.SetString("accounts", String.Join(",", t.GetTableRows().Select(Function(r) bo.Portal.Cache.GetItemTextMedium(r.AsInt64("CampaignTarget_Account_ID")))))
				' The question defaults to No. Answering No cancels the whole batch, so no account
				' is deactivated.
				Dim result = bo.Ask(Of OblaTec.BW2Browser.IInteractive)(YesNoResult.No, LocalizableMessageTranslator.Translate(warning), "Prime", False, Nothing, Nothing)
				If result = YesNoResult.No Then
					Exit Sub
				End If
			End If

			SetAccountsActive(bo.Portal, aci.RelatedItemIDRange, False)
		End Sub

		Private Shared Sub SetAccountsActive(accountPortal As BW2Browser.Portal,
		                                     ids As IEnumerable(Of Long),
		                                     isActive As Boolean)
			' The campaign-target update and the account save are queued in one transactional
			' script for each account. Finally closes the opened item even when the save throws.
			' An exception before Execute leaves the queued changes unexecuted.
			Dim proc = ContainerFactory.GetItem(Of ICampaignTargetActivationService)(Nothing)
			Using dbs = accountPortal.CreateTransactionalDBScript()
				For Each accountId In ids
					proc.SetAccountActive(dbs, accountId, isActive)
					Dim boAccount = dbs.Portal.OpenItem(accountId, BusinessItem.OpenStyle.Normal, Nothing)
					Try
						boAccount.Properties("Account_Active").Value = isActive
						boAccount.SaveAndCloseToDBScript(dbs, False)
					Finally
						BusinessItem.CloseItemIfOpen(boAccount)
					End Try
				Next
				dbs.Execute()
			End Using
		End Sub

#End Region


#Region "BrowseOnOsmMap"

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Async Sub BrowseOnOsmMap(aci As BusinessObjects.ActionCallerInfo)
			' An empty selection, or a caller without a portal, does nothing.
			If aci.RelatedItemIDRange.Count = 0 Then Exit Sub

			Dim bo As BusinessObjects.BusinessItem = aci.GetCallingBusinessItem(False)
			If bo Is Nothing OrElse bo.Portal Is Nothing Then Exit Sub

			Dim controller = ContainerFactory.GetItem(Of Nortavex.Business.Map.IOsmMapController)(Nothing)
			controller.Init(bo)
			' The map shows the selected accounts, and picking one opens that account. No extra
			' context actions are passed.
			Dim view = Await controller.GetMap(aci.RelatedItemIDRange,
			                                   Sub(accountId) bo.OpenItem(accountId, BusinessItem.OpenStyle.Normal, Nothing).Show(),
			                                   Nothing)
			' A map that could not be built is not shown.
			If view Is Nothing Then Exit Sub

			view.Show()
		End Sub

#End Region


#Region "AreaSeach"

		''' <summary>
		''' Search for addresses within a given area. The radius is entered in the area search wizard which is automatically
		''' opened when calling this action.  
		''' </summary>
		<CallableAction(CallableActionMode.None)>
		Public Async Sub AreaSearch()
			Dim latitude = Properties("Account_Latitude").ValueAsDecimal
			Dim longitude = Properties("Account_Longitude").ValueAsDecimal
			' Both coordinates at zero count as "no position", so a saved account without
			' geocoding cannot start a search.
			If ID = 0 OrElse (latitude = Decimal.Zero AndAlso longitude = Decimal.Zero) Then Exit Sub

			Dim boArea = CreateItem(Constants.Accounts.Objects.AreaSearchWizard.Guid, False)
			' The wizard supplies the radius in Runtime_Range. Closing it without OK ends the
			' search.
			If boArea.ShowDialog <> BusinessItem.BW2DialogResult.OK Then Exit Sub

			' The radius in kilometres becomes degrees at 111 km per degree. Example: 55.5 km
			' gives 0.5. The query then weighs latitude and longitude differences equally.
			Dim range As Decimal = boArea.Properties("Runtime_Range").ValueAsDecimal / CoordinateDegreeToKilometersRatio
			' Only active accounts match, and the current account itself matches at distance 0.
			' Rows with NULL coordinates drop out because the comparison yields no result in SQL.
			Dim q As String = "SELECT Account_ID" & vbCrLf &
				"FROM terpAccounts " & vbCrLf &
				"WHERE Account_Active=1 AND" & vbCrLf &
				"SQRT( SQUARE (" & CDBStr(latitude) & "-Account_Latitude)+SQUARE (" & CDBStr(longitude) & "-Account_Longitude)) < " & CDBStr(range)

			' The portal is held in a local so the code after the Await and the map callbacks all
			' use the same instance.
			Dim currentPortal = Portal
			Dim result = Await currentPortal.GetTableAsync(q)

			Dim accountIds = New List(Of Long)
			For row As Integer = 0 To result.RowCount - 1
				Dim accountId = result.GetValueAsInt64(row, "Account_ID")
				accountIds.Add(accountId)
			Next

			Dim controller = ContainerFactory.GetItem(Of Nortavex.Business.Map.IOsmMapController)(Nothing)
			controller.Init(currentPortal.Application.StartItem)
			' This context action adds the clicked map item to the route plan and runs the call
			' synchronously.
			Dim addToSalesTrip As New Nortavex.Controls.Map.OsmMapContextAction With {
				.Caption = currentPortal.Application.StartItem.GetCaptionByKey("AddToSalesTrip"),
				.Icon = currentPortal.Images.GetImage("ClbAddressSalesTrip"),
				.Action = Sub(mapItem) AddToRoutePlan(currentPortal, {mapItem.Id}).RunSync()
			}
			' The map is built from the accounts found, and picking one opens it through the
			' captured portal.
			Dim view = Await controller.GetMap(accountIds,
			                                   Sub(accountId) currentPortal.OpenItem(accountId, BusinessItem.OpenStyle.Normal, Nothing).Show(),
			                                   {addToSalesTrip})
			If view Is Nothing Then Exit Sub

			view.Show()
		End Sub

#End Region

	End Class
End Namespace
