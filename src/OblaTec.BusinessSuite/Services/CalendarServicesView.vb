' Shows the current user's service entries in a calendar control and answers the control's events
' by loading, merging and decorating the services in the visible date range. A load runs either at
' once or as a deferred request whose result table is merged back later. Each load rebuilds the
' item list and replaces the LoadedData snapshot, which later events read for move locks, object
' actions and filter matching. A "LastServices" menu lists up to twelve recent
' project/task/product combinations. Picking one saves a new service into the selected slot and
' reloads only that item; a one-shot flag stops the save from rebuilding the menu.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Controls

Namespace Services

Public Class CalendarServicesView
	Inherits BusinessSuiteBase


	''' <summary>
	''' Starts as an empty snapshot, so events before the first load get the defaults: StopMove
	''' True, ColumnExists False, GetPropertiesForObjectActions Nothing.
	''' </summary>
	Private m_LoadedData As LoadedData = New LoadedData(DirectCast(Nothing, Database.ResultSet))

	''' <summary>
	''' Declared WithEvents so that assigning it in OnCreate attaches m_App_ItemSave, and clearing
	''' it in OnDispose detaches the handler.
	''' </summary>
	Private WithEvents m_App As BW2Browser.Application

#Region "Override"

	''' <summary>
	''' Set just before a copied service is saved and cleared by the first service ItemSave that
	''' follows, so that one save does not rebuild the menu.
	''' </summary>
	Private m_DoNotRefreshLastServices As Boolean = False

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()
		m_App = Me.Application
		' Builds the last-services menu up front so the context menu can offer it on the first
		' right click.
		GetLastServices()
	End Sub

	Protected Overrides Sub OnDispose()
		MyBase.OnDispose()
		m_App = Nothing
	End Sub

	Protected Overrides Sub OnLayout()
		MyBase.OnLayout()
		' A failed control lookup or cast is logged rather than aborting the layout.
		Try
			Dim calendar As Nortavex.Controls.Calendar.CalendarControl = CType(Me.Host.Control("CalendarServices"), Nortavex.Controls.Calendar.CalendarControl)
			calendar.DefaultBusinessObjectGUID = "faf108a1-c9cc-4d42-9357-e8021cd5dad1"
			calendar.VisibleAreaStartTime = 7
		Catch Ex As Exception
			Portal.Trace.Log(Ex, Me)
		End Try
	End Sub

	Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
		MyBase.OnControlEvent(sender, e)

		Dim SenderName As String = sender.Name
		Select Case SenderName
			Case "CalendarServices"
				' Only events from the "CalendarServices" control are handled; each event type is
				' matched by its runtime type and cast to reach its fields.
				If TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.RefreshingData Then
					HandleEvent_RefreshingData(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.RefreshingData))
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.RefreshingDataAsync Then
					HandleEvent_RefreshingDataAsync(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.RefreshingDataAsync))
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted Then
					HandleEvent_RefreshingDataCompleted(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted))
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.GetObjectActions Then
					HandleEvent_GetObjectActions(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.GetObjectActions))
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.BusinessItemCreated Then
					' Copies the dates the user drew in the calendar into the service's own start
					' and end properties.
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.BusinessItemCreated)
						.Handled = True
						.BItem.Properties("Service_DateStart").Value = .StartDate
						.BItem.Properties("Service_DateEnd").Value = .EndDate
					End With
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.BusinessItemUpdated Then
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.BusinessItemUpdated)
						.Handled = True
						.BItem.Properties("Service_DateStart").Value = .StartDate
						.BItem.Properties("Service_DateEnd").Value = .EndDate
					End With
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.BusinessItemDeleted Then
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnMoveCalendarItem Then
					' Moving and resizing default to allowed. An item with ID 0 keeps that
					' default; any other item is locked when StopMove is True, which includes
					' items missing from the snapshot.
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnMoveCalendarItem)
						.Handled = True
						.IsAllowMove = True
						.IsAllowResize = True
						If .ItemID <> 0 Then
							Dim IsAllowResize As Boolean = Not m_LoadedData.StopMove(.ItemID)
							.IsAllowMove = IsAllowResize
							.IsAllowResize = IsAllowResize
						End If
					End With
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnQueryMenuItemEnabled Then
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnQueryMenuItemEnabled)
						If .Key = "NewItem" Then
							.Handled = True
							' Passes Nothing for the ByRef date because only the yes/no answer is
							' needed to enable "NewItem".
							.IsEnabled = Not IsServiceCreationDenied(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), Nothing)
						End If
					End With
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnShowContextMenu Then
					HandleEvent_ShowContextMenu(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnShowContextMenu))
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnFilterIDColumn Then
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterIDColumn)
						.Handled = True
						.FilterIDColumn = "Service_ID"
					End With
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnFilterKeys Then
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterKeys)
						.Handled = True
						.FilterKeys = "Service_ID;ServiceCalendar:GeneralFilters"
					End With
				ElseIf TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnFilterMatching Then
					With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterMatching)
						.Handled = True
						' A filter key matches only if it names a column of the loaded services.
						' The lookup is case-sensitive against the lowercased names stored in
						' LoadedData.
						If String.IsNullOrEmpty(.Key) OrElse Not m_LoadedData.ColumnExists(.Key) Then
							.IsFilterMatching = False
						Else
							.IsFilterMatching = True
						End If

					End With
				End If
		End Select

	End Sub

	Protected Overrides Sub OnMenuItemClickInternal(sender As Tools.MenuItem, Button As MouseButtons)
		MyBase.OnMenuItemClickInternal(sender, Button)

		' The key carries the three IDs after the "¦#¦" separators. For "CopyLastService_A -> B ->
		' C¦#¦5¦#¦7¦#¦9", Split gives project 5 at index 1, task 7 at 2 and product 9 at 3.
		If Button = MouseButtons.Left AndAlso sender.Key.StartsWith("CopyLastService_") Then
			Try
				' Must be set before SaveAndClose, because that save raises ItemSave, which
				' consumes the flag.
				m_DoNotRefreshLastServices = True
				Dim ctrCalendar As Nortavex.Controls.Calendar.CalendarControl = CType(Me.Host.Control("CalendarServices"), Nortavex.Controls.Calendar.CalendarControl)

				'Item erstellen --------------------------------------------------------
				Dim bi As BusinessObjects.BusinessItem = CreateItem("faf108a1-c9cc-4d42-9357-e8021cd5dad1", False)
				Dim newGuid As String = bi.GUID
				bi.Properties("Service_DateStart").Value = ctrCalendar.SelectionStartDate
				bi.Properties("Service_DateEnd").Value = ctrCalendar.SelectionEndDate
				bi.Properties("Service_Project_ID").Value = CLng(Split(sender.Key, "¦#¦")(1))
				bi.Properties("Service_ProjectTask_ID").Value = CLng(Split(sender.Key, "¦#¦")(2))
				bi.Properties("Service_Product_ID").Value = CLng(Split(sender.Key, "¦#¦")(3))
				bi.SaveAndClose()

				' The ID is looked up after saving from the GUID read before the save, and only
				' that one item is loaded into the calendar.
				ctrCalendar.LoadData(New Long() {Portal.GetItemIDbyGUID(newGuid)})
				ctrCalendar.Refresh()
			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End If
	End Sub

	Private Sub m_App_ItemSave(Item As BusinessItem) Handles m_App.ItemSave
		' The menu is rebuilt when a service of the current user is saved, or when an item of one
		' of the three checked groups is saved, because the menu captions come from project, task
		' and product texts.
		Dim Refresh As Boolean = False
		Select Case Item.BusinessObject.GUID
			Case "faf108a1-c9cc-4d42-9357-e8021cd5dad1" '= Services
				If m_DoNotRefreshLastServices Then
					m_DoNotRefreshLastServices = False
				ElseIf CLng(Item.Properties("Service_Personnel_ID").Value) = Portal.User.ID Then
					Refresh = True
				End If
			Case Else
				If Portal.IsBOIDInGroup(Item.BusinessObject.ID, "37fb636f-8d25-44f6-ac07-ca80c335963e") Then '= Projects
					Refresh = True
				ElseIf Portal.IsBOIDInGroup(Item.BusinessObject.ID, "41b15e4b-6c18-4ff3-a376-4d335ce94839") Then '= ProjectTasks
					Refresh = True
				ElseIf Portal.IsBOIDInGroup(Item.BusinessObject.ID, "daca4414-21f8-43bc-b0c5-f821ca64bac1") Then '= Prducts
					Refresh = True
				End If
		End Select
		If Refresh Then GetLastServices()
	End Sub
