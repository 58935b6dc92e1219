' Base business item for a project record. It adds runtime-only properties for budget and service
' figures, checks membership and manager rights when the item is opened, and keeps budget amounts
' in step across three currency views: project currency, company currency (CC) and base currency
' (BC). OnOpenItemInternal queues two queries, and OnAfterOpen reads them to set the member and
' manager flags; those flags then gate containers, shared menu actions and member buttons.
' Overrides of LoadBudget fill m_BudgetInfo, whose load event feeds UpdateBudgetDisplayValues and
' then UpdateBudgetWarnings. ChangeCurrency rewrites the project, its uninvoiced services and its
' budgets in one database script, while the member, invoicing and activity actions build related
' items through the portal.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Forms.RoleProtector
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Financials.Budgets
Imports OblaTec.BusinessSuite.KnowledgeDesktopUtils
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.Services
Imports Nortavex
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business
Imports Priority = Nortavex.BW2Client.Extensions.Priority
Imports Nortavex.Business.Financials
Imports Nortavex.Business.Sales
Imports Nortavex.Business.Services
Imports Nortavex.Business.Workflows

#End Region

Namespace Projects
	Public Class ProjectBase
		Inherits BusinessSuiteBase

		''' <summary>
		''' Set by OnBeforeSave when a save is not cancelled. It lets OnClose run the service-type
		''' check for an item whose ID was still 0, and OnClose clears it as soon as it is used.
		''' </summary>
		Private m_ValidateServiceTypesAfterSave As Boolean

