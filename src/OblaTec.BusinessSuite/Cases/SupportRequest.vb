' Implements a service-order case that can own a hidden delivery note holding its product lines,
' and can have an optional workflow that controls its status. OnCreate opens any linked delivery
' note, adds runtime properties and builds the workflow wrapper. OnLayout, OnPropertyChanged and
' the server-event handlers then keep the note and the case's mirrored amount and header fields in
' step. Product-line methods create the note lazily on the first line, either interactively or
' into a DBScript, and delete it when its last line goes. The nested workflow and bookmark classes
' create, continue and inspect the workflow instance, while the IsContinueWorkflow flag suspends
' locking and read-only checks during a run.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Controls
Imports Nortavex.Accounts.Search.Interface

Imports Nortavex
Imports Nortavex.ObjectModel
Imports OblaTec.BusinessSuite.Sales.Documents
Imports OblaTec.BusinessSuite.Documents
Imports OblaTec.BW2Browser.Reports
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.Workflows
Imports NortaVex.Business.CRM.Cases
Imports OblaTec.BusinessSuite.Cases.Services
Imports Nortavex.Business.Projections
Imports Nortavex.BW2Client.Extensions.Grid
Imports Nortavex.BW2Client.Extensions
Imports Task = System.Threading.Tasks.Task