#End Region

#Region "RefreshingData"

	Private Function GetServiceItemsSelectSql(defaultBusinessObjectGuid As String, sDate As Date, eDate As Date, sFilter As String) As String
		Dim sSQL = "[{SQLTemplate.Services.SelectCalendar}]"
		sSQL &= " WHERE (Service_Personnel_ID=[{CurrentUserID}] OR Service_Personnel_ID IN ([{SQLTemplate.Personnels.SubqueryWhereManager(ManagerFor=Services)}]))"
		' Overlap test on the visible range: a service is selected if it starts before the range
		' end and ends at or after the range start. A service running from the day before into the
		' first visible day is therefore included.
		sSQL &= " AND Service_DateStart < " & BusinessProperty.GetTimeStamp(eDate) & " AND Service_DateEnd >= " & BusinessProperty.GetTimeStamp(sDate)
		sSQL &= " AND Service_BOID = " & Portal.GetItemIDbyGUID(defaultBusinessObjectGuid)
		If sFilter <> "" Then
			' The filter is appended as raw SQL after the fixed conditions.
			sSQL &= " AND " & sFilter
		End If

		' Resolves the [{...}] placeholder tokens in the query.
		sSQL = ReplaceSQL(sSQL)
		Return sSQL
	End Function

	Private Function ProcessRefreshingData(c As Nortavex.Controls.Calendar.CalendarControl, tbServices As Tools.Table, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataBase) As ArrayList
		Dim calendarItems As New ArrayList()

		' Month view skips the working-time and holiday shading.
		Dim IsMonthView As Boolean = ctrlRefresh.IsMonthView

		Try
			'Items erzeugen ---------------------------------------------------------
			GetServiceItems(tbServices, calendarItems)

			'Create LoadData structure
			m_LoadedData = New LoadedData(tbServices)

			'Fill out work time ------------------------------------------------------
			If Not IsMonthView Then
				Try
					' The end date gets one extra day so the last visible day is shaded too. A
					' failure here is only logged and does not drop the loaded items.
					OblaTec.BusinessSuite.WorkCalendars.CalendarControlHelper.AddWorkingTimesAndHolidays(Portal, c, ctrlRefresh.VisibleAreaStartDate.Date, ctrlRefresh.VisibleAreaEndDate.Date.AddDays(1), Color.LemonChiffon)
				Catch ex As Exception
					Portal.Trace.Log(ex, "Failed to fill out work time", Me)
				End Try
			End If
		Catch
			' Other failures leave no partial list behind before rethrowing.
			calendarItems.Clear()
			Throw
		End Try

		Return calendarItems
	End Function

	Private Sub GetServiceItems(tTable As Table, calendarItems As ArrayList)
		Try
			If tTable IsNot Nothing Then
				For iRow = 0 To tTable.RowCount - 1

					Dim calItem As Nortavex.Controls.Calendar.CalendarControl.Item = New Nortavex.Controls.Calendar.CalendarControl.Item()
					' The item is tied to its business object by both the GUID and the ID, taken
					' from the row's Service_BOID.
					calItem.GUID = Me.Application.Portal.GetItemGUIDbyID(CLng(tTable.GetValue(iRow, "Service_BOID")))
					calItem.ItemBOID = CLng(tTable.GetValue(iRow, "Service_BOID"))
					calItem.ID = CLng(tTable.GetValue(iRow, "Service_ID"))
					calItem.StartDateTime = CDate(tTable.GetValue(iRow, "Service_DateStart"))
					calItem.EndDateTime = CDate(tTable.GetValue(iRow, "Service_DateEnd"))
					InitTextForItem(tTable, iRow, False, calItem)

					calItem.Style = New Nortavex.Controls.Calendar.CalendarControl.StyleInfo()
					' Icons is a semicolon-terminated list of picture names. For example, flag
					' "red" plus priority "high" gives "red;high;".
					calItem.Style.Icons = ""
					Dim flagID As Long = CLng(tTable.GetValue(iRow, "Service_Flag_Dimension_ID"))
					If flagID <> 0 Then
						Dim PictureName As String = Portal.Cache.GetItemText(flagID, "[{Dimension_Picturename}]")
						If Not String.IsNullOrEmpty(PictureName) Then calItem.Style.Icons &= PictureName & ";"
					End If

					Dim priorityID As Long = CLng(tTable.GetValue(iRow, "Service_Priority_Dimension_ID"))
					' No priority icon is added for ID 0 or for the one priority resolved from the
					' fixed GUID.
					If priorityID <> 0 AndAlso priorityID <> Portal.GetItemIDbyGUID("0bc599b5-1c28-4ede-a7ff-ec65482017b0") Then
						calItem.Style.Icons &= Portal.Cache.GetItemText(priorityID, "[{Dimension_Picturename}]") & ";"
					End If

					calItem.Style.BorderFillColor = Color.CadetBlue

					calendarItems.Add(calItem)
				Next
			End If
		Catch ex As Exception
			Me.Application.Portal.Trace.Log(ex, Me)
			' Rethrows with the message only, after logging the full exception.
			Throw New Exception(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Builds the label from the cached texts of project, task and product, joined by ", ". For
	''' example, "Alpha", an empty task text and "Beta", with remarks "Fix", give PrefixText "Alpha,
	''' Beta" and Text "(Alpha, Beta)" followed by a new line and "Fix".
	''' </summary>
	Private Sub InitTextForItem(tTable As Table, RowIndex As Integer, IsRecurrence As Boolean, ByRef item As Nortavex.Controls.Calendar.CalendarControl.Item)
		Dim prefix As String = ""

		'Projects
		Dim id As Long = CLng(GetPartData(tTable, RowIndex, "Service_Project_ID"))
		If id <> 0 Then
			prefix = Application.Portal.Cache.GetItemTextMedium(id)
		End If

		'ProjectsTasks
		id = CLng(GetPartData(tTable, RowIndex, "Service_ProjectTask_ID"))
		If id <> 0 Then
			Dim txt As String = Application.Portal.Cache.GetItemTextMedium(id)
			If txt <> "" Then
				If prefix <> "" Then prefix &= ", "
				prefix &= txt
			End If
		End If

		'Products
		id = CLng(GetPartData(tTable, RowIndex, "Service_Product_ID"))
		If id <> 0 Then
			Dim txt As String = Application.Portal.Cache.GetItemTextMedium(id)
			If txt <> "" Then
				If prefix <> "" Then prefix &= ", "
				prefix &= txt
			End If
		End If

		'Subject
		Dim subject As String = CStr(GetPartData(tTable, RowIndex, "Service_Remarks"))


		item.PrefixText = prefix
		item.PostfixText = ""
		item.Subject = subject

		If prefix <> "" Then
			prefix = "(" & prefix & ")" & vbNewLine
		End If
		item.Text = prefix & subject
	End Sub

	''' <summary>
	''' Reads a cell only when the column exists, so callers can handle tables that lack optional
	''' columns.
	''' </summary>
	Private Function GetPartData(tTable As Table, RowIndex As Integer, ColName As String) As Object
		If tTable.Columns.Exists(ColName) Then
			Return tTable.GetValue(RowIndex, ColName)
		End If
	End Function

	Private Sub HandleEvent_GetObjectActions(c As Nortavex.Controls.Calendar.CalendarControl, ctrlGetObjectActions As Nortavex.Controls.Calendar.CalendarControl.GetObjectActions)
		ctrlGetObjectActions.Handled = True
		If ctrlGetObjectActions.ItemId <> 0 Then
			' Hands the service's row values to the control; a service missing from the snapshot
			' gets its actions suppressed instead.
			Dim items As IDictionary = Me.m_LoadedData.GetPropertiesForObjectActions(ctrlGetObjectActions.ItemId)
			If items IsNot Nothing Then
				ctrlGetObjectActions.Items = items
			Else
				ctrlGetObjectActions.SuppessActions = True
			End If
		End If
	End Sub

	Private Sub HandleEvent_RefreshingData(c As Nortavex.Controls.Calendar.CalendarControl, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingData)
		ctrlRefresh.Handled = True

		' The snapshot is cleared first, so a failed load leaves no stale rows for move locks or
		' actions.
		m_LoadedData = New LoadedData(DirectCast(Nothing, Database.ResultSet))

		Dim StartDate As Date = ctrlRefresh.StartDate.Date
		' Dates are truncated to midnight and the end moves one day forward, so a view ending on
		' day 5 queries up to midnight of day 6.
		Dim EndDate As Date = ctrlRefresh.EndDate.Date.AddDays(1)
		Dim Filters As String = ctrlRefresh.Filters

		Try
			Dim sSQL As String = GetServiceItemsSelectSql(c.DefaultBusinessObjectGUID, StartDate, EndDate, Filters)

			Using ans = Portal.CreateDBScript()
				' Cache updates are turned off for this read-only select.
				ans.AutomaticCacheUpdate = False
				ans.AddSelect("serviceItems", sSQL)

				' The script runs on a task, and reading Result blocks until it finishes, so the
				' event still completes synchronously. A failure surfaces through Result.
				Dim task = New System.Threading.Tasks.Task(Of Database.ResultSet)(Function() ans.Execute())
				task.Start()

				Dim tServices = task.Result.GetTable("serviceItems")
				ctrlRefresh.Items = ProcessRefreshingData(c, tServices, ctrlRefresh)
			End Using

		Catch ex As Exception
			ctrlRefresh.Items = New ArrayList()
			Throw
		End Try
	End Sub

	Private Sub HandleEvent_RefreshingDataAsync(c As Nortavex.Controls.Calendar.CalendarControl, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataAsync)
		ctrlRefresh.Handled = True

		Dim StartDate As Date = ctrlRefresh.StartDate.Date
		Dim EndDate As Date = ctrlRefresh.EndDate.Date.AddDays(1)
		Dim Filters As String = ctrlRefresh.Filters
		' When IDs are given, the request narrows to those services. With no filter and Ids {4,
		' 8}, Filters becomes " Service_ID IN (4, 8)".
		If ctrlRefresh.Ids IsNot Nothing AndAlso ctrlRefresh.Ids.Length > 0 Then
			'Only one item must be updated
			If Not String.IsNullOrEmpty(Filters) Then Filters &= " AND "
			Filters &= " Service_ID IN (" & String.Join(", ", ctrlRefresh.Ids) & ")"
		End If
		' With no filter and no IDs, no Requests are set, so nothing is queried.
		If String.IsNullOrEmpty(Filters) Then
			'Do not select all, the are TOO many items
		Else
			Try
				Dim sSQL As String = GetServiceItemsSelectSql(c.DefaultBusinessObjectGUID, StartDate, EndDate, Filters)
				Dim dctRequests As New Dictionary(Of String, String)
				dctRequests.Add("serviceItems", sSQL)
				' Only the query is handed over here; its result comes back as the "serviceItems"
				' table in RefreshingDataCompleted.
				ctrlRefresh.Requests = dctRequests
			Catch ex As Exception
				ctrlRefresh.Requests = New Dictionary(Of String, String)
				Throw
			End Try
		End If
	End Sub

	Private Sub HandleEvent_RefreshingDataCompleted(c As Nortavex.Controls.Calendar.CalendarControl, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted)
		ctrlRefresh.Handled = True

		Try
			Dim tUpd = ctrlRefresh.Tables("serviceItems")
			Dim table = m_LoadedData.Services

			' Merges the returned rows into the current snapshot table by Service_ID, then
			' rebuilds every item from the merged table, which also replaces the snapshot.
			BusinessSuite.Recurrences.CalendarView.UpdateTable(tUpd, table, ctrlRefresh.Ids, "Service_ID")
			ctrlRefresh.Items = ProcessRefreshingData(c, table, ctrlRefresh)
		Catch ex As Exception
			ctrlRefresh.Items = New ArrayList()
			Throw
		End Try
	End Sub

	Private Sub HandleEvent_ShowContextMenu(c As Nortavex.Controls.Calendar.CalendarControl, ctrl As Nortavex.Controls.Calendar.CalendarControl.OnShowContextMenu)
		' Only a click on an empty slot or a new, unsaved item is handled here; menus for existing
		' items are left to the control.
		If c.SelectedItem Is Nothing OrElse c.SelectedItem.ID = 0 Then
			ctrl.Handled = True

			Dim minDate As Date = Nothing
			If IsServiceCreationDenied(c, minDate) Then
				' When creation is blocked, the whole menu is replaced by one disabled entry
				' showing the earliest allowed date.
				ctrl.ContextMenu.Clear()

				'Adding custom information text for the minimum calendar date
				Dim parameters As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
				parameters.Item("MinDate") = Format(minDate, "Short Date")
				Dim CaptionTmp As String = GetCaptionByKey("Service_DateStart.MinValue.NA")
				CaptionTmp = ReplaceSQL(CaptionTmp, False, parameters)
				' The "MinDate" menu item is created once and reused, with only its caption
				' refreshed on each call.
				If Menus.KeyExists("MinDate") = False Then
					Menus.Add("MinDate", "", "", "").Enabled = False
				End If
				Menus.Item("MinDate").CurrentCaption = CaptionTmp
				ctrl.ContextMenu.Add(Menus.Item("MinDate"))
				Return
			End If

			Dim MenuLastServices As Tools.MenuItem = Menus.Item("LastServices")
			If MenuLastServices IsNot Nothing Then
				ctrl.ContextMenu.AddSeparator()
				' Appends the recent combinations built by GetLastServices; clicking one is
				' handled in OnMenuItemClickInternal.
				ctrl.ContextMenu.Add(MenuLastServices.GetChildren())
			End If
		End If
	End Sub

	Private Function IsServiceCreationDenied(c As Nortavex.Controls.Calendar.CalendarControl, ByRef minCreationDate As Date) As Boolean
		Dim minDate As Date = StandardService.GetEditableAfterDate(Portal)
		minCreationDate = minDate

		' Creation is denied if either end of the selection falls before the editable-after date.
		' With that date on day 10, a selection from day 9 to day 11 is denied.
		If c.SelectionStartDate < minDate OrElse c.SelectionEndDate < minDate Then
			Return True
		Else
			Return False
		End If
	End Function

#End Region

#Region "Helper"

	Protected Overridable Sub GetLastServices()
		'Load services from actual user
		Dim hope_names As New Hashtable()
		' Reading stops at the twelfth distinct combination among the newest 100 services.
		Dim nResults As Integer = 12

		Dim sSQL As String = "SELECT TOP 100 Service_Project_ID, Service_ProjectTask_ID, Service_Product_ID "
		sSQL &= " FROM terpServices LEFT JOIN terpProjects ON Project_ID=Service_Project_ID "
		sSQL &= " LEFT JOIN terpProjectsTasks ON ProjectTask_ID=Service_ProjectTask_ID "
		sSQL &= " LEFT JOIN terpProducts ON Product_ID=Service_Product_ID "
		sSQL &= " WHERE Service_Personnel_ID = [{CurrentUserID}] "
		sSQL &= " AND ([{SQLTemplate.ProjectsTasks.WhereStatusAllowServices}]) "
		sSQL &= " AND ([{SQLTemplate.Projects.WhereActive}]) "
		sSQL &= " AND ([{SQLTemplate.ProjectsTasks.WhereStatusActive}])"
		sSQL &= " AND (Product_Active<>0)"
		sSQL &= " ORDER BY Service_ID DESC"

		Dim tServices As Tools.Table = GetTable(sSQL)
		For iRow = 0 To tServices.RowCount - 1
			Dim project_id As Long = CLng(tServices.GetValue(iRow, "Service_Project_ID"))
			Dim task_id As Long = CLng(tServices.GetValue(iRow, "Service_ProjectTask_ID"))
			Dim product_id As Long = CLng(tServices.GetValue(iRow, "Service_Product_ID"))

			Dim txt As String = Portal.Cache.GetItemTextMedium(project_id)
			txt &= " -> " & Portal.Cache.GetItemTextMedium(task_id)
			txt &= " -> " & Portal.Cache.GetItemTextMedium(product_id)
			txt &= "¦#¦" & CStr(project_id) & "¦#¦" & CStr(task_id) & "¦#¦" & CStr(product_id)
			' Using the text as a Hashtable key removes repeated combinations; the value itself is
			' unused.
			hope_names.Item(txt) = 0
			If hope_names.Count >= nResults Then Exit For
		Next

		'Sort
		Dim sorted_list_of_items(hope_names.Count - 1) As String
		hope_names.Keys.CopyTo(sorted_list_of_items, 0)
		' The entries are sorted by display text, so the menu is alphabetical and not ordered by
		' recency.
		Array.Sort(sorted_list_of_items)

		'Add menuitems
		If Menus.KeyExists("LastServices") Then Menus.Item("LastServices").Remove()
		Dim menu_last_services As Tools.MenuItem = Menus.Add("LastServices", "LastServices", "service", "")
		For i = 0 To sorted_list_of_items.Length - 1
			' Each key embeds the full text with its IDs for the click handler; the caption is
			' only the part before the first "¦#¦".
			menu_last_services.Add("CopyLastService_" & sorted_list_of_items(i), Split(sorted_list_of_items(i), "¦#¦")(0), "services", "")
		Next
	End Sub

#End Region

	Public Overrides Function GetMenuProvider() As BW2Browser.Controls.IMenuProvider
		Dim calendar As Nortavex.Controls.Calendar.CalendarControl = CType(Me.Host.Control("CalendarServices"), Nortavex.Controls.Calendar.CalendarControl)
		' Returns a new provider wrapping the calendar control on every call.
		Return New Nortavex.Controls.Calendar.CalendarControlMenuProvider(calendar)
	End Function

	''' <summary>
	''' Snapshot of the most recently loaded services table, queried by Service_ID for move locks
	''' and object actions, and by column name for filter matching.
	''' </summary>
	Private Class LoadedData
		Public ReadOnly Property Services As Tools.Table

		Private ColumnNames As HashSet(Of String)

		''' <summary>
		''' Reads the "serviceItems" table; a Nothing result set leaves both the table and the
		''' column set empty.
		''' </summary>
		Public Sub New(rs As Database.ResultSet)
			If rs IsNot Nothing Then
				_Services = rs.GetTable("serviceItems")
				InitColumnNames(Services)
			End If
		End Sub

		Public Sub New(tServices As Tools.Table)
			_Services = tServices

			If tServices IsNot Nothing Then
				InitColumnNames(tServices)
			End If
		End Sub

		''' <summary>
		''' Column names are stored lowercased with the invariant culture.
		''' </summary>
		Private Sub InitColumnNames(tServices As Tools.Table)
			ColumnNames = New HashSet(Of String)

			For i As Integer = 0 To tServices.Columns.Count - 1
				ColumnNames.Add(tServices.Columns.Column(i).Name.ToLower(Globalization.CultureInfo.InvariantCulture))
			Next
		End Sub

		Public Function GetPropertiesForObjectActions(calendarItemId As Long) As IDictionary
			If Me.Services IsNot Nothing Then
				' A negative index means the service is not in the snapshot, and Nothing is
				' returned.
				Dim indexServices As Integer = Me.Services.GetRowIndex(calendarItemId, "Service_ID")
				If indexServices >= 0 Then
					Return Me.Services.GetRowValues(indexServices)
				End If
			End If

			Return Nothing
		End Function

		Public Function ColumnExists(columnName As String) As Boolean
			If ColumnNames IsNot Nothing Then
				Return ColumnNames.Contains(columnName)
			End If

			Return False
		End Function

		''' <summary>
		''' Returns the row's IsMoveLocked value. An empty snapshot or an unknown ID returns True,
		''' which blocks the move.
		''' </summary>
		Public Function StopMove(calendarItemId As Long) As Boolean
			If Me.Services IsNot Nothing Then
				Dim indexServices As Integer = Me.Services.GetRowIndex(calendarItemId, "Service_ID")
				If indexServices >= 0 Then
					Return CBool(Me.Services.GetValue(indexServices, "IsMoveLocked"))
				End If
			End If

			Return True
		End Function

	End Class

End Class

End Namespace
