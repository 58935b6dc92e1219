' Holds one process-wide cache of the current user's companies and company sites, each with six
' merged permission flags, plus the user's currently selected company and site. Update loads four
' queries, builds fresh dictionaries under a lock and then replaces the fields with them. The
' constructor runs an initial Update that also derives the default company and site. When the
' registry flag is on, item-created, item-updated and item-delete events for the user's personnel
' record or personnel-company links trigger another Update. When the flag is off, the list queries
' return Nothing and every permission check returns False.
Namespace KnowledgeDesktopUtils
Public NotInheritable Class CurrentCompanySelectorCache

	#Region "private variables"

	''' <summary>
	''' Maps company ID to permissions merged across all rows for that company. After Update it
	''' always holds key 0 with every flag set.
	''' </summary>
	Private companies As New Dictionary(Of Int32, CompanyPermissions)
	''' <summary>
	''' Same as companies but keyed by company site ID, with key 0 always present after Update.
	''' </summary>
	Private sites As New Dictionary(Of Int32, CompanyPermissions)
	''' <summary>
	''' Maps company ID to its distinct site IDs. After Update every company's list, including
	''' company 0, contains site 0.
	''' </summary>
	Private companySites As New Dictionary(Of Int32, List(Of Int32))
	''' <summary>
	''' Holds IDs of personnel-company link rows seen so far. The delete and change handlers use it
	''' to decide whether a reload is needed. IDs are added across Updates and the list is never
	''' replaced.
	''' </summary>
	Private personnelCompanyPermissions As New List(Of Int64)

	''' <summary>
	''' The default company and site are only reassigned by Update(True), which the constructor
	''' calls.
	''' </summary>
	Private defaultCompanyId As Integer
	Private defaultCompanySiteId As Integer
	''' <summary>
	''' Language used for company and site name lookups. Each Update refreshes it.
	''' </summary>
	Private m_LanguageId As Integer

	''' <summary>
	''' These business object IDs are resolved from GUIDs only when the cache is enabled and are
	''' compared with boi.ID in the event handlers. Otherwise they stay 0.
	''' </summary>
	Private employeeBoid As Int64
	Private employeePermissionsBoid As Int64

	#End Region

	#Region "constructors"

	''' <summary>
	''' ExecutionAndPublication runs the private constructor once, even if several threads ask for
	''' Instance at the same time.
	''' </summary>
	Private Shared ReadOnly _instance As New Lazy(Of CurrentCompanySelectorCache)(Function() New CurrentCompanySelectorCache(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)
	Private Sub New()
		' The registry flag decides whether the cache is enabled. Defaults are computed in both
		' branches.
		If BW2Browser.Portal.CurrentInstance.RegistryEntryBoolean("632cd280-fff8-4a6d-be32-6b500480863d") Then
			m_enabled = True
			m_LanguageId = BW2Browser.Portal.CurrentInstance.User.CurrentLanguageNumber

			employeeBoid = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("704b5049-e657-4d8e-8328-d6d6e0141384")
			employeePermissionsBoid = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("1eea5e5e-c039-41aa-8b21-892289bde186")

			' to ensure that defaultCompanyId and defaultCompanySiteId are not 0
			Me.Update(True)

			' reset Current company and site
			m_currentUserCompany = defaultCompanyId
			m_currentUserCompanySite = defaultCompanySiteId

			' Handlers are only attached when enabled. The singleton is never disposed, so they
			' are never removed.
			AddHandler BW2Browser.Portal.CurrentInstance.Application.ItemUpdated, AddressOf Application_ItemChanged
			AddHandler BW2Browser.Portal.CurrentInstance.Application.ItemCreated, AddressOf Application_ItemCreated
			AddHandler BW2Browser.Portal.CurrentInstance.Application.ItemDelete, AddressOf Application_ItemDelete

		Else
			m_enabled = False

			Me.Update(True)

			' set Current company and site
			m_currentUserCompany = defaultCompanyId
			m_currentUserCompanySite = defaultCompanySiteId
		End If
	End Sub

	#End Region

	#Region "Public"

	Public Shared ReadOnly Property Instance As CurrentCompanySelectorCache
		Get
			Return _instance.Value
		End Get
	End Property

	Private m_enabled As Boolean
	Public ReadOnly Property Enabled As Boolean
		Get
			Return m_enabled
		End Get
	End Property

	#Region "Event management"

	''' <summary>
	''' A new link row's ID is not yet in personnelCompanyPermissions, so the database is asked
	''' whether the row belongs to the current user before reloading.
	''' </summary>
	Private Sub Application_ItemCreated(ByVal ItemID As Int64, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
		Try
			If employeePermissionsBoid = boi.ID Then
				Dim newID = BW2Browser.Portal.CurrentInstance.GetTableNoCacheUpdate("Select 1 FROM [terpPersonnelsCompanies] WHERE [PersonnelCompany_ID]=" & ItemID.ToString & " AND [PersonnelCompany_Personnel_ID]=" & BW2Browser.Portal.CurrentInstance.User.ID.ToString)
				If newID.RowCount > 0 Then
					Update()
				End If
			End If
		Catch ex As Exception
			' Exceptions are logged and swallowed so a failed reload does not reach the code that
			' raised the application event.
			BW2Browser.Portal.CurrentInstance.Trace.Log(ex, Me)
		End Try
	End Sub

	Private Sub Application_ItemDelete(ByVal ItemID As Int64, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
		Try
			' A deleted link causes a reload only if it was one of the current user's known links.
			If employeePermissionsBoid = boi.ID AndAlso personnelCompanyPermissions.Contains(ItemID) Then
				Update()
			End If
		Catch ex As Exception
			BW2Browser.Portal.CurrentInstance.Trace.Log(ex, Me)
		End Try
	End Sub

	Private Sub Application_ItemChanged(ByVal ItemID As Int64, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
		Try
			If employeeBoid = boi.ID Then
				' A personnel item causes a reload only when its ID equals the current user's ID.
				If ItemID = BW2Browser.Portal.CurrentInstance.User.ID Then
					Update()
				End If
			ElseIf employeePermissionsBoid = boi.ID AndAlso personnelCompanyPermissions.Contains(ItemID) Then
				Update()
			End If
		Catch ex As Exception
			BW2Browser.Portal.CurrentInstance.Trace.Log(ex, Me)
		End Try
	End Sub

	#End Region

	Private m_currentUserCompany As Int32
	Public Property CurrentUserCompany As Int32
		Get
			Return m_currentUserCompany
		End Get
		Set(value As Int32)
			' Changing the company clears the site, so a stale site from another company is not
			' kept. For example, company 5 with site 12, then setting company 7, leaves site 0.
			' Setting company 5 again leaves site 12 unchanged.
			If m_currentUserCompany <> value Then
				m_currentUserCompanySite = 0
			End If
			m_currentUserCompany = value
		End Set
	End Property

	Private m_currentUserCompanySite As Int32
	Public Property CurrentUserCompanySite As Int32
		Get
			Return m_currentUserCompanySite
		End Get
		Set(value As Int32)
			' The site is stored as given, without checking it against companySites.
			m_currentUserCompanySite = value
		End Set
	End Property

	''' <summary>
	''' Rebuilds all permission data for the current user. With initial True it also recomputes the
	''' defaults. Later assignments override earlier ones in this order: personnel rows with a site,
	''' personnel rows without a site, then the single-company rule.
	''' </summary>
	Private Sub Update(Optional initial As Boolean = False)
		' Reset dictionaries
		Dim companies As New Dictionary(Of Int32, CompanyPermissions)
		Dim sites As New Dictionary(Of Int32, CompanyPermissions)
		Dim companySites As New Dictionary(Of Int32, List(Of Int32))

		m_LanguageId = BW2Browser.Portal.CurrentInstance.User.CurrentLanguageNumber

		' reset the defaultCompanyId and defaultCompanySiteId
		' to ensure that these fields always match the ones that are assigned to the current user
		If initial Then
			defaultCompanyId = 0
			defaultCompanySiteId = 0
		End If

		' The queries are, in order: the user's links with a fixed site; links without a site,
		' widened to every site of the company by the LEFT JOIN; the user's own personnel company
		' with a site; and that company without a site, widened the same way. Every query keeps
		' only active companies.
		Dim tables = BW2Browser.Portal.CurrentInstance.GetTables(
				{
					"SELECT [PersonnelCompany_ID], [PersonnelCompany_Company_ID], [PersonnelCompany_CompanySite_ID], [PersonnelCompany_Purchase], [PersonnelCompany_Sales], [PersonnelCompany_Financials], [PersonnelCompany_Warehouses], [PersonnelCompany_Debtors], [PersonnelCompany_Creditors] FROM [terpPersonnelsCompanies] INNER JOIN [terpCompanies] ON [PersonnelCompany_Company_ID]=[Company_ID] WHERE [Company_Active]=1 AND [PersonnelCompany_CompanySite_ID] IS NOT NULL AND [PersonnelCompany_Personnel_ID]=" & BW2Browser.Portal.CurrentInstance.User.ID.ToString,
					"SELECT [PersonnelCompany_ID], [PersonnelCompany_Company_ID], [CompanySite_ID], [PersonnelCompany_Purchase], [PersonnelCompany_Sales], [PersonnelCompany_Financials], [PersonnelCompany_Warehouses], [PersonnelCompany_Debtors], [PersonnelCompany_Creditors] FROM [terpPersonnelsCompanies] LEFT JOIN [terpCompaniesSites] ON [CompanySite_Company_ID]=[PersonnelCompany_Company_ID] INNER JOIN [terpCompanies] ON [PersonnelCompany_Company_ID]=[Company_ID] WHERE [Company_Active]=1 AND [PersonnelCompany_CompanySite_ID] IS NULL AND [PersonnelCompany_Personnel_ID]=" & BW2Browser.Portal.CurrentInstance.User.ID.ToString,
					"SELECT [Personnel_Company_ID], [Personnel_CompanySite_ID] FROM [terpPersonnels] INNER JOIN [terpCompanies] ON [Personnel_Company_ID]=[Company_ID] WHERE [Company_Active]=1 AND [Personnel_CompanySite_ID] IS NOT NULL AND [Personnel_ID]=" & BW2Browser.Portal.CurrentInstance.User.ID.ToString,
					"SELECT [Personnel_Company_ID], [CompanySite_ID] FROM [terpPersonnels] LEFT JOIN [terpCompaniesSites] ON [CompanySite_Company_ID]=[Personnel_Company_ID]  INNER JOIN [terpCompanies] ON [Personnel_Company_ID]=[Company_ID] WHERE [Company_Active]=1 AND [Personnel_CompanySite_ID] IS NULL AND [Personnel_ID]=" & BW2Browser.Portal.CurrentInstance.User.ID.ToString
			   }
			)
		Dim tPersonnels_Companies = tables(0)
		Dim tPersonnels_Companies_noSites = tables(1)
		Dim tPersonnels = tables(2)
		Dim tPersonnels_noSites = tables(3)

		Dim i As CompanyPermissions

		' The new dictionaries are built in locals and assigned at the end, so the fields are
		' replaced whole and never seen half-filled.
		SyncLock Me
			' Company | Sites for specific company assigned
			For row As Integer = 0 To tPersonnels_Companies.RowCount - 1
				Dim CompanyID As Int32 = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Company_ID"), Int32)
				Dim CompanySiteID As Int32 = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_CompanySite_ID"), Int32)
				Dim bPurchase As Boolean = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Purchase"), Boolean)
				Dim bSales As Boolean = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Sales"), Boolean)
				Dim bFinancials As Boolean = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Financials"), Boolean)
				Dim bWarehouses As Boolean = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Warehouses"), Boolean)
				Dim bCreditors As Boolean = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Creditors"), Boolean)
				Dim bDebtors As Boolean = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_Debtors"), Boolean)
				Dim PersonnelCompanyId As Int32 = CType(tPersonnels_Companies.GetValue(row, "PersonnelCompany_ID"), Int32)

				' Separate CompanyPermissions instances go into companies and sites because
				' AddCompanyPermissions edits the stored instance when merging. A shared instance
				' would carry site merges into the company entry.
				i = New CompanyPermissions(bPurchase, bSales, bFinancials, bWarehouses, bDebtors, bCreditors)
				' Flags are OR-merged. If company 3 arrives once with Sales False and once with
				' Sales True, the stored Sales is True.
				AddCompanyPermissions(companies, CompanyID, i)

				i = New CompanyPermissions(bPurchase, bSales, bFinancials, bWarehouses, bDebtors, bCreditors)
				AddCompanyPermissions(sites, CompanySiteID, i)

				' add Site to company
				AddSiteToCompany(companySites, CompanyID, CompanySiteID)

				AddPersonnelCompanyId(personnelCompanyPermissions, PersonnelCompanyId)
			Next

			' Company sites for all companies
			For row As Integer = 0 To tPersonnels_Companies_noSites.RowCount - 1
				Dim CompanyID As Int32 = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Company_ID"), Int32)
				Dim CompanySiteID As Int32 = CType(tPersonnels_Companies_noSites.GetValue(row, "CompanySite_ID"), Int32)
				Dim bPurchase As Boolean = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Purchase"), Boolean)
				Dim bSales As Boolean = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Sales"), Boolean)
				Dim bFinancials As Boolean = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Financials"), Boolean)
				Dim bWarehouses As Boolean = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Warehouses"), Boolean)
				Dim bCreditors As Boolean = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Creditors"), Boolean)
				Dim bDebtors As Boolean = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_Debtors"), Boolean)
				Dim PersonnelCompanyId As Int32 = CType(tPersonnels_Companies_noSites.GetValue(row, "PersonnelCompany_ID"), Int32)

				i = New CompanyPermissions(bPurchase, bSales, bFinancials, bWarehouses, bDebtors, bCreditors)
				AddCompanyPermissions(companies, CompanyID, i)

				i = New CompanyPermissions(bPurchase, bSales, bFinancials, bWarehouses, bDebtors, bCreditors)
				AddCompanyPermissions(sites, CompanySiteID, i)

				' add Site to company
				AddSiteToCompany(companySites, CompanyID, CompanySiteID)

				AddPersonnelCompanyId(personnelCompanyPermissions, PersonnelCompanyId)
			Next

			' Company from Personnels/terpCompanies
			For row As Integer = 0 To tPersonnels.RowCount - 1
				Dim CompanyID As Int32 = CType(tPersonnels.GetValue(row, "Personnel_Company_ID"), Int32)
				Dim CompanySiteID As Int32 = CType(tPersonnels.GetValue(row, "Personnel_CompanySite_ID"), Int32)
				' Company 0 gets no permissions here, but with initial True the defaults are still
				' taken from the row.
				If CompanyID <> 0 Then
					' add companySite (if the defaultCompanySiteId has not the correct value
					i = New CompanyPermissions(True, True, True, True, True, True)
					AddCompanyPermissions(companies, CompanyID, i)

					i = New CompanyPermissions(True, True, True, True, True, True)
					AddCompanyPermissions(sites, CompanySiteID, i)

					AddSiteToCompany(companySites, CompanyID, CompanySiteID)
				End If
				' If there are several rows, the last one sets the defaults.
				If initial Then
					defaultCompanyId = CompanyID
					defaultCompanySiteId = CompanySiteID
				End If
			Next

			' Company and siteID when no Site is assigned
			For row As Integer = 0 To tPersonnels_noSites.RowCount - 1
				Dim CompanyID As Int32 = CType(tPersonnels_noSites.GetValue(row, "Personnel_Company_ID"), Int32)
				Dim CompanySiteID As Int32 = CType(tPersonnels_noSites.GetValue(row, "CompanySite_ID"), Int32)
				If CompanyID <> 0 Then
					' add companySite (if the defaultCompanySiteId has not the correct value
					i = New CompanyPermissions(True, True, True, True, True, True)
					AddCompanyPermissions(companies, CompanyID, i)

					i = New CompanyPermissions(True, True, True, True, True, True)
					AddCompanyPermissions(sites, CompanySiteID, i)

					AddSiteToCompany(companySites, CompanyID, CompanySiteID)
				End If
			Next

			' A personnel row without a fixed site overrides the default company with this table's
			' Personnel_Company_ID and clears the default site.
			If tPersonnels_noSites.RowCount > 0 Then
				If initial Then
					defaultCompanyId = CType(tPersonnels_noSites.GetValue("Personnel_Company_ID"), Int32)
					defaultCompanySiteId = 0
				End If
			End If

			' if nothing worked set the defaultCompanyId when there is only one company assigned
			If initial Then
				' This runs before the key 0 entries are added, so the counts cover only real
				' companies and sites. For example, companies {4} with companySites {4: [9]} gives
				' default company 4 and site 9.
				If companies.Count = 1 Then
					defaultCompanyId = companies.Keys(0)
				End If
				' if defaultCompanyID has been changed search defaultCompanySiteID
				Dim tempSites As List(Of Integer)
				If companySites.ContainsKey(defaultCompanyId) Then
					tempSites = companySites(defaultCompanyId)
					If tempSites.Count = 1 Then
						defaultCompanySiteId = tempSites(0)
					End If
				Else
					' If the default company has no site list, the default site is reset to 0.
					defaultCompanySiteId = 0
				End If
			End If

			' Company 0 and site 0 are added with every flag set, so permission checks for ID 0
			' pass for any recognized role.
			i = New CompanyPermissions(True, True, True, True, True, True)
			AddCompanyPermissions(companies, 0, i)

			i = New CompanyPermissions(True, True, True, True, True, True)
			AddCompanyPermissions(sites, 0, i)

			' Every company list gets site 0, and company 0 ends up with the list [0].
			For Each CompanyID As Integer In companies.Keys
				AddSiteToCompany(companySites, CompanyID, 0)
			Next

			Me.companies = companies
			Me.sites = sites
			Me.companySites = companySites

		End SyncLock
	End Sub

	''' <summary>
	''' The Int32 ID is widened to Int64 for both Contains and Add. Duplicates are ignored.
	''' </summary>
	Private Sub AddPersonnelCompanyId(ByVal list As List(Of Int64), ByVal newId As Int32)
		If Not list.Contains(newId) Then
			list.Add(newId)
		End If
	End Sub

	''' <summary>
	''' Creates the company's list on first use, then appends the site only if it is not already
	''' present.
	''' </summary>
	Private Sub AddSiteToCompany(companySites As Dictionary(Of Int32, List(Of Int32)), ByVal CompanyId As Int32, ByVal SiteId As Int32)
		If companySites.ContainsKey(CompanyId) Then
			Dim tempSites As List(Of Int32) = companySites(CompanyId)
			If Not tempSites.Contains(SiteId) Then
				tempSites.Add(SiteId)
			End If
		Else
			Dim tempSites As New List(Of Int32)
			tempSites.Add(SiteId)
			companySites.Add(CompanyId, tempSites)
		End If
	End Sub

	''' <summary>
	''' An existing key has its stored object's flags OR-ed with newValue, and newValue itself is
	''' discarded. A new key stores newValue as is.
	''' </summary>
	Private Sub AddCompanyPermissions(ByVal dict As Dictionary(Of Int32, CompanyPermissions), ByVal newKey As Int32, ByVal newValue As CompanyPermissions)
		If dict.ContainsKey(newKey) Then
			With dict(newKey)
				.Financials = .Financials Or newValue.Financials
				.Sales = .Sales Or newValue.Sales
				.Purchase = .Purchase Or newValue.Purchase
				.Warehouses = .Warehouses Or newValue.Warehouses
				.Creditors = .Creditors Or newValue.Creditors
				.Debtors = .Debtors Or newValue.Debtors
			End With
		Else
			dict.Add(newKey, newValue)
		End If
	End Sub

	''' <summary>
	''' Returns company ID and name pairs in dictionary key order, including company 0. Names come
	''' from the cache in m_LanguageId.
	''' </summary>
	Public Function GetCompanyList() As List(Of KeyValuePair(Of Int32, String))
		If m_enabled Then
			Dim list As New List(Of KeyValuePair(Of Int32, String))(companies.Count)
			For Each id As Integer In companies.Keys
				Dim companyName As String = BW2Browser.Portal.CurrentInstance.Cache.GetItemText(m_LanguageId, id, "[{Company_Name}]")
				Dim tempKVP As New KeyValuePair(Of Int32, String)(id, companyName)
				list.Add(tempKVP)
			Next
			Return list
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' CompanyId must be a key of companySites, such as an ID from GetCompanyList or 0. Otherwise
	''' the indexer throws KeyNotFoundException.
	''' </summary>
	Public Function GetCompanySiteList(ByVal CompanyId As Int32) As List(Of KeyValuePair(Of Int32, String))
		If m_enabled Then
			Dim sitesForCompany = companySites(CompanyId)
			Dim list As New List(Of KeyValuePair(Of Int32, String))(sitesForCompany.Count)
			For Each id As Integer In sitesForCompany
				Dim siteName As String = BW2Browser.Portal.CurrentInstance.Cache.GetItemText(m_LanguageId, id, "[{CompanySite_LastName}]")
				Dim tempKVP As New KeyValuePair(Of Int32, String)(id, siteName)
				list.Add(tempKVP)
			Next
			Return list
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Role names match case-insensitively in singular or plural form, so "Sale" and "SALES" both
	''' read Sales. Any other string, including Nothing, returns False.
	''' </summary>
	Private Function CheckPermission(ByVal permissions As CompanyPermissions, ByVal role As String) As Boolean
		If String.Equals(role, "sales", StringComparison.InvariantCultureIgnoreCase) _
			 Or String.Equals(role, "sale", StringComparison.InvariantCultureIgnoreCase) Then
			Return permissions.Sales
		ElseIf String.Equals(role, "purchases", StringComparison.InvariantCultureIgnoreCase) _
		 Or String.Equals(role, "purchase", StringComparison.InvariantCultureIgnoreCase) Then
			Return permissions.Purchase
		ElseIf String.Equals(role, "financials", StringComparison.InvariantCultureIgnoreCase) _
		 Or String.Equals(role, "financial", StringComparison.InvariantCultureIgnoreCase) Then
			Return permissions.Financials
		ElseIf String.Equals(role, "warehouses", StringComparison.InvariantCultureIgnoreCase) _
		 Or String.Equals(role, "warehouse", StringComparison.InvariantCultureIgnoreCase) Then
			Return permissions.Warehouses
		ElseIf String.Equals(role, "debtors", StringComparison.InvariantCultureIgnoreCase) _
		 Or String.Equals(role, "debtor", StringComparison.InvariantCultureIgnoreCase) Then
			Return permissions.Debtors
		ElseIf String.Equals(role, "creditors", StringComparison.InvariantCultureIgnoreCase) _
		 Or String.Equals(role, "creditor", StringComparison.InvariantCultureIgnoreCase) Then
			Return permissions.Creditors
		Else
			'Don't allow access if role not valid
			Return False
		End If
	End Function

	''' <summary>
	''' Returns False when disabled or when the company is not among the user's companies. Otherwise
	''' the named flag of its merged permissions decides.
	''' </summary>
	Public Function DoesUserHaveCompanyPermission(ByVal CompanyId As Int32, ByVal role As String) As Boolean
		If m_enabled Then
			Dim permissions As CompanyPermissions = Nothing
			If companies.TryGetValue(CompanyId, permissions) Then
				Return Me.CheckPermission(permissions, role)
			Else
				Return False
			End If
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Same rule as the company check, applied to the sites dictionary.
	''' </summary>
	Public Function DoesUserHaveCompanySitePermission(ByVal CompanySiteId As Int32, ByVal role As String) As Boolean
		If m_enabled Then
			Dim permissions As CompanyPermissions = Nothing
			If sites.TryGetValue(CompanySiteId, permissions) Then
				Return Me.CheckPermission(permissions, role)
			Else
				Return False
			End If
		Else
			Return False
		End If
	End Function

#End Region

End Class

#Region "Objects"

''' <summary>
''' Holds six mutable flags. Merging in AddCompanyPermissions changes them in place.
''' </summary>
Friend Class CompanyPermissions
	Public Sub New(ByVal _Purchase As Boolean, ByVal _Sales As Boolean, ByVal _Financials As Boolean, ByVal _Warehouses As Boolean,
	ByVal _Debtors As Boolean, ByVal _Creditors As Boolean)
		Purchase = _Purchase
		Sales = _Sales
		Financials = _Financials
		Warehouses = _Warehouses
		Me.Debtors = _Debtors
		Me.Creditors = _Creditors
	End Sub
	Public Purchase As Boolean
	Public Sales As Boolean
	Public Financials As Boolean
	Public Warehouses As Boolean
	Public Debtors As Boolean
	Public Creditors As Boolean
End Class

#End Region

End Namespace