#Region "Project Budgeting"
		''' <summary>
		''' Budget figures for this project. It is declared WithEvents so that OnBudgetDataLoaded
		''' receives BudgetDataLoaded. It stays Nothing until an override of LoadBudget assigns it,
		''' and every display and warning method here returns without doing anything while it is
		''' Nothing.
		''' </summary>
		Protected WithEvents m_BudgetInfo As ProjectBudgetData
		''' <summary>
		''' When True at the end of a server update, OnServerEventUpdateComplete reloads the task
		''' tree once and resets it to False.
		''' </summary>
		Private m_TaskStructureInvalidated As Boolean

		''' <summary>
		''' Empty in this class; derived classes create m_BudgetInfo here. It is called from
		''' OnLayout when monitoring is on, when per-task mode changes, on the first OnAppear of the
		''' clearable amounts input, and after the first save. Only the OnAppear path checks for an
		''' existing budget first, so an override decides what happens to a budget that is already
		''' loaded.
		''' </summary>
		Protected Overridable Sub LoadBudget()
		End Sub

		''' <summary>
		''' Releases the budget object and drops the reference, so that the next LoadBudget starts
		''' from nothing. It does nothing when no budget was loaded.
		''' </summary>
		Private Sub DisposeBudget()
			If m_BudgetInfo IsNot Nothing Then
				m_BudgetInfo.Dispose()
				m_BudgetInfo = Nothing
			End If
		End Sub
#End Region

		'Projectname
		Public Property Name() As String
			Get
				Return Properties("Project_Name").ValueAsString
			End Get
			Set(ByVal Value As String)
				Properties("Project_Name").Value = Value
			End Set
		End Property

		Public ReadOnly Property ProjectCode() As String
			Get
				Return Properties("Project_Code").ValueAsString
			End Get
		End Property

		Protected ReadOnly Property CompanyId() As Long
			Get
				' CLng of an empty value gives 0 in Visual Basic, so a project without a company
				' reads as 0. The currency handlers test for exactly that value.
				Return CLng(Properties("Project_Company_ID").Value)
			End Get
		End Property

		Protected ReadOnly Property CompanySiteId() As Long
			Get
				Return CLng(Properties("Project_CompanySite_ID").Value)
			End Get
		End Property

		Protected ReadOnly Property CompanyCurrencyId() As Long
			Get
				Return CLng(Properties("Project_CC_Currency_ID").Value)
			End Get
		End Property

		Protected ReadOnly Property CurrencyId() As Long
			Get
				Return CLng(Properties("Project_Currency_ID").Value)
			End Get
		End Property

		Protected ReadOnly Property BudgetPerTask() As Boolean
			Get
				Return CBool(Properties("Project_BudgetPerTask").Value)
			End Get
		End Property

		Public ReadOnly Property OfferedAmounts() As Decimal
			Get
				' Runtime_OfferedAmounts is Nothing until UpdateBudgetDisplayValues copies the
				' loaded offer total into it. Until then every read runs the query below again,
				' because the result is not stored.
				If Properties("Runtime_OfferedAmounts").Value Is Nothing Then
					' Sums net quote amounts (total minus tax, both in base currency) over
					' released quotes of this project that are flagged as budget relevant.
					Dim projectCostAmount As Decimal = CDec(Portal.GetSQLValue(String.Format(
						"
SELECT SUM(SalesDocument_AmountTotalBC - SalesDocument_AmountTaxBC)
FROM terpSalesDocuments
WHERE SalesDocument_Project_ID = {0}
AND SalesDocument_Edit_Status_Dimension_ID = {1}
AND SalesDocument_BOID = {2}
AND SalesDocument_Offer_BudgetRelevant = 1",
						ID,
						DocumentEditStatus.ID.Released,
						Business.Constants.Sales.Objects.Quote.Id)))

					' The converter is built from the project currency, company, project rate and
					' input rate as they are at the moment of the read, so it follows any later
					' rate change.
					Dim projectCurrencyCalculator = New ProjectCurrencyCalculator(Me.CurrencyId,
						Me.CompanyId, Me.Properties("Project_CurrencyRate").ValueAsDecimal, Me.Properties("Project_Input_CurrencyRate").ValueAsDecimal)

					' Converts the base-currency sum into project currency; the source currency
					' passed is the base currency.
					Return projectCurrencyCalculator.ConvertToProjectCurrency(projectCostAmount, ContainerFactory.GetItem(Of ICurrencyCalculator)(Nothing).BaseCurrency.Id)
				Else
					Return Properties("Runtime_OfferedAmounts").ValueAsDecimal
				End If
			End Get
		End Property

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' Both flags are added for every item, new or opened. OnAfterOpen overwrites them for
			' stored projects.
			Properties.Add("ProjectManagement_IsMember", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("ProjectManagement_IsManager", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal)

			' A new project makes its creator a member and manager, and sets the project, company
			' and input currencies to base currency with rate 1, so that all three currency views
			' start out equal.
			If ID = 0 Then
				Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

				' Change notification is off while these defaults are set, so the currency cases
				' in OnPropertyChanged do not recompute rates before a company exists.
				Properties.SuppressPropertyChanged = True
				Properties("ProjectManagement_IsMember").ManagedValue = True
				Properties("ProjectManagement_IsManager").ManagedValue = True
				Properties("Project_Currency_ID").ManagedValue = currencyCalculator.BaseCurrency.Id
				Properties("Project_CurrencyRate").ManagedValue = 1.0
				Properties("Project_CC_Currency_ID").ManagedValue = currencyCalculator.BaseCurrency.Id
				Properties("Project_Input_CurrencyRate").ManagedValue = 1.0
				Properties("Project_CC_CurrencyRate").ManagedValue = 1.0
				Properties.SuppressPropertyChanged = False

				' When the project is created from a parent item that is still open, the parent's
				' account is taken as the project account.
				If Me.Parent IsNot Nothing AndAlso Not Me.Parent.IsClosed Then
					Me.TrySetDefaultValue("Account_ID", Properties("Project_Account_ID"))
				End If
			End If

			' Runtime_ properties hold computed hours and amounts that
			' UpdateProjectBudgetRuntimeProperties and UpdateBudgetDisplayValues fill. They are
			' added for every item, after the new-item defaults.
			Properties.Add("Runtime_BudgetHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_BudgetAccountedHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_BudgetClearableHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)

			Properties.Add("Runtime_CostAmounts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_ClearableAmounts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_ProjectCostsAmounts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)

			Properties.Add("Runtime_CostAmountsPercent", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_ClearableAmountsPercent", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)

			Properties.Add("Runtime_ServiceHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_ServiceAccountedHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_ServiceClearableHours", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)

			Properties.Add("Runtime_PurchaseAmounts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_SalesAmounts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_OfferedAmounts", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal)

			' Registers the member menu items that ConfigureAdditionalMemberButtons and
			' ConfigureCreateMemberButtons later place on the members grid.
			InitMemberButtons()
		End Sub

		Protected Overrides Sub SetUserValidationRulesSQL()
			MyBase.SetUserValidationRulesSQL()

			' A company may be chosen only while the project is unsaved, when that company's base
			' currency equals the project's company currency, or when no services reference the
			' project. OnPropertyValidate applies a matching check when the company is changed.
			Properties("Project_Company_ID").UserValidationRuleSQL =
				"[{Item_ID}]=0 OR Company_Base_Currency_ID=[{Project_CC_Currency_ID}] OR NOT EXISTS (SELECT Service_ID FROM terpServices WHERE Service_Project_ID=[{Item_ID}])"

			'limit cost unit
			Properties("Project_CostUnit_ID").UserValidationRuleSQL =
				"(CostUnit_Company_ID IS NULL OR CostUnit_Company_ID=0[{Project_Company_ID}]) AND (CostUnit_CompanySite_ID IS NULL OR CostUnit_CompanySite_ID=0[{Project_CompanySite_ID}]) AND CostUnit_Active = 1"
		End Sub

		''' <summary>
		''' Runs while an item is being opened. It queues two selects into dbs under keys built from
		''' the item ID; for item 42 these are "42_IsMember" and "42_IsManager". Each returns the
		''' project row only when the member or manager template condition holds, and OnAfterOpen
		''' reads their row counts.
		''' </summary>
		Public Shared Sub OnOpenItemInternal(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal dbs As DBScript)
			Dim sqlFlags As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
			sqlFlags("Item_ID") = ItemID
			' Project_ID is filled as well, so that templates written against that name still
			' resolve.
			sqlFlags("Project_ID") = ItemID 'backwards compatible

			dbs.AddSelect(ItemID & "_IsMember", boi.Portal.Application.StartItem.ReplaceSQL("SELECT Project_ID FROM terpProjects WHERE Project_ID=[{Item_ID}] AND ([{SQLTemplate.Projects.WhereMember}])", True, sqlFlags))
			dbs.AddSelect(ItemID & "_IsManager", boi.Portal.Application.StartItem.ReplaceSQL("SELECT Project_ID FROM terpProjects WHERE Project_ID=[{Item_ID}] AND ([{SQLTemplate.Projects.WhereManager}])", True, sqlFlags))

			' Lets the base class queue its own open-time selects into the same script.
			ReflectionInfo.InvokeBaseClass()
		End Sub

		Protected Overrides Sub OnAfterOpen(ByVal rs As ResultSet)
			MyBase.OnAfterOpen(rs)

			' A returned row means the condition held. A user who is not a member gets the item
			' closed before the exception, so nothing is shown. The manager flag is taken as
			' queried, without checking it against membership.
			Dim isMember = rs.GetRowCount(ID & "_IsMember") > 0
			Dim isManager = rs.GetRowCount(ID & "_IsManager") > 0
			If Not isMember Then
				Me.Close()
				Throw New BW2SecurityException("No read permission")
			End If

			Properties("ProjectManagement_IsMember").ManagedValue = isMember
			Properties("ProjectManagement_IsManager").ManagedValue = isManager
		End Sub

		Protected Overrides Sub OnDispose()
			' On Error Resume Next lets DisposeBudget run even if the base dispose raises an
			' error.
			On Error Resume Next
			MyBase.OnDispose()
			DisposeBudget()
		End Sub

		Protected Overrides Sub OnClose(ByRef cancel As Boolean)
			MyBase.OnClose(cancel)

			' The check runs only for visible, editable items that are stored or for which a save
			' went ahead during this session. It runs whether or not the base class has already
			' set cancel.
			If Me.Visible AndAlso Not Me.ReadOnly Then
				If Me.ID <> 0 OrElse m_ValidateServiceTypesAfterSave Then
					' The flag is cleared before checking, so for an item that is still unsaved
					' the check happens at most once per save attempt.
					m_ValidateServiceTypesAfterSave = False
					Try
						' check if there is a ServiceTypes page without assigned service types
						If CBool(Portal.RegistryEntry("6800de6e-ecbf-4a44-8982-eaa61259c384")) AndAlso
							Me.Host.Container("ContainerManager").Pages.Exists("PageServiceTypes") AndAlso
							Not Host.Page("ContainerManager", "PageServiceTypes").CurrentCaption.Contains("(") Then
							' The check needs the registry switch to be on and the
							' ContainerManager to have a PageServiceTypes page whose caption
							' contains no "(". In that case the close is cancelled, the page is
							' brought forward and a message is shown.
							cancel = True
							Me.Host.Container("ContainerManager").SetActivePage("PageServiceTypes")
							Me.MsgBox("ServiceTypeNeeded", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing)
						End If

					Catch e As Exception
						' Any failure while checking is only logged, and the close then goes
						' ahead.
						Portal.Trace.Log(e, "Failed to validate if the service types are assigned to the project", Me)
					End Try
				End If
			End If
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)

			If Not Cancel Then
				' Records that a save is going ahead, so that the next OnClose runs the
				' service-type check.
				m_ValidateServiceTypesAfterSave = True
			End If
		End Sub

		Private Sub ProjectBase_AfterSave(ByVal sender As BusinessItem) Handles Me.AfterSave
			' A budget loaded while the project had ID 0 still refers to project 0. After the
			' first save it is replaced, so that it reads data for the stored ID.
			If m_BudgetInfo IsNot Nothing AndAlso m_BudgetInfo.ProjectId = 0 Then
				DisposeBudget()
				LoadBudget()
			End If
		End Sub

		Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

			' Adds entries only when the caller provides a "propertychange" menu. Without one,
			' nothing is added or disabled.
			If Not sharedactions.MenuItem.KeyExists("propertychange") Then
				Exit Sub
			End If

			' Entries are shown when the manager flag read for ItemID is True or the user is an
			' administrator; everyone else gets the whole menu disabled.
			Dim menu As MenuItem = sharedactions.MenuItem("propertychange")

			'Security check: only Managers handle project management actions
			If CBool(sharedactions.GetValueFromSource(ItemID, "ProjectManagement_IsManager")) OrElse
				DirectCast(boi, StreamBasedInfo).Portal.User.IsAdmin Then

				Dim personnelMenu As MenuItem = sharedactions.AddSharedActionToMenu(menu, "ProjectAssignedMembers", "ProjectAssignedMembers", "personnel")

				' The personnel submenu first offers direct changes of the execution and assistant
				' personnel fields.
				sharedactions.AddPropertyChangeAction(personnelMenu, ItemID, boi,
					New PropertyChangeActionInfo("Project_Execution_Personnel_ID"))
				sharedactions.AddPropertyChangeAction(personnelMenu, ItemID, boi,
					New PropertyChangeActionInfo("Project_Assistent_Personnel_ID"))

				'Members
				sharedactions.AddSeparatorToMenu(personnelMenu)
				Dim projectPersonnelMenu As MenuItem = sharedactions.AddSharedActionToMenu(personnelMenu, "ProjectMember", "ProjectPersonnel", "personnel")
				' Each member entry relates one of two sources to the object whose GUID
				' CopyMembers exports and whose BOID the AddMembers browse restriction excludes.
				BusinessSuiteBase.AddSharedItemRelationAction(sharedactions, projectPersonnelMenu, ItemID, boi, "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e", "4dbffba9-d2f6-4020-bf47-0510ee865300", Nothing) 'employee tree
				BusinessSuiteBase.AddSharedItemRelationAction(sharedactions, projectPersonnelMenu, ItemID, boi, "a4c1dd60-bc8d-4b51-b832-22b7a4b50101", "4dbffba9-d2f6-4020-bf47-0510ee865300", Nothing) 'job elements

				'Manager
				sharedactions.AddSeparatorToMenu(personnelMenu)
				' The manager entries pass ProjectPersonnel_IsManager = True as an extra value, so
				' that relations created through them are marked as managers.
				Dim args = New Dictionary(Of String, Object) From {{"ProjectPersonnel_IsManager", True}}
				Dim projectManagerMenu As MenuItem = sharedactions.AddSharedActionToMenu(personnelMenu, "ProjectManager", "ProjectManager", "personnel")
				BusinessSuiteBase.AddSharedItemRelationAction(sharedactions, projectManagerMenu, ItemID, boi, "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e", "4dbffba9-d2f6-4020-bf47-0510ee865300", args) 'employee tree
				BusinessSuiteBase.AddSharedItemRelationAction(sharedactions, projectManagerMenu, ItemID, boi, "a4c1dd60-bc8d-4b51-b832-22b7a4b50101", "4dbffba9-d2f6-4020-bf47-0510ee865300", args) 'job elements
				sharedactions.AddSeparatorToMenu(menu)

				' Entries built without a property name sit between the groups of named
				' properties.
				sharedactions.AddPropertyChangeActions(menu, ItemID, boi, New PropertyChangeActionInfo() {
					New PropertyChangeActionInfo("Project_Account_ID"),
					New PropertyChangeActionInfo("Project_AccountContact_ID", True),
					New PropertyChangeActionInfo(),
					New PropertyChangeActionInfo("Project_Group_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo("Project_Type_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo(),
					New PropertyChangeActionInfo("Project_Status_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo("Project_AllowCases", PropertyChangeActionInfo.ExpansionMode.None),
					New PropertyChangeActionInfo(),
					New PropertyChangeActionInfo("Project_Company_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo("Project_CompanySite_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo(),
					New PropertyChangeActionInfo("Project_ProfitCenter_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo("Project_BusinessUnit_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo("Project_CostUnit_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
					New PropertyChangeActionInfo(),
					New PropertyChangeActionInfo("Project_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
					New PropertyChangeActionInfo("Project_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None)})
				sharedactions.AddSeparatorToMenu(menu)

			Else
				' Users without rights still see the menu, but it is disabled.
				menu.Enabled = False
			End If

		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			' Read-only state is applied first. Then the stored hour budgets are copied to the
			' runtime fields and the manager button is added. The budget is loaded only when time
			' or amount monitoring is switched on.
			SetReadOnly()
			UpdateProjectBudgetRuntimeProperties()
			ConfigureAdditionalMemberButtons()
			If (CBool(Properties("Project_TimeBudgetMonitoring").Value) OrElse
			 CBool(Properties("Project_AmountBudgetMonitoring").Value)) Then
				LoadBudget()
			End If
		End Sub

		Protected Overrides Sub OnLayoutComplete()
			MyBase.OnLayoutComplete()

			' A new project takes the user's current company and site from the company selector
			' when the selector is enabled. This happens after layout, once the fields exist on
			' the form.
			If ID = 0 AndAlso CurrentCompanySelectorCache.Instance.Enabled Then
				Dim currentCompanyId = CurrentCompanySelectorCache.Instance.CurrentUserCompany
				Dim currentCompanySiteId = CurrentCompanySelectorCache.Instance.CurrentUserCompanySite

				Properties("Project_Company_ID").Value = currentCompanyId
				Properties("Project_CompanySite_ID").Value = currentCompanySiteId
			End If
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
			'Protect the following container from unauthorised access
			If e.Name = "CheckContainerVisibility" Then
				' Applies to the manager and budget containers. A read-only item, or a user who is
				' neither manager nor administrator, has the protection lowered to Read unless it
				' is already FullProtection. This runs before the base handler, so the base sees
				' the adjusted level.
				If e.StringArgument("ContainerName") = "ContainerManager" OrElse
				   e.StringArgument("ContainerName") = "ContainerBudget" Then

					'modify protection level
					If Me.ReadOnly OrElse (Not CBool(Properties("ProjectManagement_IsManager").Value) AndAlso
					   Not Portal.User.IsAdmin) Then
						If CByte(e.Argument("ProtectionLevel")) <> RoleProtector.ProtectionLevel.FullProtection Then
							e.Argument("ProtectionLevel") = RoleProtector.ProtectionLevel.Read
						End If
					End If
				End If
			End If

			MyBase.OnControlEvent(sender, e)

			' Loads the budget lazily the first time the clearable amounts input appears and no
			' budget is loaded yet.
			If sender.Name = "InputRuntimeClearableAmounts" AndAlso e.Name = "OnAppear" AndAlso m_BudgetInfo Is Nothing Then
				LoadBudget()
			End If

			If TypeOf e Is QueryHideNewItemMember Then
				Select Case sender.Name

					Case "TGDebtorsDocuments"
						Dim queryNewDocument As QueryHideNewItemMember = DirectCast(e, QueryHideNewItemMember)
						' In the debtor documents grid, a new-item entry stays visible only for
						' object types in one of the two listed groups.
						If Not queryNewDocument.BusinessObjectInfo.IsInGroup("01b9bb7c-cce6-465a-b284-9c67275ed93b") AndAlso
							Not queryNewDocument.BusinessObjectInfo.IsInGroup("43775196-694c-4b9b-b3e7-d7dc3920170d") Then
							queryNewDocument.Show = False
							e.Handled = True
						End If

					Case "TGCreditorsDocuments"
						Dim newItem As QueryHideNewItemMember = DirectCast(e, QueryHideNewItemMember)
						' In the creditor documents grid, a new-item entry stays visible only for
						' object types in the listed group.
						If Not newItem.BusinessObjectInfo.IsInGroup("ba458810-1d22-408a-9e48-9112e36322eb") Then
							' "Purchase Documents" Or "Creditor"
							newItem.Show = False
							e.Handled = True
						End If
				End Select
			End If

			Select Case sender.Name
				Case "TGProjectsTasks"
					If TypeOf e Is DragEnter Then
						With DirectCast(e, DragEnter)
							' A target with BOID 0 is not checked. Any other target whose object
							' type is outside the listed group may not receive children; drops
							' before or after it are still allowed.
							If .DropTarget_BOID <> 0 Then
								If Not Me.Portal.ConfigurationInfo.BusinessObjectInfos(.DropTarget_BOID).IsInGroup("a048a3b5-f60a-44be-92ac-c4724e9b73b9") Then
									If .DropIntention = DropIntention.DropAsLastChild OrElse
									   .DropIntention = DropIntention.DropAsFirstChild Then
										' Refusing here also sets the effect to None, so the
										' cursor shows the drop as impossible; Exit Sub skips the
										' rest of the handler.
										.DropEffect = DragDropEffects.None
										.DropAllowed = False
										e.Handled = True
										Exit Sub
									End If
								End If
							End If
						End With

					ElseIf TypeOf e Is DragDropEvent Then
						With DirectCast(e, DragDropEvent)
							If .DropTarget_BOID <> 0 Then
								' The same child rule is enforced again on drop, because DragEnter
								' alone does not stop a drop.
								If Not Me.Portal.ConfigurationInfo.BusinessObjectInfos(.DropTarget_BOID).IsInGroup("a048a3b5-f60a-44be-92ac-c4724e9b73b9") Then
									If .DropIntention = DropIntention.DropAsLastChild OrElse
									   .DropIntention = DropIntention.DropAsFirstChild Then
										.DropAllowed = False
										e.Handled = True
										Exit Sub
									End If
								End If
								' Allowed drops are carried out here. HierarchicalTableTool writes
								' the move into one committed transaction script, and the grid is
								' reloaded afterwards. Drops with target BOID 0 are left to other
								' handlers.
								e.Handled = True
								Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)
								Dim ht As HierarchicalTableTool = New HierarchicalTableTool(tg)
								Using dbs = Portal.CreateDBScript
									dbs.AddBeginTransaction()
									dbs.AddCommitAllTransactionsOnExecute()
									ht.DropAs(dbs, .DragSource_ID, .DropTarget_ID, .DropIntention)
									dbs.Execute()
								End Using
								tg.RefreshData()
							End If
						End With
					End If

				Case "TGMembers"
					If TypeOf e Is QueryHideNewItemMember Then
						Dim newItem As QueryHideNewItemMember = DirectCast(e, QueryHideNewItemMember)
						' Standard new-item entries are always hidden in the members grid; members
						' are added through the AddMembers: buttons instead.
						e.Handled = True
						newItem.Show = False

					ElseIf TypeOf e Is QueryMenuItemEnabled Then
						' Toolbar queries for the members grid go to ConfigureCreateMemberButtons,
						' which inserts the member creation buttons.
						ConfigureCreateMemberButtons(sender, e)
					End If

			End Select


		End Sub

		Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
			' Keys with this prefix come from InitMemberButtons, and the text after the colon
			' selects the mode. The base handler still runs afterwards for every key.
			If Key.StartsWith("AddMembers:") Then
				AddMembers(Key)
			End If
			MyBase.OnMenuItemClick(Key, button)
		End Sub

		<CallableAction> Public Overridable Sub CopyWithProperties()
			'Create new Project and copy only the properties (no relations like services)
			Dim Cloneproject As BusinessItem = CreateItem("a42a09b9-dc18-425a-8a5f-b13a57f8b9ff", False)
			Cloneproject.Properties("Runtime_Item_ID").Value = ID
			Cloneproject.Properties("Runtime_Item_BOID").Value = BusinessObject.ID
			Cloneproject.Show()
		End Sub

		<CallableAction()>
		Public Overridable Sub ChangeCurrency()
			' Browses for a currency, starting from the current one. A cancelled browse or a
			' result of 0 changes nothing, and a different currency asks for confirmation only
			' when the application is interactive.
			Dim projectCurrId As Long = CurrencyId
			Dim err As MessageBoxButton = MessageBoxButton.OK
			Dim currId As Long = Browse(Properties("Project_Currency_ID").BrowseGUID, projectCurrId, "", "", err)
			If err = MessageBoxButton.OK AndAlso currId <> 0 Then
				If currId <> projectCurrId AndAlso Portal.Application.Interactive Then
					Dim ret As MessageBoxButton = MsgBox("ChangeProjectCurrencyConfirmationQuenstion", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing)
					If ret <> MessageBoxButton.Yes Then Exit Sub
				End If
				' For any currency other than the company currency, the user enters a rate. The
				' default is the current input rate when the currency is unchanged, otherwise the
				' calculator's cross rate to the company currency.
				If currId <> CompanyCurrencyId Then
					Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
					Dim crossRate As Decimal
					'get cross rate between old and new currency 
					If currId = projectCurrId Then
						crossRate = CDec(Properties("Project_Input_CurrencyRate").Value)
					Else
						crossRate = currencyCalculator.GetCrossRate(currId, CompanyCurrencyId, CompanyId)
					End If
					Dim dTmp As String = InputBox("Project_CurrencyRate", GetCaptionByKey("Project") & ": " & Portal.Cache.GetItemTextMedium(Me),
					 "currency", Format(crossRate, "0.0000#####"), Nothing)
					' InputBox returns Nothing when cancelled, and then nothing changes.
					If dTmp IsNot Nothing Then ' something has been typed in
						If IsNumeric(dTmp) = True Then 'the text is numeric
							Dim cr As Decimal = CDec(dTmp)
							'only proceed if rate has changed
							If cr <> CDec(Properties("Project_Input_CurrencyRate").Value) OrElse currId <> projectCurrId Then
								' Example: typing 1.23456789012 gives 1.234567890; a message tells
								' the user about the rounding before it is applied.
								Dim truncatedCr As Decimal = Math.Round(cr, 9)
								If cr <> truncatedCr Then
									Dim msg As String = String.Format(GetCaptionByKey("CurrencyRateWillBeTruncated"), 9)
									MsgBox(msg, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing)
								End If
								' Picking the company currency while it is already the project
								' currency matches no branch, so nothing happens.
								ChangeCurrency(currId, truncatedCr)
							End If
						Else    'not numeric => gives error message and exits
							MsgBox("ValueIsNotNumeric", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing)
							Exit Sub
						End If
					End If
				ElseIf (currId <> projectCurrId) Then
					'base currency requires change of currency
					ChangeCurrency(currId, 1)
				End If
			End If
		End Sub

		<CallableAction(BW2Browser.BusinessObjects.CallableActionMode.SharedAction)>
		Public Shared Sub GenerateInvoices(ByVal aci As ActionCallerInfo)
			Dim projectItem As BusinessItem = Nothing
			' The calling item hosts the background process. If it is missing or closed, the
			' application's start item hosts it instead.
			If TypeOf aci.CallingObject Is BusinessItem Then
				projectItem = CType(aci.CallingObject, BusinessItem)
			End If

			If projectItem Is Nothing OrElse projectItem.IsClosed Then
				projectItem = Portal.CurrentInstance.Application.StartItem
			End If

			Dim backgroundSettings = New BackgroundProcessSettings With {
				.Title = "GenerateInvoices",
				.IsAutoDispose = True,
				.IsAllowCancel = False,
				.KeepOpenOptions = BackgroundProcessKeepOpenOptions.None Or BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed
			}

			projectItem.ExecuteAsBackgroundProcess(backgroundSettings,
			  Sub(backgroundProcess As IBackgroundProcess)
				  ' Progress runs from 0 up to the number of selected projects.
				  backgroundProcess.OnProgressChanged(
						 New ProgressEventArgs(0, aci.RelatedItemIDRange.Length, String.Empty))
				  ' The invoicing type is created by name at runtime and used through
				  ' IProjectInvoicing.
				  Dim invoicing = DirectCast(Activator.CreateInstance(Portal.CurrentInstance.Application.BusinessItems().GetType("Nortavex.Business.Sales.Projects.ProjectInvoicing")), IProjectInvoicing)
				  Dim invoiceCount As Integer = 0
				  Dim i As Integer = 1
				  ' Each progress event from the invoicing adds e.Current to a running invoice
				  ' count and reports the current project index i. Example: with three projects,
				  ' an event with Current = 2 during the first project reports step 1 with the
				  ' count at 2.
				  Dim progressHandler As EventHandler(Of ProgressEventArgs) =
					  Sub(sender As Object, e As ProgressEventArgs)
						  invoiceCount += e.Current
						  Dim message As String = projectItem.GetCaptionByKey("GeneratedInvoices") & ": " & invoiceCount.ToString()
						  backgroundProcess.OnProgressChanged(
							  New ProgressEventArgs(i, aci.RelatedItemIDRange.Length, message))
					  End Sub
				  AddHandler invoicing.OnProgressChanged, progressHandler

				  For Each projectId In aci.RelatedItemIDRange
					  ' Each project is opened one at a time and always closed in Finally. An
					  ' exception from invoicing still ends the loop and skips RemoveHandler.
					  Dim project As ProjectBase = DirectCast(Portal.CurrentInstance.OpenItem(projectId, BusinessItem.OpenStyle.Normal), ProjectBase)
					  Try
						  invoicing.ExecutePeriodicalInvoicing(project)
					  Finally
						  If project IsNot Nothing Then project.Close()
					  End Try
					  i += 1
				  Next
				  RemoveHandler invoicing.OnProgressChanged, progressHandler
			  End Sub)
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub GenerateActivities(ByVal aci As ActionCallerInfo)
			' Does nothing for an empty selection. Otherwise the wizard gets the projects group
			' and the selected IDs as its source documents.
			If aci.RelatedItemIDRange.Length > 0 Then
				Dim wizard = DirectCast(Portal.CurrentInstance.CreateItem(Business.Constants.Activities.Objects.GenerateActivitiesWizard.Guid, False), Activities.GenerateActivityWizard)
				wizard.RelatedGroupId = Business.Constants.Projects.Groups.Projects.Id
				wizard.SourceDocumentIds = aci.RelatedItemIDRange
				wizard.Show()
			End If
		End Sub

		Public Overrides Sub MoveRelationsTo()
			' Delegates to the base overload with a fixed object GUID and empty remaining
			' arguments.
			MoveRelationsTo("37fb636f-8d25-44f6-ac07-ca80c335963e", 0, "", "")
		End Sub

		Protected Sub ChangeCurrency(ByVal currID As Long, ByVal rate As Decimal)
			' Both checks come before any change, so invalid arguments leave the item untouched
			' and reach the caller.
			If rate <= 0 Then Throw New ArgumentException(String.Format("Exchange rate should be a positive decimal: {0}", rate))
			If currID = 0 Then Throw New ArgumentException("Project requires a valid currency")
			Dim projectCurrID As Long = CurrencyId
			' A visible item is hidden and pending UI events are processed first, because updating
			' the project while it is shown fails.
			If Me.Visible Then
				'otherwise error occurs when updating project
				Me.Hide()
				Me.Application.DoEvents(False)
			End If

			Try
				Dim suppress As Boolean = Me.SuppressPropertyChanged
				' The currency is set with change notification off, so the Project_Currency_ID
				' case in OnPropertyChanged does not overwrite the input rate with calculator
				' rates. The previous setting is restored right afterwards.
				Me.SuppressPropertyChanged = True
				Properties("Project_Currency_ID").ManagedValue = currID
				Me.SuppressPropertyChanged = suppress
				' The rate passed in is stored as the input rate, the project-to-company-currency
				' rate.
				Properties("Project_Input_CurrencyRate").ManagedValue = rate

				Dim companyCurrId = CompanyCurrencyId

				Dim newRate As Decimal
				Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
				' Works out newRate, the project-to-base rate. If the company currency is the base
				' currency, it equals rate. If the new currency is the base currency, it is 1. If
				' the new currency is the company currency, it is the stored company rate.
				' Otherwise it is the company exchange rate times rate, for example 1.1 × 0.9 =
				' 0.99, rounded to 9 places.
				If currencyCalculator.BaseCurrency.Id = companyCurrId Then
					Properties("Project_CurrencyRate").ManagedValue = rate
					newRate = rate
				ElseIf currencyCalculator.BaseCurrency.Id = currID Then
					newRate = 1D
				ElseIf currID = companyCurrId Then
					newRate = CDec(Properties("Project_CC_CurrencyRate").Value)
				Else
					newRate = Math.Round(currencyCalculator.GetExchangeRate(companyCurrId, CompanyId) * rate, 9)
				End If
				Properties("Project_CurrencyRate").ManagedValue = newRate

				' When the currency changed, the project-currency budgets are rebuilt from the
				' company-currency budgets using 1/rate; a rate of 2 gives a factor of 0.5. When
				' only the rate changed, the CC and BC budgets are rebuilt from the
				' project-currency budgets.
				If projectCurrID <> currID Then
					' currency changed
					Properties("Project_Budget").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCC").Value), companyCurrId, currID, 1D / rate)
					Properties("Project_BudgetInternal").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetInternalCC").Value), companyCurrId, currID, 1D / rate)
					Properties("Project_BudgetRecurringRevenues").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetRecurringRevenuesCC").Value), companyCurrId, currID, 1D / rate)
					Properties("Project_BudgetSales").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetSalesCC").Value), companyCurrId, currID, 1D / rate)
					Properties("Project_BudgetPurchase").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetPurchaseCC").Value), companyCurrId, currID, 1D / rate)
					Properties("Project_BudgetCosts").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCostsCC").Value), companyCurrId, currID, 1D / rate)
				Else
					' exchange rate changed
					Properties("Project_BudgetCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_Budget").Value), currID, companyCurrId, rate)
					Properties("Project_BudgetInternalCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetInternal").Value), currID, companyCurrId, rate)
					Properties("Project_BudgetRecurringRevenuesCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetRecurringRevenues").Value), currID, companyCurrId, rate)
					Properties("Project_BudgetSalesCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetSales").Value), currID, companyCurrId, rate)
					Properties("Project_BudgetPurchaseCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetPurchase").Value), currID, companyCurrId, rate)
					Properties("Project_BudgetCostsCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCosts").Value), currID, companyCurrId, rate)

					Properties("Project_BudgetBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_Budget").Value), currID, currencyCalculator.BaseCurrency.Id, newRate)
					Properties("Project_BudgetInternalBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetInternal").Value), currID, currencyCalculator.BaseCurrency.Id, newRate)
					Properties("Project_BudgetRecurringRevenuesBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetRecurringRevenues").Value), currID, currencyCalculator.BaseCurrency.Id, newRate)
					Properties("Project_BudgetSalesBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetSales").Value), currID, currencyCalculator.BaseCurrency.Id, newRate)
					Properties("Project_BudgetPurchaseBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetPurchase").Value), currID, currencyCalculator.BaseCurrency.Id, newRate)
					Properties("Project_BudgetCostsBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCosts").Value), currID, currencyCalculator.BaseCurrency.Id, newRate)
				End If

				Dim projectID As Long = ID
				' Everything below goes into one transaction that commits only when Execute runs
				' at the end. An exception before that point leaves the database unchanged.
				Using Dbs As DBScript = Portal.CreateDBScript
					Dbs.AddBeginTransaction()
					Dbs.AddCommitAllTransactionsOnExecute()
					' Only services that are not yet on a sales document get the new currency and
					' rates.
					Dim tb = Portal.GetTable("SELECT Service_ID, Service_BOID FROM terpServices WHERE Service_SalesDocument_ID IS NULL AND Service_Project_ID=" & projectID)
					Portal.Trace.Log($"Found {tb.RowCount} not invoiced services for project {Me.ID}. Updating prices....", Me)
					For r As Integer = 0 To tb.RowCount - 1
						Dim sID As Long = CLng(tb.GetValue(r, "Service_ID"))
						Dim sBOID As Long = CLng(tb.GetValue(r, "Service_BOID"))
						Dim bi = OpenItem(sID, sBOID, BusinessItem.OpenStyle.OpenForWrite)
						Try

							Dim oldPrice As Decimal = bi.Properties("Service_Prize").ValueAsDecimal
							bi.Properties("Service_Currency_ID").ManagedValue = currID
							bi.Properties("Service_Input_CurrencyRate").ManagedValue = rate
							bi.Properties("Service_CurrencyRate").ManagedValue = newRate

							' After a currency change, prices are looked up again. A price that
							' was nonzero and becomes zero aborts the whole change after logging.
							' A price that was zero and becomes nonzero is forced back to zero, so
							' that free services stay free.
							If projectCurrID <> currID Then
								DirectCast(bi, ServiceBase).RefreshPrizeAndCost()
								Dim newPrice As Decimal = bi.Properties("Service_Prize").ValueAsDecimal
								If oldPrice <> 0 AndAlso newPrice = 0 Then
									Portal.Trace.Log(
								$"Service {bi.ID} reported on {bi.Properties("Service_DateStart").ValueAsDateTime:yyyy-MM-dd HH:mm} had a non zero price {oldPrice:f2} in currency {Portal.Cache.GetItemTextShort(projectCurrID)}. Price in currency {Portal.Cache.GetItemTextShort(currID)} is zero.",
								Me)
									Throw New InvalidOperationException("Project.CurrencyChange.ServicePriceNotFound")
								ElseIf oldPrice = 0 AndAlso newPrice <> 0 Then
									Portal.Trace.Log(
								$"Service {bi.ID} reported on {bi.Properties("Service_DateStart").ValueAsDateTime:yyyy-MM-dd HH:mm} had a zero price in currency {Portal.Cache.GetItemTextShort(projectCurrID)}. Price in currency {Portal.Cache.GetItemTextShort(currID)} is {newPrice:f2}. Setting new price to zero...",
								Me)
									bi.Properties("Service_Prize").ManagedValue = 0
								End If
							End If

							bi.SaveAndCloseToDBScript(Dbs, False)
						Finally
							If bi IsNot Nothing AndAlso Not bi.IsClosed Then bi.Close()
						End Try
					Next
					' Each budget of the project gets the same currency and rates, and its prices
					' and discounts are recomputed only when the currency itself changed.
					tb = Portal.GetTable("SELECT Budget_ID, Budget_BOID FROM terpBudgets WHERE Budget_Project_ID=" & projectID)
					For r As Integer = 0 To tb.RowCount - 1
						Dim budgetId = CLng(tb.GetValue(r, "Budget_ID"))
						Dim budgetBoid = CLng(tb.GetValue(r, "Budget_BOID"))
						Dim budget = CType(OpenItem(budgetId, budgetBoid, BusinessItem.OpenStyle.OpenForWrite), BudgetProject)
						Try
							budget.Properties("Budget_Currency_ID").ManagedValue = currID
							budget.Properties("Budget_Input_CurrencyRate").ManagedValue = rate
							budget.Properties("Budget_CurrencyRate").ManagedValue = newRate
							If projectCurrID <> currID Then
								budget.SetPrizesAndDiscounts()
							End If
							budget.SaveAndCloseToDBScript(Dbs, False)
						Finally
							If budget IsNot Nothing AndAlso Not budget.IsClosed Then budget.Close()
						End Try
					Next
					' The project is added to the same script last, after its services and
					' budgets, and then all of it is executed together.
					Me.SaveAndCloseToDBScript(Dbs, False)
					Dbs.Execute()
				End Using

			Catch bwce As BW2CancelledException
				' Cancellation closes the item quietly. Any other error is shown and the item
				' closed. In both cases the script never ran, and errors while closing are
				' ignored.
				Try : Me.Close() : Catch : End Try
			Catch ex As Exception
				Try
					Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing)
					Me.Close()
				Catch

				End Try
			End Try
		End Sub

		Protected Overrides Sub OnServerEventUpdateComplete()
			' Errors while refreshing are ignored, so the base update handler always runs.
			Try
				If m_TaskStructureInvalidated Then
					m_TaskStructureInvalidated = False
					If Me.Host.Control("TGProjectsTasks") IsNot Nothing Then
						DirectCast(Me.Host.Control("TGProjectsTasks"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
					End If
				End If
			Catch
			End Try
			MyBase.OnServerEventUpdateComplete()
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Select Case sender.Name
				Case "Project_Currency_ID"
					' Skipped while sub-requests are suppressed. An empty currency zeroes both
					' rates and stops there.
					If Not Me.SuppressSubRequests Then

						If sender.IsEmpty Then
							Properties("Project_CurrencyRate").ManagedValue = CDec(0)
							Properties("Project_Input_CurrencyRate").ManagedValue = CDec(0)
							Exit Sub

						ElseIf CompanyId = 0 Then
							'already handled in Project_Company_ID because we need a company to work on
						Else
							' Takes a fresh base rate and a cross rate to the company currency
							' from the calculator, then rebuilds all six BC and CC budget values
							' from the project-currency amounts.
							Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
							Dim rate As Decimal = currencyCalculator.GetExchangeRate(CLng(sender.Value), CompanyId)
							Properties("Project_CurrencyRate").ManagedValue = rate

							Dim companyCurrId As Long = CompanyCurrencyId
							Dim crossRate As Decimal = currencyCalculator.GetCrossRate(CLng(sender.Value), companyCurrId, CompanyId)
							Properties("Project_Input_CurrencyRate").ManagedValue = crossRate

							Dim newCurrencyId = CLng(sender.Value)
							Properties("Project_BudgetBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_Budget").Value), newCurrencyId, currencyCalculator.BaseCurrency.Id, rate)
							Properties("Project_BudgetInternalBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetInternal").Value), newCurrencyId, currencyCalculator.BaseCurrency.Id, rate)
							Properties("Project_BudgetRecurringRevenuesBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetRecurringRevenues").Value), newCurrencyId, currencyCalculator.BaseCurrency.Id, rate)
							Properties("Project_BudgetSalesBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetSales").Value), newCurrencyId, currencyCalculator.BaseCurrency.Id, rate)
							Properties("Project_BudgetPurchaseBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetPurchase").Value), newCurrencyId, currencyCalculator.BaseCurrency.Id, rate)
							Properties("Project_BudgetCostsBC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCosts").Value), newCurrencyId, currencyCalculator.BaseCurrency.Id, rate)

							Properties("Project_BudgetCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_Budget").Value), newCurrencyId, companyCurrId, crossRate)
							Properties("Project_BudgetInternalCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetInternal").Value), newCurrencyId, companyCurrId, crossRate)
							Properties("Project_BudgetRecurringRevenuesCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetRecurringRevenues").Value), newCurrencyId, companyCurrId, crossRate)
							Properties("Project_BudgetSalesCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetSales").Value), newCurrencyId, companyCurrId, crossRate)
							Properties("Project_BudgetPurchaseCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetPurchase").Value), newCurrencyId, companyCurrId, crossRate)
							Properties("Project_BudgetCostsCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCosts").Value), newCurrencyId, companyCurrId, crossRate)

						End If
					End If

				Case "Project_Budget", "Project_BudgetInternal", "Project_BudgetRecurringRevenues", "Project_BudgetSales",
					"Project_BudgetPurchase", "Project_BudgetCosts"

					Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

					' Any of the six budget amounts recomputes the property named after it with
					' the suffixes BC and CC, so each new budget field needs both companions. The
					' stored rates are used, not fresh calculator rates, and warnings are
					' refreshed afterwards.
					Properties(sender.Name & "BC").ManagedValue = currencyCalculator.ChangeUsingRate(
						CDec(sender.Value),
						Me.CurrencyId,
						currencyCalculator.BaseCurrency.Id,
						CDec(Properties("Project_CurrencyRate").Value)
					)

					Properties(sender.Name & "CC").ManagedValue = currencyCalculator.ChangeUsingRate(
						CDec(sender.Value),
						Me.CurrencyId,
						Me.CompanyCurrencyId,
						CDec(Properties("Project_Input_CurrencyRate").Value)
					)

					UpdateBudgetWarnings()

				Case "Runtime_BudgetHours"
					' Edits to the runtime hour fields are written back to the stored budget
					' fields, but only outside per-task mode, through UpdateBudgetProperty.
					UpdateBudgetProperty("Project_Budget_Hours", sender.Name)
				Case "Runtime_BudgetAccountedHours"
					UpdateBudgetProperty("Project_Budget_AccountedHours", sender.Name)
				Case "Runtime_BudgetClearableHours"
					UpdateBudgetProperty("Project_Budget_ClearableHours", sender.Name)

				Case "Project_BudgetPerTask"
					' Runtime read-only flags are updated first. Switching per-task mode on clears
					' the stored hour budgets, because the runtime fields then come from task
					' budgets. The budget is reloaded without disposing the previous one.
					UpdateProjectBudgetRuntimeProperties()
					If BudgetPerTask Then
						Properties("Project_Budget_Hours").Value = Nothing
						Properties("Project_Budget_AccountedHours").Value = Nothing
						Properties("Project_Budget_ClearableHours").Value = Nothing
					End If
					LoadBudget()

				Case "Project_TimeBudgetMonitoring"
					UpdateBudgetWarnings()
				Case "Project_AmountBudgetMonitoring"
					UpdateBudgetWarnings()

				Case "Project_Company_ID"
					Dim countryCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
					Dim newCompanyCurrencyId As Long
					' Clearing the company sets the company currency back to the base currency;
					' otherwise it becomes the selected company's currency.
					If sender.IsEmpty Then
						newCompanyCurrencyId = countryCalculator.BaseCurrency.Id
					Else
						newCompanyCurrencyId = countryCalculator.GetCompanyCurrency(CompanyId).Id

					End If

					Properties("Project_CC_Currency_ID").ManagedValue = newCompanyCurrencyId

				Case "Project_CC_Currency_ID"
					' Without a company there is no company currency to convert into, so rates and
					' CC budgets are left unchanged.
					If CompanyId = 0 Then
						' Company not set, CC will also not be set at this time
						Exit Sub

					End If

					Dim companyCurrId As Long = CompanyCurrencyId
					Dim currentCurrencyID As Long = CurrencyId
					Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

					Dim newCCRateSubBC As Decimal
					' When the company currency is the base currency, the project's base rate also
					' serves as the cross rate. Otherwise the calculator supplies it.
					If currencyCalculator.BaseCurrency.Id = companyCurrId Then
						newCCRateSubBC = CDec(Properties("Project_CurrencyRate").Value)
					Else
						newCCRateSubBC = currencyCalculator.GetCrossRate(currentCurrencyID, companyCurrId, CompanyId)
					End If

					' Current cross rate between IC and CC, do not covert this rate
					Properties("Project_Input_CurrencyRate").ManagedValue = newCCRateSubBC

					' The company rate is read from the calculator for the company's own currency.
					' The CC budgets are then rebuilt, and the BC budgets are left as they were.
					Properties("Project_CC_CurrencyRate").ManagedValue = currencyCalculator.GetExchangeRate(currencyCalculator.GetCompanyCurrency(CompanyId).Id, CompanyId)

					Properties("Project_BudgetCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_Budget").Value), currentCurrencyID, companyCurrId, newCCRateSubBC)
					Properties("Project_BudgetInternalCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetInternal").Value), currentCurrencyID, companyCurrId, newCCRateSubBC)
					Properties("Project_BudgetRecurringRevenuesCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetRecurringRevenues").Value), currentCurrencyID, companyCurrId, newCCRateSubBC)
					Properties("Project_BudgetSalesCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetSales").Value), currentCurrencyID, companyCurrId, newCCRateSubBC)
					Properties("Project_BudgetPurchaseCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetPurchase").Value), currentCurrencyID, companyCurrId, newCCRateSubBC)
					Properties("Project_BudgetCostsCC").ManagedValue = currencyCalculator.ChangeUsingRate(CDec(Properties("Project_BudgetCosts").Value), currentCurrencyID, companyCurrId, newCCRateSubBC)

				Case "Project_Account_ID"
					If Not sender.IsEmpty Then
						If Not Me.SuppressSubRequests Then
							' Services are counted only for a stored project, so a new project
							' counts 0.
							Dim services As Integer = 0
							If ID <> 0 Then
								services = CInt(GetSQLValue("SELECT COUNT(*) FROM terpServices WHERE Service_Project_ID=" & ID))
							End If

							Dim accountData = Me.Portal.GetSQLTableRow(
								"SELECT Account_Sales_Currency_ID, Account_Sales_PrizeGroup_Dimension_ID" &
								" FROM terpAccounts WHERE Account_ID=" & sender.GetValueSQL(True, DateFormat.GeneralDate))
							' Length 2 guards against a missing account row. An account without a
							' sales currency falls back to the base currency, and a price group is
							' copied only when it is set.
							If accountData IsNot Nothing AndAlso accountData.Length = 2 Then
								Dim accountCurrencyID As Long = CLng(accountData(0))
								If accountCurrencyID = 0 Then
									accountCurrencyID = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
								End If
								Dim prizeGroupDimensionId As Long = CLng(accountData(1))
								If prizeGroupDimensionId <> 0 Then
									Properties("Project_PrizeGroup_Dimension_ID").ManagedValue = prizeGroupDimensionId
								End If

								' A new project, or one without services, simply takes the
								' account's currency.
								If ID = 0 OrElse services = 0 Then
									Properties("Project_Currency_ID").ManagedValue = accountCurrencyID
									Exit Sub
								End If

								' Otherwise the currency is kept, because it is locked after
								' saving. When the currency differs from the account's, a history
								' entry shows the account currency instead.
								If accountCurrencyID <> CLng(Properties("Project_Currency_ID").Value) Then
									Dim data As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
									data("Currency_ID") = Portal.Cache.GetItemTextShort(accountCurrencyID)
									data("Project_Account_ID") = Portal.Cache.GetItemTextMedium(CType(sender.Value, Long))
									Dim additionalInfo As String = GetCaptionByKey("ProjectChangeCurrency")
									additionalInfo = ReplaceSQL(additionalInfo, False, data)
									Me.Host.AddHistoryEntry("Project_Currency_ID", additionalInfo, "currency", 0, "", True, 0, 0)
								End If

							End If

						End If
					End If
			End Select

		End Sub

		Private Sub UpdateBudgetProperty(ByVal propertName As String, ByVal runtimePropertName As String)
			' Writes only outside per-task mode and only when the value differs, so warnings are
			' rebuilt once per real change. Example: runtime 40 and stored 35 sets stored to 40.
			If Not Me.BudgetPerTask Then
				Dim total As Decimal = CDec(Properties(runtimePropertName).Value)
				If CDec(Properties(propertName).Value) <> total Then
					Properties(propertName).Value = total
					UpdateBudgetWarnings()
				End If
			End If
		End Sub

		Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
			MyBase.OnPropertyValidate(sender, NewValue, cancel)
			Select Case sender.Name
				Case "Project_Company_ID"
					' Checks only stored projects that are not already cancelled, and only when a
					' company is given or the current company currency is not the base currency.
					If ID <> 0 AndAlso Not cancel AndAlso
					   (NewValue IsNot Nothing OrElse
					   CompanyCurrencyId <> CurrencyCalculatorFactory.Instance.BaseCurrency.Id) Then
						Dim sql As New StringBuilder
						sql.Append("SELECT COUNT(*) FROM terpServices JOIN terpProjects ON Service_Project_ID = Project_ID")
						sql.Append(" WHERE Project_ID = ").Append(ID)
						' With a new company, the project blocks the change if it has services and
						' that company's base currency differs from the project's company
						' currency. Clearing the company blocks it if any service exists at all.
						If NewValue IsNot Nothing Then
							sql.Append(" AND EXISTS(SELECT 1 FROM terpCompanies WHERE Company_Base_Currency_ID <> Project_CC_Currency_ID AND Company_ID = ")
							sql.Append(CLng(NewValue)).Append(")")
						End If
						If CInt(GetSQLValue(sql.ToString())) > 0 Then
							cancel = True
							MsgBox("NoChangeOfCompanyCurrencyPossible", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing)
						End If
					End If
				Case "Project_BudgetPerTask"
					' Turning per-task mode on in a stored project is refused while services of a
					' fixed object type exist without a task.
					If ID <> 0 AndAlso CBool(NewValue) AndAlso CInt(GetSQLValue("SELECT COUNT(*) FROM terpServices WHERE Service_Project_ID = " & CStr(ID) & " AND Service_ProjectTask_ID IS NULL AND Service_BOID = " & CStr(Portal.GetItemIDbyGUID("faf108a1-c9cc-4d42-9357-e8021cd5dad1")))) > 0 Then
						cancel = True
						MsgBox("BudgetPerTaskIsNotAllowed", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing)
					End If
			End Select
		End Sub

		Protected Overrides Sub SetReadOnly()
			MyBase.SetReadOnly()

			' avoid changing the currency after the project has been saved
			If ID <> 0 Then
				Properties("Project_Currency_ID").ReadOnly = True
			End If

		End Sub

		Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
			MyBase.OnSyncUIState(reason)

			' A Nothing reason is a full sync, so the task tree is reloaded.
			If reason Is Nothing Then
				Dim tgProjectsTasks As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(Host.Control("TGProjectsTasks"), OblaTec.BW2Browser.Controls.TreeGrid)
				If tgProjectsTasks IsNot Nothing Then tgProjectsTasks.RefreshData()
			End If
			Try
				' The services grid becomes read-only when the status dimension's custom bit 02
				' lookup returns 0, and the customer service grid when bit 01 returns 0. Lookup
				' errors are ignored.
				If reason Is Nothing OrElse reason.Name = "Project_Status_Dimension_ID" Then
					Dim tgServices As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGServices"), OblaTec.BW2Browser.Controls.TreeGrid)
					If tgServices IsNot Nothing Then tgServices.ReadOnly = (Portal.Cache.GetItemID(CLng(Properties("Project_Status_Dimension_ID").Value), "[{Dimension_CustomBit02}]") = 0)
					tgServices = CType(Host.Control("TGCustomerService"), OblaTec.BW2Browser.Controls.TreeGrid)
					If tgServices IsNot Nothing Then tgServices.ReadOnly = (Portal.Cache.GetItemID(CLng(Properties("Project_Status_Dimension_ID").Value), "[{Dimension_CustomBit01}]") = 0)
				End If
			Catch
			End Try
		End Sub

		''' <summary>
		''' Budget data is loaded
		''' </summary>
		Private Sub OnBudgetDataLoaded(ByVal sender As Object, ByVal args As EventArgs) Handles m_BudgetInfo.BudgetDataLoaded
			' The load event can arrive after the item was closed, and is ignored then.
			If Not Me.IsClosed Then
				UpdateBudgetDisplayValues()
			End If
		End Sub

		Protected Overridable Sub UpdateProjectBudgetRuntimeProperties()
			' The runtime hour fields are editable only outside per-task mode. There they mirror
			' the stored Project_Budget_* values; in per-task mode UpdateBudgetDisplayValues fills
			' them from task budgets.
			Dim perTask = Me.BudgetPerTask
			Properties("Runtime_BudgetHours").ReadOnly = perTask
			Properties("Runtime_BudgetAccountedHours").ReadOnly = perTask
			Properties("Runtime_BudgetClearableHours").ReadOnly = perTask

			If Not perTask Then
				' Effectively copy values of "Project_Budget_*" properties to their runtime properties,
				' only if the per task mode is not active
				Properties("Runtime_BudgetHours").ManagedValue = Properties("Project_Budget_Hours").Value
				Properties("Runtime_BudgetAccountedHours").ManagedValue = Properties("Project_Budget_AccountedHours").Value
				Properties("Runtime_BudgetClearableHours").ManagedValue = Properties("Project_Budget_ClearableHours").Value

			End If
		End Sub

		Protected Overridable Sub UpdateBudgetDisplayValues()
			If m_BudgetInfo IsNot Nothing Then
				' Task hour totals replace the runtime hours only in per-task mode.
				If Me.BudgetPerTask Then
					Properties("Runtime_BudgetHours").ManagedValue = m_BudgetInfo.TaskBudgetEffectiveHours
					Properties("Runtime_BudgetAccountedHours").ManagedValue = m_BudgetInfo.TaskBudgetAccountedHours
					Properties("Runtime_BudgetClearableHours").ManagedValue = m_BudgetInfo.TaskBudgetClearableHours
				End If

				Properties("Runtime_ServiceHours").ManagedValue = m_BudgetInfo.ServiceEffectiveHours
				Properties("Runtime_ServiceAccountedHours").ManagedValue = m_BudgetInfo.ServiceAccountedHours
				Properties("Runtime_ServiceClearableHours").ManagedValue = m_BudgetInfo.ServiceClearableHours

				Properties("Runtime_CostAmounts").ManagedValue = m_BudgetInfo.ServiceCosts
				Properties("Runtime_ClearableAmounts").ManagedValue = m_BudgetInfo.ServiceRevenue
				' Project costs add up service, expense and purchase invoice costs; for example
				' 500 + 200 + 300 = 1000.
				Properties("Runtime_ProjectCostsAmounts").ManagedValue = m_BudgetInfo.ServiceCosts + m_BudgetInfo.ExpenseCosts + m_BudgetInfo.PurchaseInvoicesAmounts
				Properties("Runtime_SalesAmounts").ManagedValue = m_BudgetInfo.SalesInvoicesAmount
				' Once set, this runtime value is what OfferedAmounts returns instead of running
				' its own query.
				Properties("Runtime_OfferedAmounts").ManagedValue = m_BudgetInfo.SalesOffersAmounts
				Properties("Runtime_PurchaseAmounts").ManagedValue = m_BudgetInfo.PurchaseInvoicesAmounts

				UpdateBudgetWarnings()
			End If
		End Sub

		Protected Overridable Sub UpdateBudgetWarnings()
			' Without a budget or a host, nothing is changed, not even the removal of old entries.
			If m_BudgetInfo IsNot Nothing AndAlso Me.Host IsNot Nothing Then
				Dim propertiesToAdd = New List(Of String)
				' All five warning entries are removed first, so that warnings that no longer
				' apply disappear.
				For Each entry In {"ProjectBudgetEffectiveHoursWarning", "ProjectBudgetAccountedHoursWarning", "ProjectBudgetClearableHoursWarning", "ProjectBudgetCostAmountWarning", "ProjectBudgetClearableAmountWarning"}
					Host.RemoveHistoryEntry(entry)
				Next

				' Only keys enabled by the monitoring flags are shown, and each key shows only
				' when a message was built for it below.
				If CBool(Properties("Project_TimeBudgetMonitoring").Value) Then
					propertiesToAdd.AddRange(New String() {"ProjectBudgetEffectiveHoursWarning", "ProjectBudgetAccountedHoursWarning", "ProjectBudgetClearableHoursWarning"})
				End If
				If CBool(Properties("Project_AmountBudgetMonitoring").Value) Then
					propertiesToAdd.AddRange(New String() {"ProjectBudgetCostAmountWarning", "ProjectBudgetClearableAmountWarning"})
				End If

				If propertiesToAdd.Count > 0 Then
					Dim onDemandMessage As New Dictionary(Of String, String)
					If Me.BudgetPerTask Then
						If m_BudgetInfo.AreTaskBudgetsLoaded Then
							' In per-task mode, hour warnings appear once task budgets are loaded.
							' The effective hours warning also fires for employee overruns.
							If m_BudgetInfo.TaskBudgetOverrunEffectiveHoursCount > 0 OrElse
								m_BudgetInfo.EmployeeBudgetOverrunEffectiveHoursCount > 0 Then
								Dim effectiveHoursOverrun As String = String.Format(GetCaptionByKey("ProjectTaskBudgetOverrunEffectiveHoursWarning"), m_BudgetInfo.TaskBudgetOverrunEffectiveHours, m_BudgetInfo.TaskBudgetOverrunEffectiveHoursCount, m_BudgetInfo.EmployeeBudgetOverrunEffectiveHours, m_BudgetInfo.EmployeeBudgetOverrunEffectiveHoursCount)
								onDemandMessage.Add("ProjectBudgetEffectiveHoursWarning", effectiveHoursOverrun)
							End If
							If m_BudgetInfo.TaskBudgetOverrunAccountedHoursCounter > 0 Then
								Dim accountedHoursOverrun As String = String.Format(GetCaptionByKey("ProjectTaskBudgetOverrunAccountedHoursWarning"), m_BudgetInfo.TaskBudgetOverrunAccountedHours, m_BudgetInfo.TaskBudgetOverrunAccountedHoursCounter)
								onDemandMessage.Add("ProjectBudgetAccountedHoursWarning", accountedHoursOverrun)
							End If
							If m_BudgetInfo.TaskBudgetOverrunClearableHoursCounter > 0 Then
								Dim clearableHoursOverrun As String = String.Format(GetCaptionByKey("ProjectTaskBudgetOverrunClearableHoursWarning"), m_BudgetInfo.TaskBudgetOverrunClearableHours, m_BudgetInfo.TaskBudgetOverrunClearableHoursCounter)
								onDemandMessage.Add("ProjectBudgetClearableHoursWarning", clearableHoursOverrun)
							End If
						End If
					Else
						If m_BudgetInfo.AreServicesLoaded Then
							' Outside per-task mode, service hours are compared with the stored
							' hour budgets. Example: budget 100 and effective 112 gives a warning
							' for 12.
							Dim budgetHours As Decimal = CDec(Properties("Project_Budget_Hours").Value)

							If m_BudgetInfo.ServiceEffectiveHours > budgetHours Then
								Dim effectiveHoursOverrun As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunEffectiveHoursWarning"), m_BudgetInfo.ServiceEffectiveHours - budgetHours)
								onDemandMessage.Add("ProjectBudgetEffectiveHoursWarning", effectiveHoursOverrun)
							End If

							budgetHours = CDec(Properties("Project_Budget_AccountedHours").Value)
							If m_BudgetInfo.ServiceAccountedHours > budgetHours Then
								Dim accountedHoursOverrun As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunAccountedHoursWarning"), m_BudgetInfo.ServiceAccountedHours - budgetHours)
								onDemandMessage.Add("ProjectBudgetAccountedHoursWarning", accountedHoursOverrun)
							End If
							budgetHours = CDec(Properties("Project_Budget_ClearableHours").Value)
							If m_BudgetInfo.ServiceClearableHours > budgetHours Then
								Dim clearableHoursOverrun As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunClearableHoursWarning"), m_BudgetInfo.ServiceClearableHours - budgetHours)
								onDemandMessage.Add("ProjectBudgetClearableHoursWarning", clearableHoursOverrun)
							End If
						End If
					End If

					' Amount warnings do not depend on per-task mode. Service costs are compared
					' with the internal budget, and service revenue with Project_Budget.
					If m_BudgetInfo.AreServicesLoaded Then
						Dim budgetCost As Decimal = CDec(Properties("Project_BudgetInternal").Value)
						If m_BudgetInfo.ServiceCosts > budgetCost Then
							Dim costsOverrun As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunServiceCostsWarning"), m_BudgetInfo.ServiceCosts - budgetCost)
							onDemandMessage.Add("ProjectBudgetCostAmountWarning", costsOverrun)
						End If

						budgetCost = CDec(Properties("Project_Budget").Value)
						If m_BudgetInfo.ServiceRevenue > budgetCost Then
							Dim revenueOverrun As String = String.Format(GetCaptionByKey("ProjectBudgetOverrunServiceRevenueWarning"), m_BudgetInfo.ServiceRevenue - budgetCost)
							onDemandMessage.Add("ProjectBudgetClearableAmountWarning", revenueOverrun)
						End If
					End If

					For Each propertyName In propertiesToAdd
						If onDemandMessage.ContainsKey(propertyName) Then
							Host.AddHistoryEntry(propertyName, onDemandMessage(propertyName), "msgbox1", 0, "", False, 0, 0)
						End If
					Next
				End If
			End If
		End Sub

		Public Shared Sub CopyMembers(ByVal Portal As BW2Browser.Portal, ByVal FromProjectID As Long, ByVal NewProjectGUID As String)
			'Copy project's members from a Source project to a new (or existing) project

			Try
				' ObjectGUID and ChildRestrictionWhere are parallel arrays indexed by tx, so they
				' must keep the same length.
				Dim ObjectGUID As String() = {
				  "4dbffba9-d2f6-4020-bf47-0510ee865300"}

				Dim ChildRestrictionWhere As String() = {"ProjectPersonnel_Project_ID=" & FromProjectID}

				Using Dbs As DBScript = Portal.CreateDBScript
				Dbs.AddBeginTransaction()
				Dbs.AddCommitAllTransactionsOnExecute()

				Using tempStream As New MemoryStream
				Dim bw As New BinaryWriter(tempStream)

				' The source project ID is translated to the target project's GUID, and rows are
				' exported as new items, so the copies point at the new project.
				Dim ibti As New Portal.ItemTranslatorInfo
				ibti.AddTranslateIDToGuid(FromProjectID, NewProjectGUID)
				ibti.ExportAsNewItems = True

				Dim boi As BusinessObjectInfo
				Dim childCount As Integer = 0

				Dim sqlFlags As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
				sqlFlags("Parent.Item_ID") = FromProjectID

				For tx As Integer = 0 To ObjectGUID.GetUpperBound(0)
					If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(ObjectGUID(tx)) Then
						boi = Portal.ConfigurationInfo.BusinessObjectInfos(ObjectGUID(tx))
						' Each export block is preceded by its object GUID, and childCount counts
						' the blocks, so the import loop can read back the same number of blocks
						' in order.
						bw.Write(boi.GUID)
						Portal.ExportAllItems(boi, bw, Portal.Application.StartItem.ReplaceSQL(ChildRestrictionWhere(tx), True, sqlFlags), "", ibti)
						childCount += 1
					ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(ObjectGUID(tx)) Then
						For Each boi In Portal.ConfigurationInfo.BusinessObjectGroupInfos(ObjectGUID(tx)).Members
							bw.Write(boi.GUID)
							Portal.ExportAllItems(boi, bw, Portal.Application.StartItem.ReplaceSQL(ChildRestrictionWhere(tx), True, sqlFlags), "", ibti)
							childCount += 1
						Next
					Else
						Portal.Trace.Log("Invalid GUID in CopyMembers ignored: " & ObjectGUID(tx), Portal)
					End If
				Next

				tempStream.Seek(0, SeekOrigin.Begin)
				Dim br As New BinaryReader(tempStream)
				For ix As Integer = 0 To childCount - 1
					Dim guid As String = br.ReadString
					boi = Portal.ConfigurationInfo.BusinessObjectInfos(guid)
					Portal.ImportTable(br, Dbs, False, boi, True, BusinessObjectInfo.ExportDataStyle.Synchronize, ibti)
				Next

				' The import can defer references it cannot settle at once; these are resolved
				' before the script executes.
				Dim resolveStack As ArrayList = CType(Dbs("ImportResolveLater"), ArrayList)
				If resolveStack IsNot Nothing Then
					ResolveStruct.Resolve(Portal, Dbs, resolveStack)
				End If

				br.Close()
				bw.Close()

				Dbs.Execute()
				End Using
				End Using

			Catch ex As Exception
				' Any failure is only logged; no rows are written because Execute was not reached.
				Portal.Trace.Log(ex, Portal)
			End Try

		End Sub

		Protected Overrides Sub OnCheckReadOnly()
			' Applies the currency lock whenever the read-only state is checked again.
			MyBase.OnCheckReadOnly()
			SetReadOnly()
		End Sub

		''' <summary>
		''' The text after "AddMembers:" in each key is the mode that AddMembers reads. A
		''' configuration lookup that throws is only logged, and the items after it are not added.
		''' </summary>
		Private Sub InitMemberButtons()
			Try
				' Manager button
				Menus.Add("AddMembers:Manager", "AddManager", "documentsecurity_project")

				' Other member buttons
				Dim mnu As MenuItem = Menus.Add("MemberNewChildren", "", "new")
				Dim job As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos("a4c1dd60-bc8d-4b51-b832-22b7a4b50101") ' "job element"
				mnu.Add("AddMembers:a4c1dd60-bc8d-4b51-b832-22b7a4b50101", job.CurrentCaption, job.PictureKey, job.CurrentCaption)
				Dim grp As BusinessObjectGroupInfo = Portal.ConfigurationInfo.BusinessObjectGroupInfos("bf18e7d7-ffc0-4899-bb91-76b7411fdb6e") ' "employee tree"
				mnu.Add("AddMembers:bf18e7d7-ffc0-4899-bb91-76b7411fdb6e", grp.CurrentCaption, grp.PictureKey, grp.CurrentCaption)

			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End Sub

		Private Sub ConfigureAdditionalMemberButtons()
			Try
				Dim ctl As OblaTec.BW2Browser.Forms.Control = Host.Control("TGMembers")
				If ctl IsNot Nothing Then
					Dim tgMembers As OblaTec.BW2Browser.Controls.TreeGrid = CType(ctl, OblaTec.BW2Browser.Controls.TreeGrid)
					' Adds the manager button once. Its enabled state is fixed from IsEnabled at
					' that moment.
					If Not (tgMembers.ToolBar.Exists("AddMembers:Manager")) Then
						' Append the AddManager button if not already present
						Dim iPos As Integer = tgMembers.ToolBar.AddCell(False)
						Dim mnuManager As MenuItem = Menus.Item("AddMembers:Manager")
						mnuManager.Enabled = IsEnabled()
						tgMembers.ToolBar.Add(mnuManager, True, iPos)
					End If
				End If

			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End Sub

		Private Sub ConfigureCreateMemberButtons(ByVal sender As Control, ByVal e As ControlEventArg)
			Dim newItemMenu As QueryMenuItemEnabled = CType(e, QueryMenuItemEnabled)
			' On the first "Custom" query, adds a disabled placeholder that marks the insert as
			' done, then places the member creation buttons at positions 0, 1 and so on, in menu
			' order.
			If newItemMenu.Key = "Custom" Then
				Dim ctlProjectMembers As OblaTec.BW2Browser.Controls.TreeGrid = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
				' Add the 'AddMember' header if not already present
				If Not ctlProjectMembers.ToolBar.Exists("AddMembersTest") Then
					ctlProjectMembers.ToolBar.Add("AddMembersTest", 0, "")
					ctlProjectMembers.ToolBar.Item("AddMembersTest").Enabled = False
					newItemMenu.Handled = True

					' Add the member creation menu buttons at the beginning of the toolbar
					Dim enabled = IsEnabled()
					Dim mnu() As MenuItem = Menus.Item("MemberNewChildren").GetChildren
					For Each mnuNew As MenuItem In mnu
						mnuNew.Enabled = enabled
						ctlProjectMembers.ToolBar.AddAtPosition(mnuNew, Array.IndexOf(mnu, mnuNew))
					Next
				End If
			End If
		End Sub

		Private Sub AddMembers(ByVal Key As String)
			' Does nothing for a read-only item.
			If Not Me.ReadOnly Then

				Dim treeGridMembers As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGMembers"), OblaTec.BW2Browser.Controls.TreeGrid)
				Dim members() As Long = Nothing
				Dim btn As MessageBoxButton = MessageBoxButton.OK
				Dim addManagers As Boolean = False
				Dim mode As String = Key.Substring("AddMembers:".Length)

				' Manager mode opens no dialog. It takes the up to four personnel fields of the
				' project, skipping 0, duplicates and people already in the member table, and adds
				' them as managers. Example: fields 7, 7, 9 (already a member) and 0 give {7}.
				If mode = "Manager" Then
					' Add Fall back option for the manager selection
					' Also check whether any of the existing members has been assigned as manager employee
					Dim projectMemberEmployeeTable = GetTable("SELECT DISTINCT ProjectPersonnel_Personnel_ID FROM terpProjectsPersonnels WHERE ProjectPersonnel_Project_ID =" & Me.ID)
					' True when the member table has rows. When False, every personnel value is
					' taken without a lookup.
					Dim projectMemberEmployeeColumnIndex As Boolean = projectMemberEmployeeTable IsNot Nothing AndAlso projectMemberEmployeeTable.RowCount > 0

					' check if there is a personnelid in the project
					Dim addPersonnelAfterNewCreations As New ArrayList
					For n As Integer = 0 To 3
						Dim key2 As String = ""
						Select Case n
							Case 0 : key2 = "Project_Personnel_ID"
							Case 1 : key2 = "Project_Execution_Personnel_ID"
							Case 2 : key2 = "Project_Coach_Personnel_ID"
							Case 3 : key2 = "Project_Assistent_Personnel_ID"
						End Select

						Dim personnelColumn As Long = CLng(Properties(key2).Value)
						If personnelColumn <> 0 AndAlso Not addPersonnelAfterNewCreations.Contains(personnelColumn) Then
							If Not projectMemberEmployeeColumnIndex OrElse projectMemberEmployeeTable.GetRowIndex(personnelColumn, "ProjectPersonnel_Personnel_ID") < 0 Then
								addPersonnelAfterNewCreations.Add(personnelColumn)
							End If
						End If
					Next

					If addPersonnelAfterNewCreations.Count > 0 Then
						ReDim members(addPersonnelAfterNewCreations.Count - 1)
						addPersonnelAfterNewCreations.CopyTo(members)
						addManagers = True
					Else
						' With no one left to add, Cancel makes the save step below skip.
						btn = MessageBoxButton.Cancel
					End If
				Else
					' Other modes browse the source named by the key, excluding personnel who are
					' already members of this project.
					Dim restriction As String = "[{IDFIELD}] NOT IN (SELECT ProjectPersonnel_Personnel_ID FROM terpProjectsPersonnels WHERE ProjectPersonnel_Project_ID =" & ID & " AND ProjectPersonnel_BOID = [{GetItemIDByGuid(4dbffba9-d2f6-4020-bf47-0510ee865300)}])"
					members = BrowseMultiSelect(mode, restriction, "", btn)
				End If

				If btn = MessageBoxButton.OK AndAlso members IsNot Nothing AndAlso members.GetUpperBound(0) >= 0 Then
					' An unsaved project is saved first, so the new members can refer to its ID.
					' Member IDs of 0 are skipped, all members are written in one transaction, and
					' then the grid is reloaded.
					If ID = 0 Then Save()

					Using Dbs As DBScript = Portal.CreateDBScript
						Dbs.AddBeginTransaction()
						Dbs.AddCommitAllTransactionsOnExecute()

						For Each memberId In members
							If memberId <> 0 Then
								CreateMember(memberId, addManagers).SaveAndCloseToDBScript(Dbs, False)
							End If
						Next

						Dbs.Execute()
					End Using

					treeGridMembers.RefreshData()
				End If
			End If
		End Sub

		Private Function IsEnabled() As Boolean
			' Buttons are disabled for read-only items, under Read protection, or when the item is
			' locked without being reserved.
			If [ReadOnly] Then
				Return False
			ElseIf Host.Protection = RoleProtector.ProtectionLevel.Read Then
				Return False
			ElseIf Me.Locked AndAlso Not Me.Reserved Then
				Return False
			Else
				Return True
			End If
		End Function

		Public Function CreateMember(ByVal employeeOrTeamId As Long, ByVal isManager As Boolean) As BusinessItem
			' The member is returned unsaved. For an unsaved project it refers to a ResolveID
			' built from UniqueId, which is resolved when the script runs. AllowServices is always
			' True.
			Dim member As BusinessItem = CreateItem(Business.Constants.Projects.Objects.ProjectMember.Guid, False)
			If ID <> 0 Then
				member.Properties("ProjectPersonnel_Project_ID").ManagedValue = ID
			Else
				member.Properties("ProjectPersonnel_Project_ID").ManagedValue = New ResolveID(Me.UniqueId)
			End If
			member.Properties("ProjectPersonnel_Personnel_ID").ManagedValue = employeeOrTeamId
			member.Properties("ProjectPersonnel_AllowServices").ManagedValue = True
			member.Properties("ProjectPersonnel_IsManager").ManagedValue = isManager
			Return member
		End Function

		Protected Sub ConvertToOpportunity(ByVal dbs As DBScript,
		ByVal projectTaskBoi As OblaTec.BW2Browser.Infos.BusinessObjectInfo,
		ByVal subProjectBoi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
			' get boi
			Dim opportunityProjectBoi As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("4023bdc4-287d-432b-9752-2ddb45320d93")
			' Both object infos are looked up by fixed GUIDs. Every step below is only queued into
			' the caller's dbs, and nothing is executed here.
			Dim opportunityTaskBoi As BusinessObjectInfo = dbs.Portal.ConfigurationInfo.BusinessObjectInfos("33b6e1f2-d9d8-4790-9a7e-7113e28f2883")

			' change the project
			' the status is set to open to prevent the deletion of the task that represent the corresponding opportunity
			' the status will be reset to "ready to analyze" as soon the project is saved
			ConvertTo(opportunityProjectBoi, dbs)
			' The status is set to a fixed dimension found by GUID, and the closing dimension is
			' cleared.
			dbs.AddSQL("UPDATE terpProjects SET Project_Closing_Dimension_ID = NULL, Project_Status_Dimension_ID = @1 WHERE Project_ID = @2",
				dbs.Portal.GetItemIDbyGUID("6fb57196-156b-44d9-8539-c561229e06de"),
				Me.ID)

			' convert the all project task that are not already converted into an opportunity
			' as this is a conversion into opportunity ... the result is no longer a subproject
			Dim projectTasksTable = dbs.Portal.GetTableNoCacheUpdate(
				"SELECT ProjectTask_ID " &
				"FROM terpProjectsTasks " &
				"WHERE ProjectTask_Project_ID=" & CStr(Me.ID) &
				" AND ProjectTask_BOID=" & CStr(projectTaskBoi.ID) &
				" ORDER BY ProjectTask_NodeOrder")

			' Tasks of the given task type are converted in node order and made top level, with
			' NodeOrder 1, 2, 3 and so on; for example tasks A, B, C get 1, 2, 3 with no parent.
			For iRow As Integer = 0 To projectTasksTable.RowCount - 1
				Dim projectTaskId As Long = CLng(projectTasksTable.GetValue(iRow, 0)) ' 0 = ProjectTask_ID

				' convert the task into an opportunity
				dbs.AddConvertTo(projectTaskId, projectTaskBoi, opportunityTaskBoi)
				' reset their structure after they are moved to the opportunity project
				dbs.AddSQL("UPDATE terpProjectsTasks SET ProjectTask_Parent_ProjectTask_ID = NULL, ProjectTask_NodeOrder = @1 WHERE ProjectTask_ID = @2", iRow + 1, projectTaskId)
			Next

			' delete all subproject task that are not convertible into opportunities
			' these deleted project tasks are holding subprojects
			' the deleted subprojects will need to have been already loaded otherwise,
			' they will get deleted from the SQL server but will remain with a {deleted} status
			dbs.AddDeleteItemsUnchecked("SELECT ProjectTask_ID " &
			  "FROM terpProjectsTasks " &
			  "WHERE ProjectTask_Project_ID = " & CStr(Me.ID) &
			  " AND ProjectTask_BOID <> " & CStr(opportunityTaskBoi.ID), subProjectBoi)
		End Sub

	End Class
End Namespace
