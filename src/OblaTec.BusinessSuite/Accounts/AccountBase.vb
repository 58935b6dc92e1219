' Adds account behaviour to the business object. It fills the shared actions menu with
' property-change and security-setting relation entries, and it keeps the discount
' financial-account fields in step with their segregated-account flags. It also offers callable
' actions for an address search dialog, for a map route of up to ten selected accounts, and for
' appending accounts to an active sales route plan. OnAddActionsMenu and OnSharedActionInvoke work
' as a pair: entries placed under the security-settings menu are routed back to
' ItemRelationActionInvoked. The route actions read account and plan rows with direct SQL, and the
' plan action writes its new items in a single database script transaction.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Common
Imports Nortavex.Business.Constants

Namespace Accounts
Public Class AccountBase
	Inherits AccountRelatedBase

	''' <summary>
	''' Property-change entries are added only when the menu has a "propertychange" key. The
	''' argument-less PropertyChangeActionInfo instances sit between groups of properties in the
	''' list. The security-settings submenu is removed for users who are neither admin nor in the
	''' given role. Otherwise one relation action is added per member of the security-setting object
	''' group, ordered by code.
	''' </summary>
	Public Shared Sub OnAddActionsMenu(ByVal sharedactions As BW2Browser.BusinessObjects.SharedActions, ByVal ItemID As Long, ByVal boi As BW2Browser.Infos.BusinessObjectInfo)
		If (sharedactions.MenuItem.KeyExists("propertychange")) Then
			sharedactions.AddPropertyChangeActions(sharedactions.MenuItem("propertychange"), ItemID, boi, New BW2Browser.Tools.PropertyChangeActionInfo() {New BW2Browser.Tools.PropertyChangeActionInfo("Account_Type_Dimension_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Sales_Status_Dimension_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Purchase_Status_Dimension_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False), New BW2Browser.Tools.PropertyChangeActionInfo(), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Sales_Taxcode_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Purchase_Taxcode_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False), New BW2Browser.Tools.PropertyChangeActionInfo(), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Language_Dimension_ID", CType(2, BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode), False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Territory_Dimension_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Sales_Personnel_ID", CType(0, BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode), False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Support_Personnel_ID", CType(0, BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode), False), New BW2Browser.Tools.PropertyChangeActionInfo(), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Priority_Dimension_ID", CType(2, BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode), False), New BW2Browser.Tools.PropertyChangeActionInfo("Account_Flag_Dimension_ID", CType(2, BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode), False)})
		End If

		' The group lookup runs before the role check, so it happens even when the submenu is
		' removed afterwards.
		Dim securitysettingbgi As OblaTec.BW2Browser.Infos.BusinessObjectGroupInfo = boi.Portal.ConfigurationInfo.BusinessObjectGroupInfos("9d300de9-c7ac-466d-bcea-9c47c6ddcd4f")

		Dim menuitem As BW2Browser.Tools.MenuItem = sharedactions.MenuItem.FindMenuItem("ItemSecuritySettings")
		' Removal needs all three conditions. Being in the role or being admin is enough to keep
		' the submenu.
		If menuitem IsNot Nothing AndAlso Not boi.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") AndAlso Not boi.Portal.User.IsAdmin Then
			menuitem.Enabled = False
			menuitem.Remove()
			' Clearing the reference makes the following block skip adding relation actions.
			menuitem = Nothing
		End If

		If menuitem IsNot Nothing Then
			'allow assignment of user roles, ...
			Dim groupmembers As BusinessObjectInfo() = securitysettingbgi.Members
			' GetUpperBound(0) is the last index, so keys gets one slot per member. An empty group
			' gives an upper bound of -1 and an empty array.
			Dim keys As String() = New String(groupmembers.GetUpperBound(0)) {}

			For i As Integer = 0 To keys.GetUpperBound(0)
				keys(i) = groupmembers(i).Code
			Next

			' Sorts keys and reorders groupmembers the same way, so the menu lists members by
			' Code. For example, codes C, A, B yield members in the order A, B, C.
			Array.Sort(keys, groupmembers)

			For Each gmi As BusinessObjectInfo In groupmembers
				' Each action is tied to the browse GUID of the member's related-item property and
				' to the member's own GUID.
				AddSharedItemRelationAction(sharedactions, menuitem, ItemID, boi, gmi.PropertyInfos("ItemSecuritySetting_Related_Item_ID").BrowseGUID, gmi.GUID, Nothing)
			Next
		End If
	End Sub

	''' <summary>
	''' Sets the initial read-only state of both discount financial-account fields from their
	''' segregated-account flags. OnPropertyChanged keeps them updated afterwards.
	''' </summary>
	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()

		Properties("Account_Sales_Discount_FinancialAccount_ID").ReadOnly = Not CBool(Properties("Account_Sales_Discount_SegregatedAccount").Value)
		Properties("Account_Purchase_Discount_FinancialAccount_ID").ReadOnly = Not CBool(Properties("Account_Purchase_Discount_SegregatedAccount").Value)
	End Sub

	''' <summary>
	''' When a segregated-account flag is True, the matching financial-account field becomes
	''' editable and required. When it is False, the field becomes read-only and optional and is
	''' reset to 0. Other property names get only the base handling.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)

		Select Case sender.Name
			Case "Account_Sales_Discount_SegregatedAccount"
				Properties("Account_Sales_Discount_FinancialAccount_ID").ReadOnly = Not CBool(Properties("Account_Sales_Discount_SegregatedAccount").Value)
				Properties("Account_Sales_Discount_FinancialAccount_ID").RequiresValue = CBool(Properties("Account_Sales_Discount_SegregatedAccount").Value)

				If Not CBool(Properties("Account_Sales_Discount_SegregatedAccount").Value) Then
					' Resetting to 0 clears any account chosen while the flag was set, so no value
					' stays behind a read-only field.
					Properties("Account_Sales_Discount_FinancialAccount_ID").Value = 0
				End If

			Case "Account_Purchase_Discount_SegregatedAccount"
				Properties("Account_Purchase_Discount_FinancialAccount_ID").ReadOnly = Not CBool(Properties("Account_Purchase_Discount_SegregatedAccount").Value)
				Properties("Account_Purchase_Discount_FinancialAccount_ID").RequiresValue = CBool(Properties("Account_Purchase_Discount_SegregatedAccount").Value)

				If Not CBool(Properties("Account_Purchase_Discount_SegregatedAccount").Value) Then
					Properties("Account_Purchase_Discount_FinancialAccount_ID").Value = 0
				End If
		End Select
	End Sub

	''' <summary>
	''' Only item-relation keys whose full key contains the security-settings segment go to
	''' ItemRelationActionInvoked, which matches the entries OnAddActionsMenu adds. Both comparisons
	''' ignore case. Every other action is passed to the base class handler through reflection.
	''' </summary>
	Public Shared Sub OnSharedActionInvoke(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal ActionMenuItem As BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)
		If ActionMenuItem.Key.StartsWith("itemrelation:", StringComparison.InvariantCultureIgnoreCase) AndAlso ActionMenuItem.FullKey.IndexOf(".itemsecuritysettings.", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
			ItemRelationActionInvoked(ItemID, boi, ActionMenuItem)
		Else
			BW2Browser.Tools.ReflectionInfo.InvokeBaseClass()
		End If
	End Sub

	''' <summary>
	''' After the base adds the relation to the script, the account's item-security flag is set to
	''' True. Adding any relation therefore marks the account as security-active.
	''' </summary>
	Public Overrides Sub AddRelationToDBScipt(dbs As DBScript, firstRelationPropertyName As String, secondRelationPropertyName As String, relationItemGuid As String, tagIds() As Long, propertiesWithValues As Dictionary(Of String, Object))
		MyBase.AddRelationToDBScipt(dbs, firstRelationPropertyName, secondRelationPropertyName, relationItemGuid, tagIds, propertiesWithValues)
		Properties("Account_ItemSecurityActive").Value = True

	End Sub

	''' <summary>
	''' Opens an address search dialog pre-filled from this account, then runs the duplicate check
	''' on the last name. If no search providers are available, it only shows a message and returns,
	''' so the duplicate check is skipped.
	''' </summary>
	<CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
	Public Sub GetSearchData()
		If Not OblaTec.BusinessSuite.Accounts.AccountSearch.CheckSearchProviders() Then
			MsgBox("NoAddressSearchProviders", "Prime", BW2Browser.Forms.MessageBoxStyle.Information, CType(0, BW2Browser.Forms.MessageBoxButtonStyle), Nothing, "")
			Return
		End If

		Dim itm As BusinessItem = Nothing

		Try
			'the suborbinate Account object will be deleted by Finally action 
			itm = CreateItem("cc4defb4-f56d-47ca-b0e8-3e8b94b65735", False)
			' AutoDispose stays off while the dialog is open. It is turned back on in Finally just
			' before Close, so the helper item is closed whether ShowDialog returns or throws.
			itm.AutoDispose = False

			itm.Properties("Account_LastName").ManagedValue = Properties("Account_LastName").Value
			itm.Properties("Account_FirstName").ManagedValue = Properties("Account_FirstName").Value
			itm.Properties("Account_City").ManagedValue = Properties("Account_City").Value
			itm.Properties("Account_PostalCode").ManagedValue = Properties("Account_PostalCode").Value
			itm.Properties("Account_Street").ManagedValue = Properties("Account_Street").Value
			itm.Properties("Account_HouseNumber").ManagedValue = Properties("Account_HouseNumber").Value

			Dim phone As String = CStr(Properties("Account_Phone2").Value)
			' Phone2 takes precedence. Phone1 is used only when Phone2 converts to an empty
			' string.
			If phone = "" Then phone = CStr(Properties("Account_Phone1").Value)

			itm.Properties("Account_Phone").ManagedValue = phone

			itm.ShowDialog()
		Finally
			If Not itm Is Nothing Then
				itm.AutoDispose = True
				itm.Close()
			End If
		End Try

		CheckDuplicates(Properties("Account_LastName"))
	End Sub

	Public Overrides Sub MoveRelationsTo()
		MoveRelationsTo("995837f1-b13f-4010-aef1-85d6b56b8797", 0, "", "")
	End Sub

	''' <summary>
	''' Opens a map route for the selected accounts. Up to 10 IDs are accepted, more throw a
	''' localizable exception, and an empty selection does nothing. The first selected ID becomes
	''' the start, the last becomes the destination, and every other row becomes a waypoint in query
	''' row order. For example, selection 5, 9, 7 gives start 5, waypoints [9] and destination 7.
	''' With a single ID it matches endID first, so it becomes the destination and the start stays
	''' Nothing.
	''' </summary>
	<CallableAction(BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
	Public Shared Sub ShowAddressesOnGoogleMap(aci As ActionCallerInfo)

		If aci.RelatedItemIDRange.Length > 0 Then
			If aci.RelatedItemIDRange.Length > 10 Then
				'Das Limit ist nicht überschreitbar.
				Throw New Nortavex.LocalizableException("GoogleMapWaypointsLimitExceeded", "The maximum number of documents for map route exceeded. The number is limited to 10.")
			End If
			' Builds the IN list from the selected IDs; for example, 5, 9, 7 gives IN (5, 9, 7).
			Dim sql = $"SELECT Account_ID, Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID " &
					  $" FROM terpAccounts " &
					  $" WHERE Account_ID IN ({String.Join(", ", aci.RelatedItemIDRange)})"
			Dim tbl = aci.GetCallingBusinessItem(False).Portal.GetTable(sql)
			If tbl IsNot Nothing AndAlso tbl.RowCount >= 1 Then

				Dim startID, endID As Long
				startID = aci.RelatedItemIDRange.First
				endID = aci.RelatedItemIDRange.Last
				Dim waypoints As New List(Of PostalAddress)
				Dim finalDestination, starting As PostalAddress
				Dim addressInfo As PostalAddress
				finalDestination = Nothing
				starting = Nothing
				For r = 0 To tbl.RowCount - 1
					Dim accountID As Long = CLng(tbl.GetValue(r, "Account_ID"))
					addressInfo = New PostalAddress
					addressInfo.Street = CStr(tbl.GetValue(r, "Account_Street"))
					addressInfo.HouseNumber = CStr(tbl.GetValue(r, "Account_HouseNumber"))
					addressInfo.City = CStr(tbl.GetValue(r, "Account_City"))
					' The country is stored as a dimension ID, and its medium text from the portal
					' cache is used as the country name.
					addressInfo.CountryName = aci.GetCallingBusinessItem(False).Portal.Cache.GetItemTextMedium(CLng(tbl.GetValue(r, "Account_Country_Dimension_ID")))

					If accountID = endID Then
						finalDestination = addressInfo
					ElseIf accountID = startID Then
						starting = addressInfo
					Else
						waypoints.Add(addressInfo)
					End If
				Next


				Dim provider As New Nortavex.Connectivity.Google.Maps.GoogleMapsRouteProvider
				' Process.Start opens the URI built by the route provider with the system's
				' default handler.
				Process.Start(provider.GetGoogleMapsUri(starting, finalDestination, waypoints))
			End If
		End If
	End Sub

	''' <summary>
	''' Shared-action entry point. It takes the portal and the selected IDs from the caller info and
	''' awaits the public overload.
	''' </summary>
	<CallableAction(BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
	Public Shared Async Sub AddToRoutePlan(ByVal aci As ActionCallerInfo)
		Await AccountBase.AddToRoutePlan(aci.GetCallingBusinessItem(False).Portal, aci.RelatedItemIDRange)

	End Sub

	''' <summary>
	''' Rejects more than 10 items, then browses for a sales route plan limited to active statuses.
	''' A result of 0 ends without changes; any other ID gets the items appended. An empty sequence
	''' does nothing. The items sequence is enumerated several times, by Any, by Count and again
	''' later.
	''' </summary>
	Public Shared Async Function AddToRoutePlan(ByVal portal As BW2Browser.Portal, ByVal items As IEnumerable(Of Long)) As Task
		If items.Any Then
			If items.Count > 10 Then
				'Das Limit ist nicht überschreitbar.
				Throw New Nortavex.LocalizableException("GoogleMapWaypointsLimitExceeded", "The maximum number of documents for map route exceeded. The number is limited to 10.")
			End If

			'get an existing plan from today
			Dim strFilter As String = "SalesRoutePlan_Status_Dimension_ID IN ([{GetDimensionIds(routeplanstatusactive)}])"
			Dim routeplanId As Long = portal.Application.StartItem.Browse(Nortavex.Business.Constants.Sales.Objects.SalesTrip.Guid, 0, strFilter, "")
			If routeplanId = 0 Then
				Return
			End If
			Await AccountBase.AddToRoutePlan(portal, items, routeplanId)
		End If

	End Function

	''' <summary>
	''' Appends accounts to a route plan. It reads the plan's highest node order and item count, and
	''' rejects the call if existing plus new items exceed 10. Each new item then gets the next
	''' order number. For example, 3 existing items with orders up to 3 plus 2 new accounts make 5
	''' in total, with new orders 4 and 5.
	''' </summary>
	Private Shared Async Function AddToRoutePlan(ByVal portal As BW2Browser.Portal, ByVal items As IEnumerable(Of Long), ByVal routePlanId As Long) As Task

		Dim sql As String = $"SELECT MAX(SalesRoutePlanItem_NodeOrder) AS NodeOrder, Count(1) AS [Count] " &
											 $" FROM terpSalesRoutesPlansItems " &
											 $" WHERE SalesRoutePlanItem_SalesRoutePlan_ID = {routePlanId}"
		Dim tbl = portal.GetTable(sql)
		Dim count As Integer = 0
		Dim HighestNodeOrder As Decimal = 0D
		' An aggregate query without GROUP BY returns one row even for a plan that has no items
		' yet.
		If tbl.RowCount > 0 Then
			count = tbl.GetValueAsInt32(0, "Count")
			HighestNodeOrder = tbl.GetValueAsDecimal(0, "NodeOrder")
		End If
		'been warned, dont wanna pay penalty for google map
		If items.Count + count > 10 Then
			'Das Limit ist nicht überschreitbar.
			Throw New Nortavex.LocalizableException("GoogleMapWaypointsLimitExceeded", "The maximum number of documents for map route exceeded. The number is limited to 10.")
		End If
		HighestNodeOrder += 1
		Dim parentItem As BusinessItem = Nothing
		Dim newTripItem As BusinessItem = Nothing
		Try
			parentItem = portal.OpenItem(routePlanId, Nortavex.Business.Constants.Sales.Objects.SalesTrip.Id, BusinessItem.OpenStyle.OpenReadOnly)
			' All new items go into one script framed by a begin-transaction and a
			' commit-on-execute. Nothing is written until Execute runs them together.
			Using dbs As DBScript = portal.CreateDBScript()
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()
				For Each accountId In items


					' Each item is created under the plan, which is opened read-only, and is saved
					' only into the script. The variable is reused for every item.
					newTripItem = parentItem.CreateItem(Nortavex.Business.Constants.Sales.Objects.SalesTripItem.Guid, False)
					newTripItem.Properties("SalesRoutePlanItem_NodeOrder").Value = HighestNodeOrder
					newTripItem.Properties("SalesRoutePlanItem_Account_ID").Value = accountId
					newTripItem.SaveAndCloseToDBScript(dbs, False)
					HighestNodeOrder += 1D
				Next
				dbs.Execute()
			End Using
		Finally
			' Only items still open are closed, since SaveAndCloseToDBScript can already have
			' closed the last trip item.
			If parentItem IsNot Nothing AndAlso Not parentItem.IsClosed Then
				parentItem.Close()
			End If
			If newTripItem IsNot Nothing AndAlso Not newTripItem.IsClosed Then
				newTripItem.Close()
			End If
		End Try

	End Function
End Class

End Namespace