Namespace Cases
	''' <summary>
	''' A case business item that also answers rich-content requests for its HTML properties through
	''' IRichContentItem. Most behaviour hangs off the platform's item lifecycle overrides: create,
	''' open, layout, save, close and server events.
	''' </summary>
	Public Class SupportRequest
		Inherits CaseBase
		Implements IRichContentItem

		Const DeliveryNoteHasItemsResultSetName As String = "DeliveryNoteHasItems"

		''' <summary>
		''' Menu key shared by four places: OnCreate registers the menu, OnLayout puts it on the
		''' checklist grid toolbar, ConfigureChecklistGridEnabled enables or disables it, and
		''' OnMenuItemClick reacts to it.
		''' </summary>
		Const ImportChecklistFromServicePlanMenuKey As String = "ImportChecklistFromServicePlan"
		''' <summary>
		''' One HtmlImageService per HTML property name, built on first access rather than at
		''' construction. The factory reads the overridable HtmlPropertyNames when it runs, so names
		''' a subclass adds are included. ExecutionAndPublication lets only one thread run the
		''' factory, and every caller gets that same dictionary.
		''' </summary>
		Private ReadOnly m_htmlImageServices As New Lazy(Of Dictionary(Of String, HtmlImageService))(
			Function()
				Dim dic As New Dictionary(Of String, HtmlImageService)
				For Each propertyName In HtmlPropertyNames
					' Keys are exactly the names from HtmlPropertyNames. GetEmbeddedImages and
					' SetEmbeddedImages index by property name, so asking for any other name
					' throws KeyNotFoundException.
					dic.Add(propertyName, New HtmlImageService(Me, propertyName, "GetServiceOrderImage"))
				Next
				Return dic
			End Function, Threading.LazyThreadSafetyMode.ExecutionAndPublication)

		''' <summary>
		''' Set in OnCreate through the overridable GetSupportRequestWorkflow. It is Nothing before
		''' OnCreate, which is why HasWorkflow tests it for Nothing.
		''' </summary>
		Protected m_WorkflowInfo As SupportRequestWorkflow

		''' <summary>
		''' The open delivery note carrying this case's product lines, or Nothing when there is
		''' none. OnCreate, CreateDeliveryNote, CreateProductItemToDbscript and the server-event
		''' handlers assign it. OnClose and a full line deletion clear it.
		''' </summary>
		Private m_DeliveryNote As DeliveryNote
		''' <summary>
		''' True only while CreateDeliveryNote saves the case and opens the new note.
		''' OnServerEventItemUpdated checks it so it does not open or drop the note halfway through
		''' that creation.
		''' </summary>
		Private m_DeliveryNoteJustCreated As Boolean = False
		''' <summary>
		''' Set once CreateProductItemToDbscript has created the note inside a DBScript, where the
		''' note has no database row until the script runs. From then on, CreateProductItem and
		''' AssignDeliveryNoteProperty throw instead of saving the note on their own.
		''' </summary>
		Private m_DeliveryNoteWasCreatedToDbScript As Boolean = False
		''' <summary>
		''' Current status dimension ID. SetReadOnly, OnBeforeSave, AutomaticUnPacking and the
		''' checklist grid compare it with the closed status. CaseStatusAllowProductItems uses it to
		''' read the status's flag.
		''' </summary>
		Public ReadOnly Property StatusId As Long
			Get
				Return Properties("Case_Status_Dimension_ID").ValueAsInt64
			End Get
		End Property

		Private ReadOnly Property HtmlImageServices As Dictionary(Of String, HtmlImageService)
			Get
				Return m_htmlImageServices.Value
			End Get
		End Property


		''' <summary>
		''' This event is raised when some property value is required.
		''' For example when the item is validating and the source of a html property is needed.
		''' To mark a property as such assign a calculationcode that will call OnPropertyNeedsData. 
		''' </summary>
		''' <remarks></remarks>
		Public Event PropertyNeedsData(sender As Object, e As RichContentEventArgs) _
			Implements IRichContentItem.PropertyNeedsData


		''' <summary>
		''' Contains the list of base names of html properties for this type.
		''' Those properties are passed to the outlook addin for initial editing.
		''' </summary>
		''' <remarks></remarks>
		Protected Shared ReadOnly StandardHtmlPropertyNames As String() = New String() _
		{
			"Case_Remarks", _
			"Case_Solution", _
			"Case_CustomerExpectations", _
			"Case_RemarksReview", _
			"Case_RemarksRelease", _
			"Case_RemarksResponsible"}

		''' <summary>
		''' Base names of the HTML properties; subclasses may override to add names. The same
		''' sequence feeds the image-service dictionary and the PropertyNeedsData raises in
		''' OnCheckForSave and OnBeforeSave, so those stay aligned.
		''' </summary>
		Protected Overridable ReadOnly Property HtmlPropertyNames As IEnumerable(Of String)
			Get
				Return StandardHtmlPropertyNames
			End Get
		End Property

		''' <summary>
		''' Stored foreign key of the delivery note. OnCreate, OnHide, AssertLeaseObject and the
		''' server-event handlers treat 0 as meaning the case has no note.
		''' </summary>
		Public ReadOnly Property HiddenDeliveryNoteId As Long
			Get
				Return CLng(Properties("Case_DeliveryNote_SalesDocument_ID").Value)
			End Get
		End Property


		''' <summary>
		''' Runs in order: base creation; copying the remarks from the parent activity when the case
		''' is new; opening the linked note; adding runtime properties and the checklist menu;
		''' building the workflow wrapper; and finally locking the header fields tied to the note.
		''' The wrapper is built after Runtime_Case_WorkflowInstance_Guid is added, because its
		''' HasInstance reads that property.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' An ID of 0 means the case has not been saved yet, so the remarks are copied only
			' when the item is first created.
			If ID = 0 Then
				'
				' if this is a new support request, copy the remarks of associated activity to the remarks property
				'
				Try
					' The parent must be open and must expose Activity_Remarks. Blank remarks are
					' skipped, so Case_Remarks keeps whatever the base creation gave it.
					If ((Me.Parent IsNot Nothing) AndAlso (Me.Parent.IsClosed = False) AndAlso Parent.Properties.Exists("Activity_Remarks")) Then
						Dim remarks As String = Parent.Properties("Activity_Remarks").ValueAsString
						If ((remarks IsNot Nothing) AndAlso (remarks.Length > 0)) Then
							Dim pictures As Dictionary(Of String, Byte()) = Nothing
							'
							' update email pictures with CId
							'
							If Parent.BusinessObject.ID = Constants.Activities.Objects.Email.Id Then
								pictures = DirectCast(Parent, Activities.EmailBase).Pictures

								If pictures IsNot Nothing Then
									If pictures.Count > 0 Then
										pictures = New Dictionary(Of String, Byte())(pictures)

									Else
										pictures = Nothing
									End If
								End If

							End If
							' Any exception raised anywhere in this block is caught. Case_Remarks
							' then stays as it was and creation goes on.
							Properties("Case_Remarks").Value = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(remarks, Nothing, False, pictures)
						End If
					End If

				Catch ex As Exception

				End Try
			End If

			' The whole delivery-note feature is gated by this registry switch. When it is off,
			' m_DeliveryNote stays Nothing and the header fields are not locked here.
			If Constants.CustomerServices.Registry.EnableItemsForServiceOrder.Value Then
				Properties("Case_DeliveryNote_SalesDocument_ID").AllowManagedUpdate = True
				Dim deliveryNoteId As Long = HiddenDeliveryNoteId
				If deliveryNoteId <> 0 Then
					' The note opens in the same mode as the case, so a read-only case never holds
					' an editable note.
					If Me.ReadOnly Then
						m_DeliveryNote = CType(OpenItem(deliveryNoteId, BusinessItem.OpenStyle.OpenReadonly), DeliveryNote)
					Else
						m_DeliveryNote = CType(OpenItem(deliveryNoteId, BusinessItem.OpenStyle.Normal), DeliveryNote)
					End If

					' Re-evaluated now that the note exists. SetReadOnly also applies the
					' closed-status and workflow rules.
					SetReadOnly()

				End If
			End If
			' Runtime properties. OnAfterOpen and CreateInstance fill the workflow-instance
			' values, and UpdateAmountsFromDeliveryNote fills the delivery-note amounts and header
			' fields.
			Properties.Add("Runtime_Case_WorkflowInstance_Guid", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
			Properties.Add("Runtime_Case_WorkflowInstance_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Properties.Add("Runtime_Case_WorkflowInstance_Status", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Properties.Add("Runtime_DeliveryNote_AmountTax", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Runtime_DeliveryNote_AmountBeforeTax", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Runtime_DeliveryNote_AmountTotal", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Runtime_DeliveryNote_WeightTotal", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Runtime_DeliveryNote_AmountRoundingDiff", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Runtime_DeliveryNote_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

			' Add menu to add show generated checklist
			Menus.Add(ImportChecklistFromServicePlanMenuKey, "ChecklistFromServicePlan", "CrmCustomerServiceFacilityService", "")

			' Warehouse, company, company site and controlling employee are edited on the case but
			' marked MustNotSave. OnPropertyChanged forwards each change to the note. The
			' warehouse browse is limited to warehouses of the note's company site, for example
			' "Warehouse_CompanySite_ID = 7" for site 7.
			With Properties.Add("Runtime_DeliveryNote_Warehouse_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
				.BrowseGUID = Constants.Warehouse.Groups.Warehouses.Guid
				.MustNotSave = True
				If m_DeliveryNote IsNot Nothing Then
					.UserValidationRuleSQL = "Warehouse_CompanySite_ID = " & CLng(m_DeliveryNote.Properties("SalesDocument_CompanySite_ID").Value)
				End If
			End With

			With Properties.Add("Runtime_DeliveryNote_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
				.BrowseGUID = Constants.Organization.Objects.Company.Guid
				.MustNotSave = True
			End With

			With Properties.Add("Runtime_DeliveryNote_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
				.BrowseGUID = Constants.Organization.Objects.CompanySite.Guid
				.MustNotSave = True
			End With

			With Properties.Add("Runtime_DeliveryNote_Controlling_Personnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
				.BrowseGUID = Constants.Organization.Objects.Employee.Guid
				.MustNotSave = True
			End With
			' Built through the overridable factory, so a subclass can supply its own workflow
			' class.
			m_WorkflowInfo = GetSupportRequestWorkflow(Me)

			' A new case under workflow control starts as "not started". OnLayout also hides the
			' status control until the first save.
			If SupportRequestWorkflow.WorkflowsEnabled AndAlso ID = 0 Then
				Properties("Case_Status_Dimension_ID").Value = Constants.CustomerServices.Dimensions.SupportRequestStatusNotStarted.Id
			End If

			' Locks or unlocks the account, contact, subject and project, depending on whether a
			' delivery note was opened above.
			If Constants.CustomerServices.Registry.EnableItemsForServiceOrder.Value Then
				SetPropertiesReadonlyByHiddenDeliveryNote()
			End If

		End Sub

		''' <summary>
		''' Runtime delivery-note fields are pushed into the note and saved right away. Changing the
		''' company site also narrows the warehouse browse, for example to
		''' "Warehouse_CompanySite_ID=12" for site 12. Changing the maintenance object reloads the
		''' cost-coverage flags and the project from its contract.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				Case "Runtime_DeliveryNote_Warehouse_ID"
					AssignDeliveryNoteProperty(sender, "SalesDocument_Warehouse_ID")
				Case "Runtime_DeliveryNote_Company_ID"
					AssignDeliveryNoteProperty(sender, "SalesDocument_Company_ID")
				Case "Runtime_DeliveryNote_CompanySite_ID"
					AssignDeliveryNoteProperty(sender, "SalesDocument_CompanySite_ID")
					Properties("Runtime_DeliveryNote_Warehouse_ID").UserValidationRuleSQL = "Warehouse_CompanySite_ID=" & sender.ValueAsInt64

				Case "Runtime_DeliveryNote_Controlling_Personnel_ID"
					AssignDeliveryNoteProperty(sender, "SalesDocument_Controlling_Personnel_ID")

				Case "Case_MaintenanceObject_ID"
					SetMaintenanceAndRepairObjectRelatedData(CLng(sender.Value))
			End Select
		End Sub

		''' <summary>
		''' Does nothing while the case has no host form. A closed case gets a read-only checklist
		''' grid and a disabled import menu; any other status re-enables both.
		''' </summary>
		Private Sub ConfigureChecklistGridEnabled()
			If Host IsNot Nothing Then

				If StatusId = Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id Then
					DirectCast(Host.Control("TGChecklists"), TreeGrid).ReadOnly = True
					Menus(ImportChecklistFromServicePlanMenuKey).Enabled = False
				Else
					DirectCast(Host.Control("TGChecklists"), TreeGrid).ReadOnly = False
					Menus(ImportChecklistFromServicePlanMenuKey).Enabled = True
				End If
			End If
		End Sub

		''' <summary>
		''' Returns without saving when there is no note, or when the note already holds the value,
		''' such as one just copied from it by UpdateAmountsFromDeliveryNote. A note created in a
		''' DBScript cannot be saved on its own, so a change then throws.
		''' </summary>
		Private Sub AssignDeliveryNoteProperty(sender As BusinessProperty, targetPropertyName As String)
			If m_DeliveryNote Is Nothing Then Return
			If m_DeliveryNote.Properties(targetPropertyName).IsValueEqual(sender.Value) Then
				Return
			End If
			If m_DeliveryNoteWasCreatedToDbScript Then
				Throw New InvalidOperationException("Delivery note was created to dbscript, can not change property and save")
			End If
			m_DeliveryNote.Properties(targetPropertyName).Value = sender.Value

			' The note is saved at once, separately from the case's own save.
			m_DeliveryNote.Save()
		End Sub

		''' <summary>
		''' An object ID of 0 clears the three cost-coverage flags. Otherwise the query takes
		''' contracts valid on the server date: starting on or before it, and either open-ended or
		''' ending on or after it. When several contracts match, only the first returned row is
		''' used. When none match, the flags are cleared and Case_Project_ID keeps its old value.
		''' </summary>
		Protected Sub SetMaintenanceAndRepairObjectRelatedData(maintenanceObjectId As Long)
			If maintenanceObjectId = 0 Then
				ResetCostsCovered()
				Return
			End If
			' A single timestamp literal from the server date is put into the query twice, once
			' for each bound of the validity window.
			Dim MaintenanceServiceValidFrom As String = BusinessProperty.GetTimeStamp(Portal.ServerDate)
			Dim strSQl As String = String.Format(" SELECT 
    MaintenanceObjectContract_MaterialCostsCovered,
    MaintenanceObjectContract_LaborCostsCovered,
    MaintenanceObjectContract_ExpensesCovered,
    SalesDocument_Project_ID
FROM terpMaintenanceObjectsContracts 
JOIN terpSalesDocuments ON SalesDocument_ID = MaintenanceObjectContract_SalesDocument_ID
WHERE MaintenanceObjectContract_MaintenanceObject_ID = {0} AND 
    MaintenanceObjectContract_ValidFrom <= {1} AND 
    (MaintenanceObjectContract_ValidUntil IS NULL OR MaintenanceObjectContract_ValidUntil >= {2})", maintenanceObjectId, MaintenanceServiceValidFrom, MaintenanceServiceValidFrom)
			Dim tbl As Table = Portal.GetTableNoCacheUpdate(strSQl)
			If tbl.RowCount = 0 Then
				ResetCostsCovered()
				Return
			End If
			' Each flag comes from the contract, and the project comes from the sales document the
			' contract is joined to.
			Properties("Case_MaterialCostsCovered").Value = tbl.GetValueAsBoolean(0, "MaintenanceObjectContract_MaterialCostsCovered")
			Properties("Case_LaborCostsCovered").Value = tbl.GetValueAsBoolean(0, "MaintenanceObjectContract_LaborCostsCovered")
			Properties("Case_ExpensesCovered").Value = tbl.GetValueAsBoolean(0, "MaintenanceObjectContract_ExpensesCovered")
			Properties("Case_Project_ID").Value = tbl.GetValueAsInt64(0, "SalesDocument_Project_ID")
		End Sub

		''' <summary>
		''' Clears only the three flags. The project is left as it was.
		''' </summary>
		Private Sub ResetCostsCovered()
			Properties("Case_MaterialCostsCovered").Value = False
			Properties("Case_LaborCostsCovered").Value = False
			Properties("Case_ExpensesCovered").Value = False
		End Sub

		''' <summary>
		''' Subclasses can return False to stop a workflow instance from being created, both after
		''' the first save and in CreateSupportRequestWorkflowIfNeeded.
		''' </summary>
		Protected Overridable Function ShouldCreateWorkflow() As Boolean
			Return True
		End Function

		Protected Overridable Function GetSupportRequestWorkflow(bi As SupportRequest) As SupportRequestWorkflow
			Return New SupportRequestWorkflow(bi)
		End Function

		''' <summary>
		''' Creates an instance only when workflows are enabled and allowed and none exists yet. A
		''' fresh wrapper is used, but it writes the instance GUID into this same item's runtime
		''' property. That makes m_WorkflowInfo.HasInstance report True afterwards as well.
		''' </summary>
		Public Sub CreateSupportRequestWorkflowIfNeeded()
			If SupportRequestWorkflow.WorkflowsEnabled AndAlso ShouldCreateWorkflow() AndAlso Not m_WorkflowInfo.HasInstance Then
				GetSupportRequestWorkflow(Me).CreateInstance()
			End If
		End Sub

		''' <summary>
		''' A new case reports whether workflows are enabled, because its instance is created only
		''' after the first save. A saved case reports whether an instance GUID is present.
		''' </summary>
		Public ReadOnly Property HasWorkflow As Boolean
			Get
				If ID = 0 Then
					Return SupportRequestWorkflow.WorkflowsEnabled
				End If
				Return m_WorkflowInfo IsNot Nothing AndAlso m_WorkflowInfo.HasInstance
			End Get
		End Property

		''' <summary>
		''' Asks the workflow for its next status GUIDs without moving it forward, then turns each
		''' GUID into an item ID. ToList does the ID lookups once, here, rather than on every
		''' enumeration.
		''' </summary>
		Public ReadOnly Property NextWorkflowStatusIds As IEnumerable(Of Long)
			Get
				If Not HasWorkflow Then
					Throw New InvalidOperationException("Cannot request workflow status from an item with workflow")
				End If

				Dim result As IEnumerable(Of Long) = m_WorkflowInfo.GetNextWorkflowStatuses(Me).Select(
						Function(statusGuid As String) Portal.GetItemIDbyGUID(statusGuid)).ToList()
				Return result
			End Get
		End Property

		''' <summary>
		''' Refreshes the mirrored delivery-note values, hides the status of a new
		''' workflow-controlled case, and sets up the checklist grid toolbar.
		''' </summary>
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			If Constants.CustomerServices.Registry.EnableItemsForServiceOrder.Value Then
				UpdateAmountsFromDeliveryNote()
			End If

			' hide workflow status in new item
			If SupportRequestWorkflow.WorkflowsEnabled AndAlso ID = 0 Then
				Dim c As Forms.Control = Properties("Case_Status_Dimension_ID").FindControl
				If c IsNot Nothing Then c.Visible = False
			End If

			' The grid gets node-order actions over ChecklistItem_NodeOrder, and a toolbar cell
			' holding the import menu. Its enabled state then follows the current status.
			Dim checklistGrid As TreeGrid = DirectCast(Host.Control("TGChecklists"), TreeGrid)
			If checklistGrid IsNot Nothing Then
				checklistGrid.AddNodeOrderActions(New NodeOrderInfo("ChecklistItem_NodeOrder"))
				' Add toolbar for checklist

				Dim cell As Integer = checklistGrid.ToolBar.AddCell(False)
				checklistGrid.ToolBar.Add(Menus(ImportChecklistFromServicePlanMenuKey), False, cell)
				ConfigureChecklistGridEnabled()

			End If
		End Sub


		Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClick(Key, button)


			' The user picks active maintenance services. Unless the browse leaves buttonClicked
			' at No, the registered converter turns their tasks into checklist items for this case
			' and links them to the case's maintenance object.
			If Key = ImportChecklistFromServicePlanMenuKey Then
				Dim buttonClicked = MessageBoxButton.No

				Dim selectedItemIds As Long() = BrowseMultiSelect(Constants.CustomerServices.Objects.MaintenanceService.Guid, "MaintenanceService_Active = 1", "", buttonClicked, Nothing)

				If Not buttonClicked = MessageBoxButton.No Then

					ContainerFactory.GetItem(Of IMaintenanceTaskToChecklistConverter)().ConvertMaintenanceTasksToChecklist(UniqueId, selectedItemIds, New ItemUniqueId(Properties("Case_MaintenanceObject_ID").ValueAsInt64, Constants.CustomerServices.Objects.MaintenanceObject.Id))
				End If

			End If
		End Sub

		''' <summary>
		''' Releases the delivery-note license lease that AssertLeaseObject took, but only for a
		''' case with a linked note.
		''' </summary>
		Protected Overrides Sub OnHide()
			MyBase.OnHide()
			If HiddenDeliveryNoteId <> 0 Then
				ClientLicenseChecker.Instance().ReleaseObject(Constants.Sales.Objects.SupportRequestDeliveryNote.Id)
			End If
		End Sub

		''' <summary>
		''' Closes the note this case opened and drops the reference, so a closed case holds no open
		''' note.
		''' </summary>
		Protected Overrides Sub OnClose(ByRef cancel As Boolean)
			If (m_DeliveryNote IsNot Nothing) AndAlso (m_DeliveryNote.IsClosed = False) Then
				m_DeliveryNote.Close()
				m_DeliveryNote = Nothing
			End If
		End Sub

		''' <summary>
		''' Adds the workflow-instance select to the same script that opens the item. OnAfterOpen
		''' can then read it from the result set without a second round trip. The base class's
		''' implementation is still invoked afterwards.
		''' </summary>
		Public Shared Shadows Sub OnOpenItemInternal(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal dbs As DBScript)
			If SupportRequestWorkflow.WorkflowsEnabled Then
				SupportRequestWorkflow.AddInstanceSelectToDBScript(dbs, ItemID)
			End If
			ReflectionInfo.InvokeBaseClass()
		End Sub

		Protected Overrides Sub OnAfterOpen(ByVal rs As ResultSet)
			MyBase.OnAfterOpen(rs)

			If SupportRequestWorkflow.WorkflowsEnabled Then
				' The tuple fields are Item1, the instance ID; Item2, its GUID; and Item3, its
				' status. These are stored as managed values in the runtime properties.
				Dim instanceInfo = SupportRequestWorkflow.ParseInstanceId(Portal, rs, ID)

				If instanceInfo IsNot Nothing Then
					Properties("Runtime_Case_WorkflowInstance_Guid").ManagedValue = instanceInfo.Item2
					Properties("Runtime_Case_WorkflowInstance_ID").ManagedValue = instanceInfo.Item1
					Properties("Runtime_Case_WorkflowInstance_Status").ManagedValue = instanceInfo.Item3
				End If
			End If

			SetReadOnly()
		End Sub

		''' <summary>
		''' When workflows are enabled, the generic "set property value" action for the status is
		''' removed from the shared property-change menu. Status changes then go only through the
		''' workflow.
		''' </summary>
		Public Shared Sub OnAddActionsMenu(sharedactions As SharedActions, ItemID As Long, boi As BusinessObjectInfo)
			If sharedactions.MenuItem.KeyExists("propertychange") AndAlso SupportRequestWorkflow.WorkflowsEnabled Then
				Dim m As MenuItem = sharedactions.MenuItem("propertychange").FindMenuItem(New SetPropertyValueMenuKey("case_status_dimension_id").ToString())
				If (m IsNot Nothing) Then m.Remove()
			End If
		End Sub

		''' <summary>
		''' Each HTML property raises PropertyNeedsData before the base check, so any listener can
		''' push its current content into the property. The base check then compares up-to-date
		''' values.
		''' </summary>
		Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
			For Each propertyName As String In HtmlPropertyNames
				' Prop has to be html
				OnPropertyNeedsData(propertyName)
			Next

			MyBase.OnCheckForSave(DontSave, Cancel)
		End Sub

		''' <summary>
		''' Order matters here. HTML content is collected, then the image services prepare, then the
		''' base save runs, then the validations follow. A closed status must pass
		''' AssertCanBeCompleted, and a changed non-zero project must be active. Validations throw
		''' BW2CancelledException or LocalizableException rather than only setting Cancel.
		''' </summary>
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			For Each propertyName As String In HtmlPropertyNames
				' Prop has to be html
				OnPropertyNeedsData(propertyName)
			Next

			For Each htmlImageService In HtmlImageServices.Values
				htmlImageService.OnBeforeSave()
			Next

			MyBase.OnBeforeSave(Cancel)

			If StatusId = Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id Then
				AssertCanBeCompleted()
			End If

			If Not Cancel Then
				If (Properties("Case_Project_ID").HasChanged) AndAlso CLng(Properties("Case_Project_ID").Value) <> 0 Then
					' The SQL templates restrict the check to projects the user belongs to and
					' that are active. When no row comes back, the value converts to 0, which is
					' not 1, so the save is refused.
					Dim isActiveProject As Long = CLng(GetSQLValue("SELECT 1 FROM [terpProjects] WHERE ([{SQLTemplate.Projects.WhereMember}] AND [{SQLTemplate.Projects.WhereStatusActive}]) AND [Project_ID]=" & CLng(Properties("Case_Project_ID").Value)))
					If isActiveProject <> 1 Then
						Throw New BW2CancelledException(LocalizableMessageTranslator.Translate(New LocalizableMessage("ServiceRequestNotValidProjectStatus", "It is not possible to create service request for a project with this status.")))
					End If
				End If
			End If

			' A saved case that already has linked services or expenses cannot change its project
			' or work package. One matching row is enough to refuse.
			If Not Cancel AndAlso ID <> 0 Then
				If Properties("Case_Project_ID").HasChanged OrElse Properties("Case_ProjectTask_ID").HasChanged Then
					Dim linkedServicesSql As String = "SELECT TOP 1 1 FROM terpServices Where Service_ServiceOrder_Case_ID = " & ID
					Dim result = Portal.GetTableNoCacheUpdate(linkedServicesSql)
					If result.RowCount > 0 Then
						Throw New BW2CancelledException(LocalizableMessageTranslator.Translate(New LocalizableMessage("ServiceRequestLinkedServices", "Service request is used is services or expenses. It is not possible to change project and work package.")))
					End If
				End If
			End If

			If Not Cancel Then
				AssertFacilityServicePersonnelIsValid(Cancel)
			End If

			'check start and end date
			If Not Cancel Then
				AssertStartEndDateIsValid(Cancel)
			End If

		End Sub

		''' <summary>
		''' Only the date parts are compared. A start at 18:00 and a close at 08:00 on the same day
		''' pass; a close on the previous day fails. The check is skipped when either date is empty.
		''' </summary>
		Private Sub AssertStartEndDateIsValid(ByRef Cancel As Boolean)

			If Not Properties("Case_ScheduledStartDate").IsEmpty AndAlso Not Properties("Case_ScheduledCloseDate").IsEmpty Then

				If Properties("Case_ScheduledCloseDate").ValueAsDateTime.Date < Properties("Case_ScheduledStartDate").ValueAsDateTime.Date Then
					Dim errorMessage = LocalizableMessageTranslator.Translate(New LocalizableMessage("EndDateEarlierThanStartDate", "The end date can not be before the start date."))
					Cancel = True
					Throw New BW2CancelledException(errorMessage)
				End If
			End If
		End Sub

		''' <summary>
		''' Applies only to a saved case with a maintenance object whose assignee has changed. The
		''' query lists the personnel of the maintenance services whose occurrences point at this
		''' case. An empty list allows any assignee; otherwise the assignee must be one of them. An
		''' empty assignee reads as 0 and so fails a non-empty list.
		''' </summary>
		Protected Overridable Sub AssertFacilityServicePersonnelIsValid(ByRef Cancel As Boolean)
			Dim servicePersonalId As Long = Properties("Case_AssignedTo_Personnel_ID").ValueAsInt64
			Dim maintenanceObjectId As Long = Properties("Case_MaintenanceObject_ID").ValueAsInt64

			If Not Cancel AndAlso
				ID <> 0 AndAlso
				maintenanceObjectId <> 0 AndAlso
				Properties("Case_AssignedTo_Personnel_ID").HasChanged Then

				Dim whereServices As String = "SELECT MaintenancePersonnel_Personnel_ID FROM terpMaintenanceServiceOccurrences " &
				"JOIN terpMaintenanceObjectsServices ON MaintenanceObjectService_ID = MaintenanceServiceOccurrence_MaintenanceObjectService_ID " &
				"JOIN terpMaintenancePersonnels ON MaintenancePersonnel_MaintenanceService_ID = MaintenanceObjectService_MaintenanceService_ID " &
				"WHERE MaintenanceServiceOccurrence_Case_ID = " & ID
				Dim tbl = Portal.GetTableNoCacheUpdate(whereServices)
				If tbl.RowCount = 0 Then
					Return
				End If

				For i As Integer = 0 To tbl.RowCount - 1
					If servicePersonalId = tbl.GetValueAsInt64(i, "MaintenancePersonnel_Personnel_ID") Then
						Return
					End If
				Next

				Cancel = True
				Throw New LocalizableException("SupportRequestInvalidMaintenancePersonnel", "Invalid employee. List of assignamble employess is defined in the facilty service")

			End If

		End Sub

		''' <summary>
		''' A case can be closed only when no checklist item is still in status 0 and the note, if
		''' any, needs no more packaging.
		''' </summary>
		Protected Overridable Sub AssertCanBeCompleted()
			AssertChecklistStatus()
			If (m_DeliveryNote IsNot Nothing) AndAlso (m_DeliveryNote.RequiresPackaging()) Then
				Throw New BW2CancelledException(LocalizableMessageTranslator.Translate(New LocalizableMessage("SupportRequestItemsNotShipped", "Service order items were not packed yet")))
			End If
		End Sub

		''' <summary>
		''' Images are written into the same DBScript before the base save, so they are committed or
		''' rolled back together with the case.
		''' </summary>
		Protected Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
			For Each htmlImageService In HtmlImageServices.Values
				htmlImageService.OnSaveInternal(dbs)
			Next

			MyBase.OnSaveInternal(dbs, propertyResolver)
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As ControlEventArg)
			' The product-line grid's New, Open and Delete commands are handled here. Each one
			' sets Handled so the grid's own handling is skipped.
			If (sender.Name = "TGSalesDocumentItems") Then
				Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
				If e.Name = "MenuItem.NewItem" Then
					e.Handled = True
					' Node order for a new line. With a selected row of order 3 and a next row of
					' 4, the result is 3.5. If the next row is 3 or lower, or the selected row is
					' last, the result is 4. With no selection, it is the last row's order plus 1,
					' or 1 for an empty grid.
					Dim nodeOrder As Double = 0

					Dim selectedRow As Long = tg.SelectedItemID
					If ((selectedRow <> 0) AndAlso (tg.GetRowIndex(selectedRow) >= 0)) Then
						nodeOrder = CDbl(tg.InnerTable.GetValue(tg.GetRowIndex(selectedRow), "SalesDocumentItem_NodeOrder"))
						'
						' browse if there is space before next node
						'
						If (tg.GetRowIndex(selectedRow) < (tg.InnerTable.RowCount - 1)) Then
							Dim nextNodeOrder As Double = CDbl(tg.InnerTable.GetValue(tg.GetRowIndex(selectedRow) + 1, "SalesDocumentItem_NodeOrder"))
							'
							' if the next nodeorder is higher, then take average between the two values, otherwise increase by 1
							'
							If (nextNodeOrder > nodeOrder) Then
								nodeOrder = (nodeOrder + nextNodeOrder) / 2
							Else
								nodeOrder += 1
							End If
						Else
							nodeOrder += 1
						End If
					End If
					'
					' set nodeorder the next available value
					'
					If (nodeOrder = 0) Then
						If (tg.InnerTable.RowCount > 0) Then
							nodeOrder = CDbl(tg.InnerTable.GetValue(tg.InnerTable.RowCount - 1, "SalesDocumentItem_NodeOrder")) + 1
						Else
							nodeOrder = 1
						End If
					End If

					' CreateProductItem may first save the case and create the delivery note
					' before returning the new line.
					CreateProductItem(nodeOrder).Show()


				ElseIf e.Name = "MenuItem.OpenItem" Then
					' 
					' If single item is selected then call to Tree grid implementation
					' 
					e.Handled = True
					'
					' open delivery notes items on items of selected productlines
					'
					Dim tbl As Table = tg.InnerTable
					' Opens every selected line through OpenProductItem, which decides edit or
					' read-only. If Show fails, the line is closed. A cancellation stops the loop
					' quietly, while other BW2Exceptions show their message and then stop it.
					For ri As Integer = 0 To tbl.RowCount - 1
						If tbl.Rows.Selected(ri) Then
							Dim ItemId As Long = CLng(tbl.GetValue(ri, "SalesDocumentItem_ID"))
							Dim bi As BusinessItem = Nothing
							Try
								bi = OpenProductItem(ItemId)
								Try
									bi.Show()

								Catch

									Try
										bi.Close()
									Catch ex As Exception

									End Try

								End Try
							Catch ex As BW2CancelledException
								Exit For
							Catch ex As BW2Exception
								MsgBox(ex.Message)
								Exit For
							End Try
						End If
					Next
					tbl = Nothing

				ElseIf (e.Name = "MenuItem.DeleteItem") Then
					e.Handled = True


					' Normal deletion
					Dim multipleRowDeletion = tg.AreMultipleRowsSelected()
					' The grid's own prompt key is used when set. Otherwise the singular or plural
					' default is picked from the selection.
					Dim deletionPrompt = tg.DeletionPromptKey
					If deletionPrompt = "" Then
						If multipleRowDeletion Then
							deletionPrompt = "BW2ItemsDeletePrompt"
						Else
							deletionPrompt = "BW2ItemDeletePrompt"
						End If
					End If

					If Host.BusinessItem().MsgBox(deletionPrompt, "BW2ItemDeleteTitle", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo) = MessageBoxButton.Yes Then
						Dim selectedIDs As Long() = tg.GetSelectedIDs
						' DeleteProductItems enforces the status, invoicing and packing rules, and
						' may delete the note together with its last line.
						DeleteProductItems(selectedIDs)
					End If

				End If
			End If

			' A new checklist item gets its node order from the stored items, then opens for
			' editing.
			If sender.Name = "TGChecklists" AndAlso e.Name = "MenuItem.NewItem" Then
				Dim newChecklist As BusinessItem = CreateItem(Constants.CustomerServices.Objects.ChecklistItem.Guid)

				newChecklist.Properties("ChecklistItem_NodeOrder").Value = GetNodeOrderForNewChecklist()
				newChecklist.Show()
				e.Handled = True
			End If
			' The base handler still runs for every control event, including the ones marked
			' handled above.
			MyBase.OnControlEvent(sender, e)
		End Sub

		''' <summary>
		''' Reads the highest node order of generated items, which are linked to a maintenance task,
		''' and of manual items. If only generated items exist, for example a maximum of 5, the
		''' result is 6. If manual items exist, the manual maximum plus 1 is used, for example 3
		''' when the manual maximum is 2, even when generated items go higher.
		''' </summary>
		Private Function GetNodeOrderForNewChecklist() As Double
			Dim statement = $"
                                    SELECT 
                                      MAX(
                                        CASE WHEN ChecklistItem_MaintenanceTask_ID IS NOT NULL THEN ChecklistItem_NodeOrder ELSE NULL END
                                      ) AS GeneratedChecklistMaxNodeOrder, 
                                      MAX(
                                        CASE WHEN ChecklistItem_MaintenanceTask_ID IS NULL THEN ChecklistItem_NodeOrder ELSE NULL END
                                      ) AS ManualChecklistMaxNodeOrder 
                                    FROM 
                                      terpChecklistItems 
                                    WHERE 
                                      ChecklistItem_Case_ID = {ID}"
			Dim tbl As Table = Portal.GetTableNoCacheUpdate(statement)
			Dim genereatedChecklistNodeOrder As Double = CDbl(tbl.GetValue(0, "GeneratedChecklistMaxNodeOrder"))
			Dim manualChecklistNodeOrder As Double = CDbl(tbl.GetValue(0, "ManualChecklistMaxNodeOrder"))
			If genereatedChecklistNodeOrder = 0 Then
				Return manualChecklistNodeOrder + 1
			ElseIf manualChecklistNodeOrder = 0 Then
				Return genereatedChecklistNodeOrder + 1
			Else
				Return manualChecklistNodeOrder + 1
			End If
		End Function

		''' <summary>
		''' Creates a sales document item.
		''' </summary>
		''' <returns></returns>
		''' <remarks>This method must only be called in interactive mode because the creation of the delivery note can have business rules that require input by the user.</remarks>
		Public Function CreateProductItem(Optional ByVal nodeOrder As Double = 0) As BusinessItem
			'Assert status

			If Not CaseStatusAllowProductItems() Then
				' Refused when the status dimension does not allow product lines. Both
				' CreateProductItem and DeleteProductItems check the same rule.
				Throw New LocalizableException("ItemNotValidCaseStatus", "It is not possible to add item lines to a customer service object in this status.")
			End If

			' Once the note lives only in an unexecuted DBScript, an interactive line cannot be
			' added to it.
			If (m_DeliveryNoteWasCreatedToDbScript) Then
				Throw New InvalidOperationException("Can not create product item in interactive mode while first product item was created to DBScript")
			End If


			Dim helper As New SupportRequestDeliveryNoteHelper(Portal, Me)

			' The first line triggers creation of the note, which saves the case first. Later
			' lines only check that the existing note is still in a compatible state.
			If (m_DeliveryNote Is Nothing) Then

				'If the current document is not linked to a case the delivery note will not be created and an exception will be raised.
				CreateDeliveryNote(helper)
			Else
				'make sure the state of the delivery note is compatible with solving cases
				helper.AssertDeliveryNoteStateIsCompatible(m_DeliveryNote)
			End If
			Dim di As BusinessItem = m_DeliveryNote.CreateItem(Constants.Sales.Objects.ProductLine.Guid)
			AssignProductItemNodeOrder(di, nodeOrder)
			' When the new line is closed without being saved, OnDeliveryNoteItemClosed removes a
			' note that was left empty.
			AddHandler di.Closed, AddressOf OnDeliveryNoteItemClosed
			Return di

		End Function

		''' <summary>
		''' Creates a sales document item.
		''' </summary>
		''' <returns></returns>
		''' <remarks>This method is to be used when creating the item from a file provider</remarks>
		Public Function CreateProductItemToDbscript(ByVal dbs As DBScript, ByVal nodeOrder As Double) As BusinessItem
			'Assert status
			If Not CaseStatusAllowProductItems() Then
				Throw New LocalizableException("ItemNotValidCaseStatus", "It is not possible to add item lines to a customer service object in this status.")
			End If

			Dim helper As New SupportRequestDeliveryNoteHelper(Portal, Me)
			If (m_DeliveryNote Is Nothing) Then
				' The note is created into the caller's script and has ID 0 until that script
				' runs. The flag set below stops later interactive creation and property pushes to
				' the note.
				m_DeliveryNote = helper.CreateDeliveryNoteToDbScript(dbs)
				Properties("Runtime_DeliveryNote_Warehouse_ID").UserValidationRuleSQL = "Warehouse_CompanySite_ID=" & m_DeliveryNote.Properties("SalesDocument_CompanySite_ID").ValueAsInt64
				m_DeliveryNoteWasCreatedToDbScript = True
			Else
				helper.AssertDeliveryNoteStateIsCompatible(m_DeliveryNote)
			End If
			Dim di As BusinessItem = m_DeliveryNote.CreateItem(Constants.Sales.Objects.ProductLine.Guid)

			'if delivery note deliveryNote.ID = 0 means it was created to DBscript
			If (m_DeliveryNote.ID = 0) Then
				di.Properties("SalesDocumentItem_SalesDocument_ID").Value = New ResolveID(m_DeliveryNote.UniqueId)
			End If
			AssignProductItemNodeOrder(di, nodeOrder)
			Return di

		End Function
		''' <summary>
		''' A node order of 0 means "append". For a note not yet in the database, the result is 1.
		''' Otherwise it is the highest stored line order plus 1, for example 8 when the highest is
		''' 7. Any non-zero order is used as given.
		''' </summary>
		Private Sub AssignProductItemNodeOrder(documentLine As BusinessItem, nodeOrder As Double)
			If nodeOrder = 0 Then
				'
				' if nodeorder is zero, set value to next available one
				'
				If m_DeliveryNote.ID = 0 Then
					' Not in db yet
					nodeOrder = 1
				Else
					nodeOrder = Decimal.Add(CDec(GetSQLValue($"SELECT MAX(SalesDocumentItem_NodeOrder)
FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = {m_DeliveryNote.ID}")), Decimal.One)

				End If
			End If
			documentLine.Properties("SalesDocumentItem_NodeOrder").Value = nodeOrder

		End Sub

		''' <summary>
		''' Closes a still-open note into the same script, so its state is written together with the
		''' lines created into it.
		''' </summary>
		Public Sub CompleteProductItemCreationToDbscript(dbs As DBScript)
			If Not BusinessItem.IsNullOrClosed(m_DeliveryNote) Then
				m_DeliveryNote.CloseToDBScript(dbs)
			End If
		End Sub

		''' <summary>
		''' Reads line IDs from the database. A note created in a DBScript that has not run has ID
		''' 0, so no stored lines match it.
		''' </summary>
		Public Function GetProductItemIds() As IEnumerable(Of Long)
			Dim productLineIds As New List(Of Long)
			If m_DeliveryNote Is Nothing Then
				'first product line is not added yet
				Return productLineIds
			End If
			Dim tbl As Table = GetTable("SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & m_DeliveryNote.ID)
			For i As Integer = 0 To tbl.RowCount - 1
				productLineIds.Add(tbl.GetValueAsInt64(i, "SalesDocumentItem_ID"))
			Next
			Return productLineIds
		End Function

		''' <summary>
		''' A line opens for editing only when the case and the note are writable, the status allows
		''' lines, nothing is packed, and the note may be reopened given its invoicing and shipping
		''' state. Any exception from that last check downgrades to read-only. A note must already
		''' be open.
		''' </summary>
		Public Function OpenProductItem(ByVal itemId As Long) As BusinessItem
			Dim canEdit As Boolean = False

			canEdit = Not Me.ReadOnly AndAlso Not m_DeliveryNote.ReadOnly AndAlso CaseStatusAllowProductItems() AndAlso Not m_DeliveryNote.HasPackedLines()

			If canEdit Then
				Try
					m_DeliveryNote.AssertIsAllowedToReopen("SupportRequestInvoiced", "SupportRequestItemsAlreadyShipped")
				Catch ex As Exception
					canEdit = False
				End Try
			End If

			If canEdit Then
				Return m_DeliveryNote.OpenItem(itemId, Constants.Sales.Objects.ProductLine.Id, BusinessItem.OpenStyle.Normal)
			Else
				Return m_DeliveryNote.OpenItem(itemId, Constants.Sales.Objects.ProductLine.Id, BusinessItem.OpenStyle.OpenReadonly)
			End If
		End Function

		''' <summary>
		''' Deletes the sales documents specified by the input ids
		''' </summary>
		''' <param name="ItemIds">The item ids to be deleted.</param>
		Public Sub DeleteProductItems(ByVal itemIds As IEnumerable(Of Long))
			' With no note there is nothing to delete, and the call returns after the status
			' check. Packed lines block deletion until their packaging is undone.
			If Not CaseStatusAllowProductItems() Then
				Throw New LocalizableException("ItemNotValidCaseStatus", "It is not possible to add item lines to a customer service object in this status.")
			End If
			If (m_DeliveryNote IsNot Nothing) Then
				m_DeliveryNote.AssertIsAllowedToReopen("SupportRequestInvoiced", "SupportRequestItemsAlreadyShipped", True)

				If m_DeliveryNote.HasPackedLines() Then
					Throw New LocalizableException("PackedLinesCanNotBeDeleted", "Packaged items can not be deleted. Packaging needs be undone before deleting items.")
				Else
					DeleteDeliveryNoteItemsAndDeliveryNoteIfEmpty(itemIds)
				End If

			End If
		End Sub
		''' <summary>
		''' Performs the automatic packing of the service order
		''' </summary>
		<CallableAction>
		Public Sub AutomaticPacking()
			' Packs using the default proposal, which is Nothing.
			AutomaticPacking(Nothing)
		End Sub


		''' <summary>
		''' Performs the automatic packing of the service order
		''' </summary>
		Public Sub AutomaticPacking(proposal As Warehouse.IPackingProposal)
			' The note's edit status is remembered first. After packing, an update event refreshes
			' other views. A note that packing closed is reopened and its amounts mirrored again.
			' On failure, a note that was "in process" is set back to editing, and the exception
			' is rethrown.
			If m_DeliveryNote Is Nothing Then
				Throw New LocalizableException("SupportRequestHasNoItems", "Service order has no items to pack")
			End If
			Dim editStatusId As Long = m_DeliveryNote.EditStatusId
			Try
				m_DeliveryNote.AutomaticPacking(proposal)
				Portal.PostServerEvent(ServerEventEnum.UpdateEvent, ID, BusinessObject.ID)
				If m_DeliveryNote.IsClosed Then
					m_DeliveryNote = CType(OpenItem(m_DeliveryNote.ID, OpenStyle.Normal), DeliveryNote)
					UpdateAmountsFromDeliveryNote()
				End If
				ShowInformation(Of IInteractive)("AutomaticPackingSuccessfull", "Prime")
			Catch ex As Exception
				If editStatusId = Constants.Sales.Dimensions.EditStatusInProcess.Id Then
					m_DeliveryNote.SetEditStatus_Editing()
				End If
				Throw
			End Try


		End Sub

		''' <summary>
		''' Performs the automatic unpacking of the service order
		''' </summary>
		<CallableAction()>
		Public Sub AutomaticUnPacking()
			' Closed cases cannot be unpacked. Resetting the delivery status after unpacking is
			' best-effort: a failure there is ignored.
			If StatusId = Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id Then
				Throw New InvalidOperationException("Closed service order can not be unpacked")
			End If
			If m_DeliveryNote Is Nothing Then
				Throw New LocalizableException("SupportRequestHasNoItems", "Service order has no items to pack")
			Else
				m_DeliveryNote.AutomaticUnPacking()
				Try
					m_DeliveryNote.SetDeliveryStatus_NotDelivered()
				Catch ex As Exception

				End Try

				Portal.PostServerEvent(ServerEventEnum.UpdateEvent, ID, BusinessObject.ID)
				ShowInformation(Of IInteractive)("AutomaticUnPackingSuccessfull", "Prime")
			End If
		End Sub

		''' <summary>
		''' Acts only on the first save. When a workflow applies, the case is unlocked under
		''' IsContinueWorkflow so the workflow can change it. Whatever happens, an open case is then
		''' relocked, its status control shown again and read-only rules reapplied.
		''' </summary>
		Private Sub SupportRequest_AfterSave(ByVal sender As BW2Browser.BusinessObjects.BusinessItem) Handles MyBase.AfterSave
			If Me.IsJustCreated Then
				If SupportRequestWorkflow.WorkflowsEnabled AndAlso ShouldCreateWorkflow() AndAlso ID <> 0 Then
					If Not IsClosed Then
						IsContinueWorkflow = True
						Unlock()
					End If

					Try
						m_WorkflowInfo.CreateInstance()
					Finally


						If Not IsClosed Then
							Lock()

							Dim c As Forms.Control = Properties("Case_Status_Dimension_ID").FindControl
							If c IsNot Nothing Then c.Visible = True

							SetReadOnly()
							IsContinueWorkflow = False
						End If
					End Try
				Else
					SetReadOnly()
				End If
			End If
		End Sub

		''' <summary>
		''' GUIDs of the closed and in-process status dimensions, returned through the base class's
		''' status hooks.
		''' </summary>
		Public Overrides Function GetStatusCompletedGUID() As String
			Return Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Guid
		End Function

		Public Overrides Function GetStatusInProgressGUID() As String
			Return Constants.CustomerServices.Dimensions.SupportRequestStatusInProcess.Guid
		End Function

		''' <summary>
		''' Refused while a workflow controls the status. An empty assignee becomes the current
		''' user. Saving runs OnBeforeSave, where the closed status triggers the checklist and
		''' packaging checks.
		''' </summary>
		Public Sub SetStatusCompleted()
			AssertWorkflowProhibitsStatusChange()
			If Properties("Case_AssignedTo_Personnel_ID").IsEmpty Then
				Properties("Case_AssignedTo_Personnel_ID").Value = Portal.User.ID
			End If
			Properties("Case_Status_Dimension_ID").Value = GetStatusCompletedGUID()
			SetReadOnly()
			Save()
		End Sub

		''' <summary>
		''' Runs only when checklists are enabled in the registry. A hidden case reads its items
		''' from the database; a visible one reads the grid, which also covers unsaved grid rows.
		''' The first item still in status 0 stops completion with a message naming it.
		''' </summary>
		Private Sub AssertChecklistStatus()
			If Constants.CustomerServices.Registry.ActiveChecklist.Value Then
				Dim checklists As New List(Of (name As String, status As Int32))
				If Not Visible Then
					checklists = DataTableProviderHelper.GetTableRows(Portal.GetTableNoCacheUpdate($"SELECT ChecklistItem_Name, ChecklistItem_Status FROM terpChecklistItems WHERE ChecklistItem_Case_ID = {ID}")).Select(
					Function(c) (c.AsString("ChecklistItem_Name"), c.AsInt32("ChecklistItem_Status"))).ToList()
				Else
					checklists = DataTableProviderHelper.GetTableRows(DirectCast(Host.Control("TGChecklists"), TreeGrid).InnerTable).Select(
					Function(c) (c.AsString("ChecklistItem_Name"), c.AsInt32("ChecklistItem_Status"))).ToList()
				End If
				For Each checklist In checklists
					If checklist.status = 0 Then
						Dim msg As New LocalizableMessage("checkListNotStartedError", "The service order can not be completed. It contains checklist [{name}] which are still in status '[{status}]'")
						msg.SetString("name", checklist.name)
						msg.SetTranslation("status", "ChecklistItemStatus_0")
						Throw New LocalizableException(msg)
					End If
				Next

			End If
		End Sub

		''' <summary>
		''' Same workflow guard as SetStatusCompleted, but the status is written as a managed value
		''' and no checklist or packing checks apply.
		''' </summary>
		Public Sub SetStatusInProgress()
			AssertWorkflowProhibitsStatusChange()
			Properties("Case_Status_Dimension_ID").ManagedValue = GetStatusInProgressGUID()
			SetReadOnly()
			Save()
		End Sub

		''' <summary>
		''' Throws whenever HasWorkflow is True. For a new case, that means whenever workflows are
		''' enabled at all.
		''' </summary>
		Private Sub AssertWorkflowProhibitsStatusChange()
			If HasWorkflow Then
				Dim msg As New LocalizableException("DirectChangesProhibitedForItemsWithWorkflows", "It is not possible to directly change [{name}] of an item with a lifecycle managed by a workflow!")
				msg.LocalizableMessage.SetString("name", "Status")
				Throw msg
			End If
		End Sub

		''' <summary>
		''' Beyond the base rules, the status is locked while a workflow exists, and a closed case
		''' becomes wholly read-only. The checklist grid then follows the same status.
		''' </summary>
		Protected Overrides Sub SetReadOnly()
			MyBase.SetReadOnly()
			If HasWorkflow Then
				Properties("Case_Status_Dimension_ID").ReadOnly = True
			End If
			If Not Me.ReadOnly AndAlso (StatusId = Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id) Then
				Me.ReadOnly = True
			End If
			ConfigureChecklistGridEnabled()

		End Sub

#Region "Workflow support"


		<CallableAction()>
		Public Sub DeleteWorkflow()
			' Deletes the instance item, clears the runtime GUID and ID, and reapplies read-only
			' rules. An update event is then posted through a committed script so other open views
			' refresh.
			If m_WorkflowInfo.HasInstance Then
				m_WorkflowInfo.DeleteWorkflowInstance()
				Properties("Runtime_Case_WorkflowInstance_Guid").ManagedValue = Nothing
				Properties("Runtime_Case_WorkflowInstance_ID").ManagedValue = Nothing
				SetReadOnly()
				Using dbs As DBScript = Portal.CreateDBScript()
					dbs.AddBeginTransaction()
					dbs.AddCommitAllTransactionsOnExecute()
					Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, ID, BusinessObject.ID,
										   Long.MaxValue, Long.MaxValue)
					dbs.Execute()
				End Using
			End If
		End Sub

		<CallableAction()>
		Public Sub ShowWorkflow()
			m_WorkflowInfo.ShowWorkflowInstance()
		End Sub

		''' <summary>
		''' Subclasses can extend this. It runs after every continue attempt, even a failed one.
		''' </summary>
		Protected Overridable Sub AfterWorkflowExecution()
			UpdateToolBar()
		End Sub

		<CallableAction()>
		Public Sub ContinueWorkflow()
			ContinueWorkflowToStatus(0)
		End Sub

		''' <summary>
		''' A new case is refused. Pending changes are saved and unlocked first. The case is then
		''' unlocked under IsContinueWorkflow so the workflow can open and change it. A status ID of
		''' 0 lets the user pick the transition. The lock is restored only if the case held one
		''' before, or if pessimistic locking applies.
		''' </summary>
		Public Sub ContinueWorkflowToStatus(statusId As Long)
			If ID = 0 Then
				MsgBox("Cannot run workflow process on new object!")
				Return
			End If

			Dim wasLocked = Locked OrElse IsPessimisticLockingEnabled

			If NeedsSave() Then
				SaveAndUnlock()
			End If

			' Suppress regular locking
			IsContinueWorkflow = True
			Unlock()

			Try
				m_WorkflowInfo.ContinueWorkflowInstance(Me, statusId)
			Finally
				IsContinueWorkflow = False
				If wasLocked Then
					Lock()
				End If
				AfterWorkflowExecution()

			End Try

		End Sub

		''' <summary>
		''' True only while a workflow runs against this case. It turns off pessimistic locking and
		''' skips CheckReadOnly.
		''' </summary>
		Private IsContinueWorkflow As Boolean = False

		''' <summary>
		''' Read-only cases, and cases in the middle of a workflow run, never take pessimistic
		''' locks.
		''' </summary>
		Public Overrides ReadOnly Property IsPessimisticLockingEnabled As Boolean
			Get
				If Me.ReadOnly OrElse (IsContinueWorkflow) Then
					Return False
				Else
					Return MyBase.IsPessimisticLockingEnabled
				End If
			End Get
		End Property

		Public Overrides Sub CheckReadOnly()
			If IsContinueWorkflow Then Return
			MyBase.CheckReadOnly()
		End Sub

#End Region

		''' <summary>
		''' Wraps one case and keeps its instance data in that case's runtime properties. All access
		''' to the engine goes through WorkflowCreator.CurrentInstance, and it needs the workflows
		''' role.
		''' </summary>
		Protected Class SupportRequestWorkflow

			Protected m_biSupportRequest As SupportRequest

			Private _Portal As Portal

			Protected ReadOnly Property Portal As Portal
				Get
					Return _Portal

				End Get
			End Property


			Public Sub New(biSupportRequest As SupportRequest)
				m_biSupportRequest = biSupportRequest
				_Portal = biSupportRequest.Portal
			End Sub

			''' <summary>
			''' Both the enabling flag and a default workflow GUID must be set in the registry.
			''' </summary>
			Public Shared Shadows ReadOnly Property WorkflowsEnabled As Boolean
				Get
					Return CustomerServices.Registry.SupportRequestWorkflowEnabled.Value _
						   AndAlso
						   Not String.IsNullOrEmpty(CustomerServices.Registry.SupportRequestDefaultWorkflow.ValueGuid)
				End Get
			End Property

			''' <summary>
			''' False until OnCreate has added the GUID property, and False while that property
			''' holds Nothing.
			''' </summary>
			Public ReadOnly Property HasInstance As Boolean
				Get
					Return m_biSupportRequest.Properties.Exists("Runtime_Case_WorkflowInstance_Guid") _
						   AndAlso Not m_biSupportRequest.Properties("Runtime_Case_WorkflowInstance_Guid").Value Is Nothing

				End Get
			End Property

			''' <summary>
			''' Subclasses may add start parameters. The case ID is always passed, and DBScript is
			''' passed as Nothing.
			''' </summary>
			Protected Overridable Function GetInitialParameters() As Dictionary(Of String, Object)
				Return New Dictionary(Of String, Object) From {
				{"CaseId", m_biSupportRequest.ID},
				{"DBScript", Nothing}
			}
			End Function

			''' <summary>
			''' Returns False when no default workflow is configured. The call waits until the new
			''' instance completes its first run. The completion handler is disposed afterwards.
			''' Only the GUID is stored; GetWorkflowInstanceID looks up the ID later when needed.
			''' </summary>
			Public Function CreateInstance() As Boolean
				If Not Portal.User.IsInRole(Constants.Security.Roles.Workflows.Guid) Then
					Throw New BW2SecurityException("No workflow permission")
				End If

				Dim workflowId As Long = CustomerServices.Registry.SupportRequestDefaultWorkflow.ValueId

				If workflowId <> 0 Then
					Dim parameters = GetInitialParameters()
					Dim instanceInfo = ItemUniqueId.Empty

					Using completionHandler As IWorkflowInstanceCompletionHandler = New WorkflowInstanceCompletionHandler(m_biSupportRequest)
						instanceInfo = WorkflowCreator.CurrentInstance.CreateWorkflowInstance(workflowId, parameters, , AddressOf completionHandler.InstanceCompleted, , , )
						completionHandler.WaitForWorkflowCompletion(True)
					End Using

					If instanceInfo.Guid <> Nothing Then
						m_biSupportRequest.Properties("Runtime_Case_WorkflowInstance_Guid").ManagedValue = instanceInfo.Guid
						Return True
					End If

				End If

				Return False
			End Function

			''' <summary>
			''' Selects the next status in the workflow instance
			''' </summary>
			''' <param name="biSupportRequest">The case to handle</param>
			''' <param name="statusId">If 0 the user is asked to select a transition
			''' If not 0 the state is selected if possible</param>
			Public Sub ContinueWorkflowInstance(biSupportRequest As SupportRequest, statusId As Long)

				' Loads the case's instances whose status is not 2. The bookmark handler is
				' attached to the shared engine only around the load and removed in Finally, so
				' later engine calls never reach this capture object. The call waits for
				' completion only when the load actually started a run.
				If Not Portal.User.IsInRole(Constants.Security.Roles.Workflows.Guid) Then
					Throw New BW2SecurityException("No workflow permission")
				End If

				Dim wfiTable = LoadWorkflowInstanceTable(biSupportRequest)

				If wfiTable.RowCount = 0 Then
					Throw New BW2CancelledException("NoExectutableWorkflowInstance")
				End If

				Dim parameters = New Dictionary(Of String, Object)
				parameters.Add("CaseId", biSupportRequest.ID)

				Dim boomarkSet As New SupportRequestWorkflowCaptureBoormarks(biSupportRequest, statusId)

				AddHandler WorkflowCreator.CurrentInstance.RequestBookmark, AddressOf boomarkSet.SelectBookmark

				Dim started As Boolean = False

				Using completionHandler As IWorkflowInstanceCompletionHandler = New WorkflowInstanceCompletionHandler(
						m_biSupportRequest)
					Try
						started = WorkflowCreator.CurrentInstance.LoadWorkflowInstanceBookmark(wfiTable, 0, parameters,
																							 AddressOf completionHandler.InstanceCompleted)
					Finally
						RemoveHandler WorkflowCreator.CurrentInstance.RequestBookmark, AddressOf boomarkSet.SelectBookmark
					End Try
					completionHandler.WaitForWorkflowCompletion(started)
				End Using
			End Sub

			''' <summary>
			''' Captures the offered transitions and cancels the bookmark, so the instance does not
			''' move. Returns an empty sequence when no instance qualifies.
			''' </summary>
			Public Function GetNextWorkflowStatuses(biSupportRequest As SupportRequest) As IEnumerable(Of String)
				Dim wfiTable = LoadWorkflowInstanceTable(biSupportRequest)

				If wfiTable.RowCount = 0 Then
					Return Enumerable.Empty(Of String)()
				End If

				Dim parameters As New Dictionary(Of String, Object)
				parameters.Add("CaseId", biSupportRequest.ID)

				Dim boomarkSet As New SupportRequestWorkflowCaptureBoormarks(biSupportRequest, 0)

				AddHandler WorkflowCreator.CurrentInstance.RequestBookmark, AddressOf boomarkSet.CaptureBoomarks

				Try
					WorkflowCreator.CurrentInstance.LoadWorkflowInstanceBookmark(wfiTable, 0, parameters)
				Finally
					RemoveHandler WorkflowCreator.CurrentInstance.RequestBookmark, AddressOf boomarkSet.CaptureBoomarks
				End Try

				Return boomarkSet.StatusGuids
			End Function

			''' <summary>
			''' Instance rows linked to the case, excluding status 2. The first row is the one
			''' loaded.
			''' </summary>
			Private Function LoadWorkflowInstanceTable(biSupportRequest As SupportRequest) As Table
				Return Portal.GetTableNoCacheUpdate(
					$"SELECT tbw2WorkflowInstances.*, WorkflowInstanceItem_Item_ID
FROM tbw2WorkflowInstancesItems
JOIN tbw2WorkflowInstances ON WorkflowInstance_ID = WorkflowInstanceItem_WorkflowInstance_ID
WHERE WorkflowInstanceItem_Item_ID = {biSupportRequest.ID}
AND WorkflowInstance_Status <> 2")
			End Function

			Public Sub DeleteWorkflowInstance()

				Dim id As Long = GetWorkflowInstanceID(m_biSupportRequest)

				If id <> 0 Then
					Portal.OpenItem(id).Delete()
				End If
			End Sub

			''' <summary>
			''' Deletes the instance item as part of the caller's script. It is typed by the
			''' business object that the fixed GUID resolves to.
			''' </summary>
			Public Sub DeleteWorkflowInstanceToDBScript(dbs As DBScript)

				Dim id As Long = GetWorkflowInstanceID(m_biSupportRequest)

				If id <> 0 Then
					Dim di = Portal.CreateDeleteInfo
					di.DeleteItem(id, Portal.GetItemIDbyGUID("c173e9b0-a31c-4778-b13c-87b0fc552e11"))
					Portal.PerformDeleteInfo(di, dbs)
				End If

			End Sub

			Public Sub ShowWorkflowInstance()
				Dim id As Long = GetWorkflowInstanceID(m_biSupportRequest)
				If id <> 0 Then
					Portal.OpenItem(id).Show()
				End If
			End Sub

			''' <summary>
			''' Uses the runtime ID when known. When it is 0 but a GUID was stored, for example
			''' right after CreateInstance, the ID is read from the database. It stays 0 if nothing
			''' is found.
			''' </summary>
			Public Function GetWorkflowInstanceID(biSupportRequest As BusinessItem) As Long
				Dim id As Long = CLng(m_biSupportRequest.Properties("Runtime_Case_WorkflowInstance_ID").Value)
				If id = 0 AndAlso m_biSupportRequest.ID <> 0 AndAlso m_biSupportRequest.Properties _
					("Runtime_Case_WorkflowInstance_Guid").Value IsNot Nothing Then
					Using dbs As DBScript = Portal.CreateDBScript()
						AddInstanceSelectToDBScript(dbs, biSupportRequest.ID)
						Dim rs = dbs.Execute()
						Dim info = ParseInstanceId(Portal, rs, biSupportRequest.ID)
						If info IsNot Nothing Then
							id = info.Item1
						End If
					End Using
				End If
				Return id
			End Function

			''' <summary>
			''' The result-set name is the case ID plus "_WorkflowInstance", for example
			''' "4711_WorkflowInstance". ParseInstanceId reads it back under that same name.
			''' </summary>
			Public Shared Sub AddInstanceSelectToDBScript(dbs As DBScript, supportRequestId As Long)
				' Load workflow information:
				dbs.AddSelect(supportRequestId & "_WorkflowInstance",
"SELECT WorkflowInstance_ID, WorkflowInstance_Guid, WorkflowInstance_Status " &
"FROM tbw2WorkflowInstancesItems " &
"JOIN tbw2WorkflowInstances ON WorkflowInstance_ID = WorkflowInstanceItem_WorkflowInstance_ID " &
"WHERE WorkflowInstanceItem_Item_ID = " & supportRequestId)
			End Sub


			''' <summary>
			''' Returns Nothing when the table is missing or empty. When several instances exist,
			''' the fact is logged and the first row is still used.
			''' </summary>
			Public Shared Function ParseInstanceId(portal As Portal, rs As ResultSet, supportRequestId As Long) _
				As Tuple(Of Long, String, Integer)
				Dim tbl As Table = rs.GetTable(supportRequestId & "_WorkflowInstance")
				If tbl IsNot Nothing AndAlso tbl.RowCount > 0 Then
					If tbl.RowCount > 1 Then
						portal.Trace.Log(
							New Exception(String.Format("Support request {0} has multiple workflow instances",
														supportRequestId)))
					End If
					Return New Tuple(Of Long, String, Integer)(
						CLng(tbl.GetValue(0, "WorkflowInstance_ID")), CStr(tbl.GetValue(0, "WorkflowInstance_Guid")),
						CInt(tbl.GetValue(0, "WorkflowInstance_Status")))
				Else
					Return Nothing
				End If
			End Function

		End Class

		''' <summary>
		''' Handler for the engine's RequestBookmark event, in one of two modes. CaptureBoomarks
		''' lists the allowed status GUIDs; SelectBookmark chooses one of them, or asks the user,
		''' and resumes the workflow.
		''' </summary>
		Protected Class SupportRequestWorkflowCaptureBoormarks
			Private guids As New List(Of String)

			''' <summary>
			''' 0 means the user is asked to pick the next status. Any other value must be among the
			''' offered transitions.
			''' </summary>
			Public ReadOnly Property NextStatusId As Long

			Private biSupportRequest As BusinessItem

			Public Sub New(bi As BusinessItem, statusId As Long)
				biSupportRequest = bi
				NextStatusId = statusId
			End Sub


			' ReSharper disable once UnusedMember.Global
			Public Sub AddStatusGuid(value As String)
				guids.Add(value)
			End Sub

			''' <summary>
			''' Collects the offered status GUIDs and cancels, so the instance is only inspected and
			''' not advanced.
			''' </summary>
			Public Sub CaptureBoomarks(sender As Object, args As RequestBoormarkEventArgs)
				guids.AddRange(GetStatusGuidFromBookmark(GetManualTransitionBookmark(args)))
				args.Cancel = True
			End Sub

			''' <summary>
			''' An explicit status not among the offered GUIDs throws, naming that status. With
			''' status 0, the user chooses in a dialog. No choice cancels the bookmark. Otherwise
			''' the GUID is written into the bookmark as UTF-8 bytes and selected.
			''' </summary>
			Public Sub SelectBookmark(sender As Object, args As RequestBoormarkEventArgs)

				Dim bookmark = GetManualTransitionBookmark(args)

				guids = GetStatusGuidFromBookmark(bookmark)

				Dim nextStatusGuid As String = Nothing

				If NextStatusId <> 0 Then
					nextStatusGuid = biSupportRequest.Portal.GetItemGUIDbyID(NextStatusId)
					If Not guids.Contains(nextStatusGuid) Then
						Throw New ArgumentException(
							String.Format("Transition to status [{0}] is not allowed",
										  biSupportRequest.Portal.Cache.GetItemTextMedium(NextStatusId)))
					End If
				Else
					nextStatusGuid = BrowseNextStatusGuid(biSupportRequest, StatusGuids)
				End If
				If String.IsNullOrEmpty(nextStatusGuid) Then
					args.Cancel = True
				Else
					bookmark.Value = System.Text.Encoding.UTF8.GetBytes(nextStatusGuid)
					args.SelectBookmark(bookmark)
				End If

			End Sub

			''' <summary>
			''' The dialog item is created from a fixed GUID and filled with one transition per
			''' GUID. OK returns the selection, and anything else returns Nothing. The item is
			''' closed in every case.
			''' </summary>
			Private Shared Function BrowseNextStatusGuid(biSupportRequest As BusinessItem,
														 statusGuids As IEnumerable(Of String)) As String

				Dim interact As ChangeSupportRequestStatus = DirectCast(
				biSupportRequest.CreateItem("ed529f8e-c286-460b-96e0-e3807efa4e29"), ChangeSupportRequestStatus)
				Try
					For Each guid As String In statusGuids
						interact.AddTransition(guid)
					Next
					If interact.ShowDialog() = BW2DialogResult.OK Then
						Return interact.SelectedTransitionGuid
					Else
						Return Nothing
					End If
				Finally
					If Not BusinessItem.IsNullOrClosed(interact) Then
						interact.Close()
					End If
				End Try

			End Function

			''' <summary>
			''' The first bookmark that carries AdditionalInfo is taken as the manual transition.
			''' Returns Nothing when there is none.
			''' </summary>
			Private Shared Function GetManualTransitionBookmark(args As RequestBoormarkEventArgs) As BookmarkInfo
				For Each bookmark In args.Bookmarks
					If (bookmark.AdditionalInfo IsNot Nothing) Then Return bookmark
				Next
				Return Nothing
			End Function

			''' <summary>
			''' AdditionalInfo is expected to hold the status GUIDs as a string sequence. It is
			''' copied into a new list, so later changes to the list do not touch the bookmark.
			''' </summary>
			Private Shared Function GetStatusGuidFromBookmark(bookmark As BookmarkInfo) As List(Of String)
				If bookmark Is Nothing Then Return New List(Of String)
				Return New List(Of String)(DirectCast(bookmark.AdditionalInfo, IEnumerable(Of String)))
			End Function

			Public ReadOnly Property StatusGuids As IEnumerable(Of String)
				Get
					Return guids
				End Get
			End Property
		End Class

		<CallableAction()>
		Public Sub ProcessToInvoice()
			Dim ent As Invoice
			' With a delivery note, the invoice header is copied from the note. Without one, there
			' must be at least one linked service that the private-service template lets through.
			' The case is then saved with an account required, the helper picks a company site,
			' and the header comes from the case with today's date.
			If m_DeliveryNote IsNot Nothing Then
				ent = DirectCast(CreateItem(Constants.Sales.Objects.Invoice.Guid), Invoice)
				ent.Properties("SalesDocument_Company_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Company_ID").Value
				ent.Properties("SalesDocument_CompanySite_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_CompanySite_ID").Value
				ent.Properties("SalesDocument_Account_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Account_ID").Value
				ent.Properties("SalesDocument_AccountContact_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_AccountContact_ID").Value


				ent.Properties("SalesDocument_Account_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Account_ID").Value
				ent.Properties("SalesDocument_Currency_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Currency_ID").Value
				ent.Properties("SalesDocument_CurrencyRate").ManagedValue = m_DeliveryNote.Properties("SalesDocument_CurrencyRate").Value
				ent.Properties("SalesDocument_Project_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Project_ID").Value

				ent.Properties("SalesDocument_BankAccount_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_BankAccount_ID").Value
				ent.Properties("SalesDocument_FinancialAccount_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_FinancialAccount_ID").Value
				ent.Properties("SalesDocument_MaintenanceObject_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_MaintenanceObject_ID").Value
			Else
				Dim tbl As Table = GetTable("SELECT COUNT(Service_ID) FROM terpServices WHERE Service_ServiceOrder_Case_ID = [{Item_ID}] AND [{SQLTemplate.Services.WhereHidePrivate}]")
				If tbl IsNot Nothing AndAlso tbl.RowCount > 0 AndAlso CInt(tbl.GetValue(0, 0)) > 0 Then

					'inline validation from case
					Properties("Case_Account_ID").RequiresValue = True

					Dim deliveryNoteSite As CompanySite
					Try
						' A failed save ends the action. Data exceptions are reported through
						' OnDataException first, while other exceptions end it silently.
						If Not Save() Then Exit Sub
					Catch ex As BW2DataException
						OnDataException(ex)
						Exit Sub
					Catch ex As Exception
						Exit Sub
					End Try

					Dim helper As New SupportRequestDeliveryNoteHelper(Portal, Me)
					deliveryNoteSite = helper.GetCompanySiteForDeliveryNote(True)
					' An empty site, such as when no site was chosen, ends the action before any
					' invoice exists.
					If deliveryNoteSite.IsEmpty Then Exit Sub
					Properties("Runtime_DeliveryNote_Warehouse_ID").UserValidationRuleSQL = "Warehouse_CompanySite_ID=" & deliveryNoteSite.CompanySiteId
					ent = DirectCast(CreateItem(Constants.Sales.Objects.Invoice.Guid), Invoice)
					ent.Properties("SalesDocument_Company_ID").ManagedValue = deliveryNoteSite.CompanyId
					ent.Properties("SalesDocument_CompanySite_ID").ManagedValue = deliveryNoteSite.CompanySiteId
					ent.Properties("SalesDocument_Account_ID").ManagedValue = Properties("Case_Account_ID").Value
					ent.Properties("SalesDocument_AccountContact_ID").ManagedValue = Properties("Case_AccountContact_ID").Value
					ent.Properties("SalesDocument_Project_ID").ManagedValue = Properties("Case_Project_ID").Value
					ent.Properties("SalesDocument_MaintenanceObject_ID").ManagedValue = Properties("Case_MaintenanceObject_ID").Value
					ent.Properties("SalesDocument_Date").ManagedValue = DateTime.Now.Date
				Else
					Throw New LocalizableException("CaseNothingToInvoice", "There is no services or items to invoice")
				End If
			End If
			' Both paths meet here. The invoice is saved before the wizard opens, and the wizard
			' receives this case's ID.
			ent.Properties("SalesDocument_Subject").ManagedValue = Properties("Case_Subject").Value
			ent.Save()

			Dim wi As BusinessItem = ent.CreateServiceOrderToInvoiceWizard
			wi.Properties("Runtime_Case_ID").ManagedValue = ID
			wi.ShowDialog()
			ent.Show()
		End Sub

		<CallableAction()>
		Public Sub CaptureSignature()
			Dim helper As New CaptureSignatureService(Me)
			helper.CaptureSignatureWithPreview(Constants.CustomerServices.Registry.SupportRequestDefaulReport.ValueGuid, 600, 300)
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub GenerateActivities(aci As BusinessObjects.ActionCallerInfo)

			' Does nothing with an empty selection. Otherwise the wizard gets the selected IDs and
			' is tied to the service-order group.
			If (aci.RelatedItemIDRange.Length > 0) Then
				Dim GA As Activities.GenerateActivityWizard = CType(Portal.CurrentInstance.CreateItem(Constants.Activities.Objects.GenerateActivitiesWizard.Guid), Activities.GenerateActivityWizard)
				GA.RelatedGroupId = Constants.CustomerServices.Groups.ServiceOrder.Id
				GA.SourceDocumentIds = aci.RelatedItemIDRange
				GA.Show()
			End If

		End Sub

		''' <summary>
		''' While a note exists, the account, contact, subject and project are locked; with none
		''' they are unlocked. CreateDeliveryNote and the full line deletion call this after
		''' changing m_DeliveryNote.
		''' </summary>
		Private Sub SetPropertiesReadonlyByHiddenDeliveryNote()

			If m_DeliveryNote IsNot Nothing Then
				Properties("Case_Account_ID").ReadOnly = True
				Properties("Case_AccountContact_ID").ReadOnly = True
				Properties("Case_Subject").ReadOnly = True
				Properties("Case_Project_ID").ReadOnly = True
			Else
				Properties("Case_Account_ID").ReadOnly = False
				Properties("Case_AccountContact_ID").ReadOnly = False
				Properties("Case_Subject").ReadOnly = False
				Properties("Case_Project_ID").ReadOnly = False
			End If

		End Sub

		''' <summary>
		''' With a note and a host, the case mirrors the note's amounts and header fields, but only
		''' while the note is open; a closed note leaves the previous values. With no note, or no
		''' host, every mirrored field is set to 0.
		''' </summary>
		Private Sub UpdateAmountsFromDeliveryNote()
			If (m_DeliveryNote IsNot Nothing) AndAlso (Host IsNot Nothing) Then
				If Not m_DeliveryNote.IsClosed Then
					Properties("Runtime_DeliveryNote_AmountTax").ManagedValue = m_DeliveryNote.Properties("SalesDocument_AmountTax").Value
					Properties("Runtime_DeliveryNote_AmountBeforeTax").ManagedValue = m_DeliveryNote.Properties("Runtime_AmountBeforeTax").Value
					Properties("Runtime_DeliveryNote_AmountTotal").ManagedValue = m_DeliveryNote.Properties("SalesDocument_AmountTotal").Value
					Properties("Runtime_DeliveryNote_WeightTotal").ManagedValue = m_DeliveryNote.Properties("SalesDocument_WeightTotal").Value
					Properties("Runtime_DeliveryNote_Currency_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Currency_ID").Value
					Properties("Runtime_DeliveryNote_AmountRoundingDiff").ManagedValue = m_DeliveryNote.Properties("SalesDocument_AmountRoundingDiff").Value
					Properties("Runtime_DeliveryNote_Warehouse_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Warehouse_ID").Value
					Properties("Runtime_DeliveryNote_Company_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_Company_ID").Value
					Properties("Runtime_DeliveryNote_CompanySite_ID").ManagedValue = m_DeliveryNote.Properties("SalesDocument_CompanySite_ID").Value
					Properties("Runtime_DeliveryNote_Controlling_Personnel_ID").ManagedValue = m_DeliveryNote.Properties(
						"SalesDocument_Controlling_Personnel_ID").Value
				End If
			Else
				Properties("Runtime_DeliveryNote_AmountTax").ManagedValue = 0
				Properties("Runtime_DeliveryNote_AmountBeforeTax").ManagedValue = 0
				Properties("Runtime_DeliveryNote_AmountTotal").ManagedValue = 0
				Properties("Runtime_DeliveryNote_WeightTotal").ManagedValue = 0
				Properties("Runtime_DeliveryNote_Currency_ID").ManagedValue = 0
				Properties("Runtime_DeliveryNote_AmountRoundingDiff").ManagedValue = 0
				Properties("Runtime_DeliveryNote_Warehouse_ID").ManagedValue = 0
				Properties("Runtime_DeliveryNote_Company_ID").ManagedValue = 0
				Properties("Runtime_DeliveryNote_CompanySite_ID").ManagedValue = 0
				Properties("Runtime_DeliveryNote_Controlling_Personnel_ID").ManagedValue = 0
			End If
		End Sub

		''' <summary>
		'''     Deletes the sales documents specified by the input ids and the delivery note itself if empty
		''' </summary>
		''' <param name="itemsToDelete">Item ids to be deleted.</param>
		Private Function DeleteDeliveryNoteItemsAndDeliveryNoteIfEmpty(itemsToDelete As IEnumerable(Of Long)) As Boolean

			' Decides whether the note will be left empty. It is empty when the delete set equals
			' the stored lines: for stored {5,6}, deleting {6,5} qualifies, but {5} or {5,5} does
			' not. With nothing stored and an empty delete set, it also qualifies, which
			' DeleteDeliveryNoteIfEmpty relies on.
			Dim deliveryNoteId As Long = m_DeliveryNote.ID
			Dim deliveryNoteBi As BusinessObjectInfo = m_DeliveryNote.BusinessObject

			Dim existingProductItemIds As New List(Of Long)

			Dim tbl As Table = Portal.GetTableNoCacheUpdate("SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & deliveryNoteId)
			For i As Integer = 0 To tbl.RowCount - 1
				existingProductItemIds.Add(tbl.GetValueAsInt64(i, "SalesDocumentItem_ID"))
			Next
			Dim deliveryNoteHasNoItems As Boolean = False


			deliveryNoteHasNoItems = itemsToDelete.Count = existingProductItemIds.Count AndAlso Not existingProductItemIds.Except(itemsToDelete).Any

			Try
				' Performs all the actions needed to delete the delivery note and the sales document lines
				Using dbs = Portal.CreateDBScript()
					' Commits all transactions on execute. Here it will also release the serialization.
					' It must be called before deleting the subordinates (@SalesDocumentItem in this case) of the sales document.
					dbs.AddCommitAllTransactionsOnExecute()

					' Each line is deleted through its own DeleteInfo into the same script, so
					' either all deletions commit or none do.
					For i As Integer = 0 To itemsToDelete.Count - 1
						Dim di As DeleteInfo = Portal.CreateDeleteInfo(Nothing)

						di.DeleteItem(itemsToDelete(i), Constants.Sales.Objects.ProductLine.Id)

						Portal.PerformDeleteInfo(di, dbs)
					Next

					' The note is closed into the script first. A check then requires that no
					' lines remain, and the preceding mark supplies the error text if they do.
					' Next the note is deleted, the case's foreign key cleared, a mutation written
					' and an update event posted, all in the same script.
					If deliveryNoteHasNoItems Then
						' Sets the status field according to the status of the delivery note.
						' Has to be done before deleting the document because if executed after status will be
						' equal to new and would not be checked by Prevent Delete business rule.
						m_DeliveryNote.CloseToDBScript(dbs)

						dbs.AddMark("Attempt to delete support request delivery note while it have remaining lines")


						dbs.AddCheck(CheckType.Empty, "SELECT 1 FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & deliveryNoteId)
						dbs.AddMark("")
						dbs.AddDeleteItemUnchecked(deliveryNoteId, deliveryNoteBi)

						dbs.AddSQL("UPDATE terpCases SET Case_DeliveryNote_SalesDocument_ID=NULL WHERE Case_ID=" & ID)
						dbs.AddWriteMutation(ID.ToString(), BusinessObject.ID)

						' Posts server event to refresh the item in the browser.
						Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, ID, BusinessObject.ID, Portal.User.ID, Long.MaxValue)
					End If
					' Executes the delete info script. If the sales document delete cannot be performed the entire database
					' script fails and serialization is reinstated by the transaction
					dbs.Execute()
				End Using
				' Only after the script succeeds is the note dropped, the header fields unlocked
				' and read-only rules reapplied. True means the note was deleted.
				If deliveryNoteHasNoItems Then
					m_DeliveryNote = Nothing
					SetPropertiesReadonlyByHiddenDeliveryNote()
					SetReadOnly()
					Return True
				End If
			Catch ex As PelriVexException
				Me.Close()
				Dim ci As IInteractive = ContainerFactory.GetItem(Of IInteractive)()
				ci.Init(Portal.CurrentInstance.Application.StartItem)
				ci.OnException(New LocalizableException(CStr(ex.Mark)), Nothing)
				Throw New LocalizableException(CStr(ex.Mark))
			End Try
			Return False
		End Function

		''' <summary>
		''' Only a note with a zero total is considered, and the empty delete set deletes it only
		''' when it has no stored lines. After a deletion, the license lease is released, and a
		''' failure there is ignored.
		''' </summary>
		Public Sub DeleteDeliveryNoteIfEmpty()
			If (m_DeliveryNote IsNot Nothing) AndAlso (CDec(m_DeliveryNote.Properties("SalesDocument_AmountTotal").Value) = 0) Then
				If (DeleteDeliveryNoteItemsAndDeliveryNoteIfEmpty(Enumerable.Empty(Of Long))) Then
					Try
						ClientLicenseChecker.Instance().ReleaseObject(Constants.Sales.Objects.SupportRequestDeliveryNote.Id)
					Catch
					End Try
				End If
			End If

		End Sub

		''' <summary>
		''' The case must be saved before the note is created, and a failed save stops with an
		''' exception. m_DeliveryNoteJustCreated shields the creation from server-event handling.
		''' Then the warehouse browse is limited to the note's site and the header fields are
		''' locked.
		''' </summary>
		Private Sub CreateDeliveryNote(helper As SupportRequestDeliveryNoteHelper)
			Try
				If Not Save() Then
					Throw New LocalizableException("ProductLineCanNotBeCreated", "Product line can not be created")
				End If
			Catch ex As BW2DataException
				OnDataException(ex)
				Throw ex
			End Try

			m_DeliveryNoteJustCreated = True

			' ReSharper disable once LocalVariableHidesMember
			Dim guid As String = helper.CreateDeliveryNoteInteractive()
			m_DeliveryNote = DirectCast(OpenItem(guid, BusinessItem.OpenStyle.Normal), DeliveryNote)
			Properties("Runtime_DeliveryNote_Warehouse_ID").UserValidationRuleSQL = "Warehouse_CompanySite_ID=" & m_DeliveryNote.Properties("SalesDocument_CompanySite_ID").ValueAsInt64
			SetReadOnly()
			m_DeliveryNoteJustCreated = False

			SetPropertiesReadonlyByHiddenDeliveryNote()
		End Sub


		''' <summary>
		''' The status dimension item's flag, read from the cache through the template column,
		''' decides whether product lines may be added, deleted or edited.
		''' </summary>
		Public Function CaseStatusAllowProductItems() As Boolean
			Return Portal.Cache.GetItemBoolean(StatusId, "[{Dimension_CustomBit03}]")
		End Function

		''' <summary>
		''' One-shot handler. Closing a line that was never saved, with ID 0, may delete a note that
		''' was created only for that line.
		''' </summary>
		Private Sub OnDeliveryNoteItemClosed(sender As BusinessItem)
			RemoveHandler sender.Closed, AddressOf OnDeliveryNoteItemClosed

			' ReSharper disable once InvertIf
			If sender.ID = 0 Then
				DeleteDeliveryNoteIfEmpty()
			End If
		End Sub

		''' <summary>
		''' When this case is unlocked while still open with a note, the note is closed and reopened
		''' from the stored key for editing, so its state is current.
		''' </summary>
		Protected Overrides Sub OnServerEventItemUnlocked(ItemID As Long, boi As BusinessObjectInfo)
			MyBase.OnServerEventItemUnlocked(ItemID, boi)


			If ItemID = ID AndAlso Not IsClosed AndAlso (m_DeliveryNote IsNot Nothing) Then
				m_DeliveryNote.Close()
				m_DeliveryNote = CType(OpenItem(HiddenDeliveryNoteId, OpenStyle.Normal), DeliveryNote)
				SetReadOnly()
			End If
		End Sub

		''' <summary>
		''' An update of this case resets its actions and toolbar. Unless a note is being created,
		''' it also brings m_DeliveryNote in line with the stored key: opening read-only when a key
		''' appeared, and dropping the note when the key was cleared. An update of the note
		''' refreshes its properties and the mirrored amounts.
		''' </summary>
		Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
			MyBase.OnServerEventItemUpdated(ItemID, boi)

			If IsClosed OrElse Host Is Nothing Then Return

			If ItemID = ID Then
				Me.Actions.Reset()
				Me.UpdateToolBar()
				If Not m_DeliveryNoteJustCreated Then
					If m_DeliveryNote Is Nothing AndAlso HiddenDeliveryNoteId <> CLng(0) Then
						m_DeliveryNote = CType(OpenItem(HiddenDeliveryNoteId, OpenStyle.OpenReadonly), DeliveryNote)
						SetReadOnly()
					ElseIf (m_DeliveryNote IsNot Nothing) AndAlso (HiddenDeliveryNoteId = 0) Then
						m_DeliveryNote = Nothing
						SetReadOnly()
					End If
				End If
			End If

			If (m_DeliveryNote IsNot Nothing) AndAlso (m_DeliveryNote.ID = ItemID) Then
				m_DeliveryNote.UpdateProperties(True)
				UpdateAmountsFromDeliveryNote()
			End If
		End Sub

		''' <summary>
		''' A case with a linked note leases the delivery-note module license. A failed lease shows
		''' a message, closes the case and rethrows. OnHide and DeleteDeliveryNoteIfEmpty release
		''' the lease.
		''' </summary>
		Protected Overrides Sub AssertLeaseObject()
			MyBase.AssertLeaseObject()

			If HiddenDeliveryNoteId <> 0 Then
				Try
					ClientLicenseChecker.Instance().LeaseObject(Constants.Sales.Objects.SupportRequestDeliveryNote.Id)
				Catch ex As LicenseException
					Dim errorMessage As String = String.Format(GetCaptionByKey("ModuleLicenseLeaseFailed"), ex.GetModuleName(Portal))
					MsgBox(errorMessage, "Error")
					Me.Close()
					Throw
				End Try
			End If
		End Sub

		''' <summary>
		''' Raises the PropertyNeedsData event
		''' </summary>
		''' <param name="propertyName"></param>
		''' <remarks></remarks>
		Protected Sub OnPropertyNeedsData(ByVal propertyName As String)
			' Listeners fill the named HTML property before it is compared and saved.
			RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(propertyName))
		End Sub


#Region "Handling aternate image source"
		''' <summary>
		''' Reads through the image service of the named property. A name not in HtmlPropertyNames
		''' throws KeyNotFoundException.
		''' </summary>
		Public Function GetEmbeddedImages(ByVal propertyName As String) As Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
			Return HtmlImageServices(propertyName).GetEmbeddedImages()
		End Function

		Public Sub SetEmbeddedImages(ByVal propertyName As String, ByVal images As Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
			HtmlImageServices(propertyName).SetEmbeddedImages(images)
		End Sub

#End Region

		''' <summary>
		''' Every property gives the same answers: no inline images are required, and CSS styles are
		''' inlined.
		''' </summary>
		Public Function RequiresInlineImages(ByVal propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
			Return False
		End Function
		Public Function InlineCssStyles(ByVal propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
			Return True
		End Function


		<CallableAction()>
		Public Sub CreateMaintenanceServicesAndExpenses()
			' The generation runs inside an interactive context, so it can prompt the user or
			' report to them.
			ExecuteAsInteractive(Of IInteractive)(Sub(i As IInteractive) CreateWorktimeAndExpenseRecords())
		End Sub

		''' <summary>
		''' Requires a maintenance object. A new case is saved first, so the generator receives a
		''' case with an ID.
		''' </summary>
		Private Sub CreateWorktimeAndExpenseRecords()
			If Properties("Case_MaintenanceObject_ID").IsEmpty = False Then
				If (ID = 0) Then
					Save()
				End If
				ContainerFactory.GetItem(Of IMaintenanceServiceGenerator)().CreateMaintenanceServiceAndExpenses(Me)
			End If
		End Sub
	End Class

End Namespace
