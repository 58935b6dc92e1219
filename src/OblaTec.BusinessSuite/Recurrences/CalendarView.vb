' Loads appointments, recurring series and their blocked dates for the calendar control, turns the
' rows into calendar items, and answers the control's events. There are two refresh paths. The
' synchronous path runs the three selects itself. The async path only builds the requests; the
' control runs them and returns tables that are merged into the previously loaded ones. Both paths
' end in ProcessRefreshingData, which builds the items and replaces m_LoadedData. Later events
' (move checks, colour picking, object actions, filter matching) read from that snapshot. Filter
' selection changes set m_IgnoreResources, which the next appointment select reads. Per-employee
' colours persist in user settings under "ColorAction:" followed by the employee id.
Imports System.Data.SqlClient
Imports System.Globalization
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.WorkCalendars
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Recurrence
Imports Nortavex.Controls
Imports Nortavex.Controls.Calendar

Namespace Recurrences
Public Class CalendarView
    Inherits OblaTec.BusinessSuite.BusinessSuiteBase
    ''' <summary>
    ''' Starts as an empty snapshot with no tables, so lookups made before the first refresh find
    ''' nothing instead of failing. Each refresh replaces it as a whole.
    ''' </summary>
    Private m_LoadedData As New LoadedData(Nothing)
    ''' <summary>
    ''' Re-entry guard for the OnFilterSelectionChanged branch. That branch adds filters to the
    ''' toolbar itself, and adding a filter can raise the same event again.
    ''' </summary>
    Private m_IgnoreFilterSelectionChange As Boolean = False
    ''' <summary>
    ''' When True, GetAppointmentItemsSelectSql appends the ignore-resources template to the
    ''' appointment query. Every filter selection change sets it back to True. It becomes False only
    ''' while one of the two checked filters is selected in a visible toolbar.
    ''' </summary>
    Private m_IgnoreResources As Boolean = True

#Region " InviationModeData "
    Private m_InviationModeData As CalendarInvitationModeData

    ''' <summary>
    ''' Invitation data set by the caller. OnLayoutComplete reads it once to preselect participant
    ''' filters, hide the listed appointments and jump to the start date. It must therefore be
    ''' assigned before layout completes.
    ''' </summary>
    Public Property InviationModeData As CalendarInvitationModeData
        Get
            Return Me.m_InviationModeData
        End Get
        Set(value As CalendarInvitationModeData)
            Me.m_InviationModeData = value
        End Set
    End Property
#End Region

#Region " OnCreate "
    ''' <summary>
    ''' Registers a menu whose only child is a colour picker with key "ColorAction". Its children
    ''' are copied into each item's context menu. Clicks on the picker arrive in
    ''' OnMenuItemClickInternal under that key.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Menus.Add("ColorPickerPlaceHolder", "", _
                  "", "") _
                  .AddColorPicker("ColorAction", "ChooseColor", 85) _
                  .AutoSize = True
    End Sub
#End Region

#Region " OnLayout, OnLayoutComplete "
    ''' <summary>
    ''' Configures the calendar control that every other member looks up as "Calendar1". A failure
    ''' is logged and not rethrown, so the rest of the layout still runs.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Try

            Dim ctrlCalendar As Nortavex.Controls.Calendar.CalendarControl = _
                DirectCast(Host.Control("Calendar1"), Nortavex.Controls.Calendar.CalendarControl)

            ctrlCalendar.DefaultBusinessObjectGUID = "27936e64-be4f-4431-b379-c5ccf4b0129a"
            ' Makes appointment recurrences one of the business objects for which the calendar
            ' raises events, so the recurrence items built below take part in the event handling.
            ctrlCalendar.AddEventsEnabledBoid(Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id)
            ctrlCalendar.VisibleAreaStartTime = 7

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub


    ''' <summary>
    ''' Returns early unless invitation data with participants exists, so slave appointment IDs
    ''' alone never change the filters. Otherwise it clears the toolbar selection and adds one
    ''' temporary person filter per participant. When slave appointments exist it also adds a hidden
    ''' system filter that excludes them. Finally it selects the region at the invitation start
    ''' date.
    ''' </summary>
    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        If Me.m_InviationModeData Is Nothing OrElse Not Me.m_InviationModeData.HasParticipants Then
            Return
        End If

        Dim ctrlFilterToolbar As BW2Browser.Controls.FilterToolbar = DirectCast(Host.Control("Calendar1"), Nortavex.Controls.Calendar.CalendarControl).FilterToolBar
        ctrlFilterToolbar.ClearSelection()
        ' Set before any filter is added, so that each filter selected below already carries this
        ' flag.
        ctrlFilterToolbar.SuppressSaveFilterUserSetting = True

        For Each lngParticipatingUserID As Long In Me.m_InviationModeData.ParticipatingUserIDs
            Dim oFilter As New BW2Browser.BusinessObjects.SimpleSQLFilter()

            oFilter.BrowseGuid = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"
            oFilter.CaptionKey = "personnels"
            oFilter.Datatype = BW2Browser.BusinessObjects.FilterDatatype.Number
            ' The participant id travels in ExtKey as text. The restriction itself holds only
            ' placeholders, for example ExtKey "42" for participant 42.
            oFilter.ExtKey = lngParticipatingUserID.ToString()
            oFilter.FilterBOID = Portal.GetItemIDbyGUID("e8402f4b-5e39-41cc-b8a0-2884ba79238e")
            ' Every participant filter gets the same ORKey value.
            oFilter.ORKey = "CalendarAssignemnts"

            oFilter.FilterType = BW2Browser.BusinessObjects.FilterType.Custom
            oFilter.VisibleInToolbar = True
            ' Restricts items to those whose AssignedTo personnel id is among the filter's item
            ' ids. The bracketed parts are placeholders and stay in the string as written.
            oFilter.SQLRestriction = "([{IDColumnPrefix}]_AssignedTo_Personnel_ID IN ([{Item_ID}]))"
            oFilter.TemporaryFilterWithoutHistory = True

            ctrlFilterToolbar.AddFilterToSelection(oFilter)
        Next

        If Me.m_InviationModeData.SlaveAppointmentIDs.Count > 0 Then
            Dim oFilter As New BW2Browser.BusinessObjects.SimpleSQLFilter()

            oFilter.CaptionKey = "hideinvitations"
            oFilter.FilterType = BW2Browser.BusinessObjects.FilterType.System
            oFilter.VisibleInToolbar = False
            oFilter.WithSeperator = False
            ' Builds the exclusion list by hand. The first id opens the list, the loop adds each
            ' further id with a leading comma, and the closing brackets come last. For ids 12, 15,
            ' 20 the result is "([{IDColumnPrefix}]_ID NOT IN (12,15,20))". The Count > 0 check
            ' above guarantees index 0 exists.
            oFilter.SQLRestriction = "([{IDColumnPrefix}]_ID NOT IN (" & Me.m_InviationModeData.SlaveAppointmentIDs(0)

            For lngIndex As Integer = 1 To Me.m_InviationModeData.SlaveAppointmentIDs.Count - 1
                oFilter.SQLRestriction &= "," & Me.m_InviationModeData.SlaveAppointmentIDs(lngIndex)
            Next

            oFilter.SQLRestriction &= "))"
            oFilter.TemporaryFilterWithoutHistory = True

            ctrlFilterToolbar.AddFilterToSelection(oFilter)
        End If

        ' Runs after all filters are in place, so the region is selected on the filtered calendar.
        DirectCast(Host.Control("Calendar1"), Nortavex.Controls.Calendar.CalendarControl).SelectRegion(Me.m_InviationModeData.StartDate)
    End Sub
#End Region

#Region " OnControlEvent "
    ''' <summary>
    ''' Handles events only from the control named "Calendar1" and dispatches on the runtime type of
    ''' the event argument. The three refresh events go to dedicated handlers; the rest are answered
    ''' inline. Setting Handled marks an event as answered here.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Select Case sender.Name
            Case "Calendar1"
                If TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.RefreshingData Then
                    Me.HandleEvent_RefreshingData(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), _
                                                  DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.RefreshingData))


                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.RefreshingDataAsync Then
                    Me.HandleEvent_RefreshingDataAsync(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), _
                                                  DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.RefreshingDataAsync))

                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted Then
                    Me.HandleEvent_RefreshingDataCompleted(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), _
                                                  DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted))
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.GetObjectActions Then
                    Me.HandleEvent_GetObjectActions(DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl), _
                                                  DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.GetObjectActions))
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.BusinessItemCreated Then
                    ' Copies the start, end and all-day flag the user chose in the calendar onto
                    ' the new business item's Activity_ properties, then hands the item back
                    ' through BItem.
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.BusinessItemCreated)

                        .Handled = True

                        Dim oItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = .BItem
                        oItem.Properties("Activity_DateStart").Value = .StartDate
                        oItem.Properties("Activity_DateEnd").Value = .EndDate
                        oItem.Properties("Activity_IsAllDay").Value = .IsAllDay

                        .BItem = oItem
                    End With

                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.BusinessItemUpdated Then
                    ' Same copy as for a created item, applied when an existing item is changed in
                    ' the calendar.
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.BusinessItemUpdated)

                        .Handled = True

                        Dim oItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = .BItem
                        oItem.Properties("Activity_DateStart").Value = .StartDate
                        oItem.Properties("Activity_DateEnd").Value = .EndDate
                        oItem.Properties("Activity_IsAllDay").Value = .IsAllDay

                        .BItem = oItem
                    End With

                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.BusinessItemDeleted Then

                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnMoveCalendarItem Then
                    ' Move and resize default to allowed. For a non-zero item id, both follow
                    ' LoadedData.StopMove. StopMove returns True for an id found in neither loaded
                    ' table, so such an item can be neither moved nor resized.
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnMoveCalendarItem)

                        .Handled = True
                        .IsAllowMove = True
                        .IsAllowResize = True

                        Dim lngItemId As Long = .ItemID
                        ' A Long used as a condition is True when non-zero, so item id 0 keeps the
                        ' defaults set above.
                        If lngItemId Then
                            Dim blnIsAllowMove As Boolean = Not Me.m_LoadedData.StopMove(lngItemId)
                            .IsAllowMove = blnIsAllowMove
                            .IsAllowResize = blnIsAllowMove

                        End If

                    End With
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnShowContextMenu Then
                    ' Adds the colour picker to the context menu only when an item is selected.
                    ' Without a selection the menu is left unchanged, apart from the event being
                    ' marked handled.
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnShowContextMenu)
                        .Handled = True

                        Dim c As Nortavex.Controls.Calendar.CalendarControl = DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl)
                        If Not .HasSelectedItem Then
                            Exit Sub
                        End If


                        .ContextMenu.AddSeparator()
                        ' Adds the children of the placeholder menu registered in OnCreate, not
                        ' the placeholder itself. This puts the "ColorAction" picker directly into
                        ' the context menu.
                        .ContextMenu.Add(Me.Menus("ColorPickerPlaceHolder").GetChildren)

                    End With
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnFilterIDColumn Then
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterIDColumn)
                        .Handled = True
                        .FilterIDColumn = "Activity_ID"
                    End With
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnFilterKeys Then
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterKeys)
                        .Handled = True
                        ' Two filter keys in one string, separated by a semicolon.
                        .FilterKeys = "Calendar:MemberBOIDs;Calendar:GeneralFilters"
                    End With
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnFilterMatching Then
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterMatching)
                        .Handled = True
                        ' An empty key and "activity_id" never match. Any other key matches only
                        ' if a loaded table has that column. The stored names are lower-cased and
                        ' the lookup is case-sensitive, so "activity_subject" can match while
                        ' "Activity_Subject" cannot.
                        If .Key = "" OrElse .Key = "activity_id" Then
                            .IsFilterMatching = False
                        ElseIf Me.m_LoadedData.ColumnExists(.Key) Then
                            .IsFilterMatching = True
                        Else
                            .IsFilterMatching = False
                        End If
                    End With

                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnBeforeFilterSelectionChange Then
                    With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnBeforeFilterSelectionChange)
                        Dim strFilterGuid As String = Portal.GetItemGUIDbyID(.Filter.FilterID)

                        ' This GUID names the same filter that the selection-changed branch below
                        ' adds as the default when a visible toolbar has no filter SQL.
                        If strFilterGuid = "37b444eb-b03f-4f7b-a018-13d37ba06d60" Then
                            Dim ctrlCalendarControl As Nortavex.Controls.Calendar.CalendarControl = DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl)
                            ' Selecting that filter while at most one filter is selected is
                            ' cancelled and marked handled. It is therefore not treated as a
                            ' filter change.
                            If .Filter.Selected AndAlso ctrlCalendarControl.FilterToolBar.SelectedFilters.Count <= 1 Then
                                ' do not consider this as filter change
                                .Handled = True
                                .Cancel = True
                            End If
                        End If

                    End With
                ElseIf TypeOf (e) Is Nortavex.Controls.Calendar.CalendarControl.OnFilterSelectionChanged Then
                    ' Set in the Try block below while this handler adds filters. A nested
                    ' selection-changed event raised by those additions returns here immediately.
                    If m_IgnoreFilterSelectionChange Then
                        Exit Sub
                    End If

                    Try
                        m_IgnoreFilterSelectionChange = True
                        ' Reset on every change, so resources are ignored unless the check below
                        ' finds one of the two filters selected.
                        m_IgnoreResources = True
                        With DirectCast(e, Nortavex.Controls.Calendar.CalendarControl.OnFilterSelectionChanged)
                            Dim ctrlCalendarControl As Nortavex.Controls.Calendar.CalendarControl = DirectCast(sender, Nortavex.Controls.Calendar.CalendarControl)
                            Dim oFilter As BW2Browser.BusinessObjects.SimpleSQLFilter
                            Dim oPeriodFilter As BW2Browser.BusinessObjects.SimpleSQLFilter
                            ' An empty filter SQL is replaced by a default filter. A visible
                            ' toolbar gets the filter checked in the before-change branch. A
                            ' hidden toolbar gets a different filter, added in compact mode
                            ' without a second argument.
                            If ctrlCalendarControl.FilterToolBar.SelectedFiltersSQL() = "" Then
                                If ctrlCalendarControl.FilterToolBar.Visible Then
                                    oPeriodFilter = ctrlCalendarControl.FilterToolBar.GetFilterFromDB(Portal.GetItemIDbyGUID("37b444eb-b03f-4f7b-a018-13d37ba06d60"))
                                    ctrlCalendarControl.FilterToolBar.AddFilterToSelection(oPeriodFilter)
                                Else
                                    oFilter = ctrlCalendarControl.FilterToolBar.GetFilterFromDB(Portal.GetItemIDbyGUID("678eae6f-8b44-49e0-bf0f-cafc15ec216f"))
                                    ctrlCalendarControl.FilterToolBar.AddCompactModeFilterToSelection(oFilter, Nothing)

                                End If

                            Else
                                If ctrlCalendarControl.FilterToolBar.Visible Then
                                    ' Only in a visible toolbar with filter SQL. If either of
                                    ' these two filters is selected, the resource template is left
                                    ' out of the next appointment select.
                                    Dim filtersIdsToCheck() As String = {"c56cda44-f1f4-4968-af36-fcbc3ece3fe3",
                                                                         "7944ee35-9780-4832-b824-b9db5c337d84"}

                                    For Each filterGuidToCheck As String In filtersIdsToCheck
                                        If Not (ctrlCalendarControl.FilterToolBar.GetSelectedFilterByID(Portal.GetItemIDbyGUID(filterGuidToCheck)) Is Nothing) Then

                                            m_IgnoreResources = False
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End With
                    Finally
                        ' Runs even when adding a filter throws, so the guard never stays set and
                        ' later selection changes are still processed.
                        m_IgnoreFilterSelectionChange = False
                    End Try
                End If

        End Select

    End Sub
#End Region

#Region " OnMenuItemClick "
    ''' <summary>
    ''' Reacts only to a left click on the "ColorAction" picker. It saves or removes the colour for
    ''' the employee assigned to the selected item. It then recolours every displayed item assigned
    ''' to that employee, including every occurrence of a series, because all occurrences share the
    ''' series id.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClickInternal(sender As BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)

        If Button = Windows.Forms.MouseButtons.Left Then
            Select Case sender.Key
                Case "ColorAction"

                    Dim cC As Nortavex.Controls.Calendar.CalendarControl = DirectCast(Host.Control("Calendar1"), Nortavex.Controls.Calendar.CalendarControl)
                    ' Looks the employee up in the last loaded snapshot. An id missing from both
                    ' tables yields 0, so the colour is stored under "ColorAction:0".
                    Dim lngContactID As Long = m_LoadedData.GetAssignedToEmployeeId(cC.SelectedItem.ID)
                    Dim cPMI As BW2Browser.Tools.ColorPickerMenuItem = sender
                    ' An empty colour deletes the setting, so GetColorActionColor returns an empty
                    ' colour on the next load. Any other colour is stored as its ARGB integer.
                    If cPMI.SelectedColor.IsEmpty Then
                        UserSettings.RemoveValue("ColorAction:" & lngContactID)
                    Else
                        UserSettings.SetValue("ColorAction:" & lngContactID, cPMI.SelectedColor.ToArgb)
                    End If

                    Dim calendarItems As HashSet(Of Long) = m_LoadedData.GetCalendarItemsAssignedTo(lngContactID)

                    For Each oItem As Nortavex.Controls.Calendar.CalendarControl.Item In cC.Items
                        If calendarItems.Contains(oItem.ID) Then
                            oItem.Style.BackGroundColor = cPMI.SelectedColor

                            ' Black backgrounds get white text; every other colour, including
                            ' empty, gets black text. This matches the rule used when items are
                            ' built.
                            If oItem.Style.BackGroundColor = Color.Black Then
                                oItem.Style.TextColor = Color.White
                            Else
                                oItem.Style.TextColor = Color.Black
                            End If
                        End If
                    Next
                    ' Assigns the item list back to the control's Items property after the styles
                    ' were changed in place on the existing item objects.
                    cC.Items = cC.Items
            End Select
        End If
    End Sub

#End Region

#Region " EventHandles "
    ''' <summary>
    ''' Marks the event handled even for item id 0, which gets no action items at all. For other
    ''' ids, the properties come from the loaded snapshot. When no properties are found, actions are
    ''' suppressed instead of being shown empty.
    ''' </summary>
    Private Sub HandleEvent_GetObjectActions(c As Nortavex.Controls.Calendar.CalendarControl, ctrlGetObjectActions As Nortavex.Controls.Calendar.CalendarControl.GetObjectActions)
        ctrlGetObjectActions.Handled = True
        If ctrlGetObjectActions.ItemId = 0 Then
            Return
        End If

        Dim properties As IDictionary = Me.m_LoadedData.GetPropertiesForObjectActions(ctrlGetObjectActions.ItemId)
        If properties IsNot Nothing Then
            ctrlGetObjectActions.Items = properties
        Else
            ctrlGetObjectActions.SuppessActions = True
        End If
    End Sub

    ''' <summary>
    ''' Synchronous refresh. It drops the current snapshot, builds the three selects from the
    ''' control's filter and range, runs them in one script and turns the tables into items. An
    ''' empty filter returns before any query, leaving no items set by this handler and an empty
    ''' snapshot.
    ''' </summary>
    Private Sub HandleEvent_RefreshingData(c As Nortavex.Controls.Calendar.CalendarControl, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingData)
        ctrlRefresh.Handled = True
        ' Reset first, so an early return or a failure never leaves data from the previous range
        ' behind.
        Me.m_LoadedData = New LoadedData(Nothing)

        ' Check the range
        Dim lSDate As DateTime = ctrlRefresh.StartDate.Date
        Dim lEDate As DateTime = ctrlRefresh.EndDate.Date
        ' Makes the end exclusive and covers the whole last day. A range from 3 Mar to 9 Mar gives
        ' lEDate 10 Mar 00:00, and the appointment select keeps items starting before that.
        lEDate = lEDate.AddDays(1)

        Dim lFilter As String = ctrlRefresh.Filters

        If String.IsNullOrEmpty(lFilter) Then
            Return
        End If

        Try
            Dim appoitmentSqlSelect As String = Me.GetAppointmentItemsSelectSql(c.DefaultBusinessObjectGUID, lSDate, lEDate, lFilter)
            Dim recurrencesSelectSql As String = Me.GetRecurrenceItemsSelectSql(lSDate, lEDate, Me.GetRecurrenceRestriction(lFilter))
            ' Called without a recurrence condition. The block-date query therefore refers to the
            ' select named "recurrences" and its Recurrence_ID column, which is the same name
            ' added to the script below.
            Dim blockDatesSelectSql As String = Me.GetRecurrenceBlockDatesSelectSql(lSDate, lEDate)

            Dim rs As ResultSet = Nothing
            Using dbScript = Portal.CreateDBScript()
                dbScript.AutomaticCacheUpdate = False
                dbScript.AddSelect("appointmentItems", appoitmentSqlSelect)
                dbScript.AddSelect("recurrences", recurrencesSelectSql)
                dbScript.AddSelect("recurrenceBlockDates", blockDatesSelectSql)

                ' Execute runs on a task, but reading Result blocks this thread until it finishes,
                ' so the handler stays synchronous. Result is read inside the Using block, so the
                ' script is not disposed while it executes. A failure surfaces as an
                ' AggregateException.
                Dim executionContainer = New Task(Of ResultSet)(Function() dbScript.Execute())
                executionContainer.Start()

                rs = executionContainer.Result
            End Using

            Dim tbAppointments As Table = rs.GetTable("appointmentItems")
            Dim tbRecurrences As Table = rs.GetTable("recurrences")
            Dim tbBlockDates As Table = rs.GetTable("recurrenceBlockDates")

            ' ProcessRefreshingData also replaces m_LoadedData with these tables.
            ctrlRefresh.Items = ProcessRefreshingData(c, tbAppointments, tbRecurrences, tbBlockDates, ctrlRefresh)

        Catch ex As Exception
            ' The control gets an empty item list before the exception propagates.
            ctrlRefresh.Items = New ArrayList
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Merges a partial reload into an existing table. It collects the distinct ids from the source
    ''' rows plus the requested ids, deletes every target row with one of those ids, then appends
    ''' each source row. Example: target ids 1, 2, 3, requested ids {2, 4}, source holds id 4. Rows
    ''' 2 and 4 are deleted and 4 is appended, giving 1, 3, 4. A requested id that the source no
    ''' longer returns is removed.
    ''' </summary>
    Public Shared Sub UpdateTable(sourceTable As Table, targetTable As Table, ByVal requestedIds As Long(), ByVal columnName As String)
        If targetTable Is Nothing Then
            targetTable = sourceTable

        Else
            ' Ids are added only once. Each Contains check scans the whole list.
            Dim exceptionIds As New List(Of Long)

            If sourceTable IsNot Nothing Then
                For iRow As Integer = 0 To sourceTable.RowCount - 1
                    Dim lID As Long = CLng(sourceTable.GetValue(iRow, columnName))
                    If Not exceptionIds.Contains(lID) Then
                        exceptionIds.Add(lID)
                    End If
                Next
            End If

            For i As Integer = 0 To requestedIds.Length - 1
                If Not exceptionIds.Contains(requestedIds(i)) Then
                    exceptionIds.Add(requestedIds(i))
                End If
            Next

            For Each id As Long In exceptionIds
                targetTable.DeleteByValue(id, columnName)
            Next

            ' Each source row becomes a new last row. Values are copied by the target's column
            ' names, so the source is read for every target column.
            If sourceTable IsNot Nothing Then
                For iRow As Integer = 0 To sourceTable.RowCount - 1
                    targetTable.Rows.Add(1)
                    For iCol As Integer = 0 To targetTable.Columns.Count - 1
                        Dim sColumnName As String = targetTable.Columns.Column(iCol).Name
                        targetTable.SetValue(targetTable.RowCount - 1, sColumnName, sourceTable.GetValue(iRow, sColumnName))
                    Next
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Async refresh. It only builds the three select statements and hands them to the control by
    ''' name. The control runs them and raises RefreshingDataCompleted with the resulting tables.
    ''' The snapshot is not reset here, because the completion merges into it.
    ''' </summary>
    Private Sub HandleEvent_RefreshingDataAsync(c As Nortavex.Controls.Calendar.CalendarControl, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataAsync)
        ctrlRefresh.Handled = True

        ' Check the range
        Dim lSDate As DateTime = ctrlRefresh.StartDate.Date
        Dim lEDate As DateTime = ctrlRefresh.EndDate.Date
        lEDate = lEDate.AddDays(1)

        Dim lFilter As String = ctrlRefresh.Filters

        If ctrlRefresh.Ids IsNot Nothing AndAlso ctrlRefresh.Ids.Length > 0 Then
            If Not String.IsNullOrEmpty(lFilter) Then
                lFilter &= " AND "
            End If
            ' Restricts the reload to the given items. Filters "X" with ids {5, 9} becomes "X AND
            ' Activity_ID IN (5, 9)". GetRecurrenceRestriction later rewrites this to
            ' Recurrence_ID IN (5, 9) for the series select.
            lFilter &= " Activity_ID IN (" & String.Join(", ", ctrlRefresh.Ids) & ")"
        End If

        If String.IsNullOrEmpty(lFilter) Then
            Return
        End If

        Try

            Dim appoitmentSqlSelect As String = Me.GetAppointmentItemsSelectSql(c.DefaultBusinessObjectGUID, lSDate, lEDate, lFilter)
            Dim recurrencesSelectSql As String = Me.GetRecurrenceItemsSelectSql(lSDate, lEDate, Me.GetRecurrenceRestriction(lFilter))
            ' Uses the control's filters without the id list, so blocked dates are loaded for
            ' every series that matches the filter, not only the requested ones.
            Dim blockDatesSelectSql As String = Me.GetRecurrenceBlockDatesSelectSql(lSDate, lEDate, Me.GetRecurrenceRestriction(ctrlRefresh.Filters))

            Dim requests As New Dictionary(Of String, String)
            requests.Add("appointmentItems", appoitmentSqlSelect)
            requests.Add("recurrences", recurrencesSelectSql)
            requests.Add("recurrenceBlockDates", blockDatesSelectSql)

            ' The dictionary keys must match the table names read in
            ' HandleEvent_RefreshingDataCompleted.
            ctrlRefresh.Requests = requests
        Catch ex As Exception
            ctrlRefresh.Requests = New Dictionary(Of String, String)
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Reads back the tables by the request names used in the async handler. It merges appointments
    ''' and series into the current snapshot's tables in place, keyed by Activity_ID and
    ''' Recurrence_ID. It then builds items from the merged tables. Block dates come only from the
    ''' new table.
    ''' </summary>
    Private Sub HandleEvent_RefreshingDataCompleted(c As Nortavex.Controls.Calendar.CalendarControl, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted)
        ctrlRefresh.Handled = True

        Try
            Dim tbAppointments As Table = ctrlRefresh.Tables("appointmentItems")
            Dim tbRecurrences As Table = ctrlRefresh.Tables("recurrences")
            Dim tbBlockDates As Table = ctrlRefresh.Tables("recurrenceBlockDates")

            Dim targetTbAppointments As Table = Me.m_LoadedData.Appointments
            Dim targetTbRecurrences As Table = Me.m_LoadedData.Recurrences

            UpdateTable(tbAppointments, targetTbAppointments, ctrlRefresh.Ids, "Activity_ID")
            UpdateTable(tbRecurrences, targetTbRecurrences, ctrlRefresh.Ids, "Recurrence_ID")

            ctrlRefresh.Items = ProcessRefreshingData(c, targetTbAppointments, targetTbRecurrences, tbBlockDates, ctrlRefresh)
        Catch ex As Exception
            ctrlRefresh.Items = New ArrayList
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds all items for a refresh. It widens the window with time-zone conversion, expands
    ''' series into occurrences, adds appointments and replaces m_LoadedData with the given tables.
    ''' Outside month view it also adds working times and holidays. Any failure inside returns an
    ''' empty list without rethrowing. Callers therefore see an empty calendar rather than an
    ''' exception, and m_LoadedData may keep its earlier value.
    ''' </summary>
    Private Function ProcessRefreshingData(c As Nortavex.Controls.Calendar.CalendarControl, tbAppointments As Table, tbRecurrences As Table, tbBlockDates As Table, ctrlRefresh As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataBase) As ArrayList
        Dim calendarItems As New ArrayList
        ' Check the range
        Dim isMonthView As Boolean = ctrlRefresh.IsMonthView
        Dim lSDate As DateTime = ctrlRefresh.StartDate.Date
        Dim lEDate As DateTime = ctrlRefresh.EndDate.Date
        lEDate = lEDate.AddDays(1)

        ' Convert visible timerange to the server time (corresponding to selected timezone)
        Dim recurrenceSDate As DateTime = Portal.TimeZoneConversion.ToServerTime("Recurrence_DateStart", lSDate)
        ' The window is only ever widened, never narrowed. If 3 Mar 00:00 converts to 2 Mar 23:00,
        ' the series are expanded from 2 Mar 23:00. If the converted end is later than 10 Mar
        ' 00:00, that later end is used.
        If recurrenceSDate < lSDate Then
            lSDate = recurrenceSDate
        End If
        Dim recurrenceEDate As DateTime = Portal.TimeZoneConversion.ToServerTime("Recurrence_DateEnd", lEDate)
        If recurrenceEDate > lEDate Then
            lEDate = recurrenceEDate
        End If

        Try
            ' recurrences
            Me.GetRecurrenceItems(tbRecurrences, tbBlockDates, calendarItems, lSDate, lEDate)
            Me.GetAppointmentItems(tbAppointments, calendarItems)

            m_LoadedData = New LoadedData(tbAppointments, tbRecurrences)

            If Not isMonthView Then
                Try
                    ' Working-time shading covers the control's visible area, with one day added
                    ' to its end date. A failure here is logged only, so the items are still
                    ' returned.
                    WorkCalendars.CalendarControlHelper.AddWorkingTimesAndHolidays(Me.Portal, c, ctrlRefresh.VisibleAreaStartDate.Date, ctrlRefresh.VisibleAreaEndDate.Date.AddDays(1), Color.White)
                Catch ex As Exception
                    Portal.Trace.Log(ex, "Failed to fill out work time", Me)
                End Try
            End If
        Catch ex As Exception
            calendarItems.Clear()
            Return calendarItems
        End Try

        Return calendarItems
    End Function

#End Region

#Region " Select Statements "
    ''' <summary>
    ''' The date parts are compared by overlap: an item is kept when it starts before eDate and ends
    ''' at or after sDate. For the range [3 Mar, 10 Mar), an appointment from 2 Mar 10:00 to 3 Mar
    ''' 09:00 is kept. Items shown as none are excluded. Private items are kept only when the
    ''' current user is assigned to or from them. Declined invitations are excluded, while a null
    ''' status is kept.
    ''' </summary>
    Private Function GetAppointmentItemsSelectSql(defaultBusinessObjectGuid As String, sDate As DateTime, eDate As DateTime, sFilter As String) As String

        Dim lSQL As String = "[{SQLTemplate.Activities.SelectCalendar}]"

        lSQL &= String.Format(" WHERE Activity_ShowTimeAs_Dimension_ID <> {0}" & vbCrLf &
"AND (Activity_ShowTimeAs_Dimension_ID <> {1} OR (Activity_AssignedTo_Personnel_ID = {2} OR Activity_AssignedFrom_Personnel_ID = {3}))" & vbCrLf &
"AND Activity_DateStart < {4}" & vbCrLf &
"AND Activity_DateEnd >= {5}" & vbCrLf &
"AND Activity_BOID IN ([{{GetBusinessObjectMemberIDs({6})}}])" & vbCrLf &
"AND (CalendarActivity_InvitationStatus_Dimension_ID IS NULL OR CalendarActivity_InvitationStatus_Dimension_ID <> {7})",
            Nortavex.Business.Constants.Activities.Dimensions.AppointmentShowAsNone.Id,
            Nortavex.Business.Constants.Activities.Dimensions.AppointmentShowAsPrivate.Id,
            Portal.User.ID,
            Portal.User.ID,
            BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(eDate, DateFormat.GeneralDate),
            BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(sDate, DateFormat.GeneralDate),
            defaultBusinessObjectGuid,
            Nortavex.Business.Constants.Activities.Dimensions.AppointmentInvitationStatusDeclined.Id)

        ' The caller's filter is joined with AND after the fixed conditions, before the resource
        ' template is added.
        If sFilter <> "" Then
            lSQL &= " AND " & sFilter
        End If

        If Me.m_IgnoreResources Then
            lSQL &= " AND [{SQLTemplate.Activities.WhereCalendarIgnoreResources}]"
        End If

        ' Runs after every fragment, including the filter and the resource template, has been
        ' appended, so all of their placeholders are in the string passed to ReplaceSQL.
        lSQL = ReplaceSQL(lSQL, True, Nothing, False)
        Return lSQL
    End Function

    ''' <summary>
    ''' Turns each appointment row into one calendar item. The item gets its ids and times,
    ''' preparation and post-processing texts, text lines, background from the assigned employee's
    ''' saved colour, a border colour and an icon list. Icons are appended as names, each followed
    ''' by ";". A null table adds nothing.
    ''' </summary>
    Private Sub GetAppointmentItems(tTable As Table, calendarItems As ArrayList)
        Try
            If tTable Is Nothing Then
                Exit Sub
            End If

            For rowIndex As Integer = 0 To tTable.RowCount - 1

                Dim itm As New Nortavex.Controls.Calendar.CalendarControl.Item()

                itm.GUID = Portal.GetItemGUIDbyID(CLng(tTable.GetValue(rowIndex, "Activity_BOID")))
                itm.ItemBOID = CLng(tTable.GetValue(rowIndex, "Activity_BOID"))
                itm.ID = CLng(tTable.GetValue(rowIndex, "Activity_ID"))

                itm.StartDateTime = CDate(tTable.GetValue(rowIndex, "Activity_DateStart"))
                itm.EndDateTime = CDate(tTable.GetValue(rowIndex, "Activity_DateEnd"))
                itm.IsAllDay = CBool(tTable.GetValue(rowIndex, "Activity_IsAllDay"))

                itm.Preparation = CInt(tTable.GetValue(rowIndex, "Activity_PreProcessingMinutes"))
                itm.PreparationText = Application.Portal.Cache.GetItemTextMedium(CLng(tTable.GetValue(rowIndex, "Activity_PreProcessingType_Dimension_ID")))

                itm.Postprocessing = CInt(tTable.GetValue(rowIndex, "Activity_PostProcessingMinutes"))
                itm.PostprocessingText = Application.Portal.Cache.GetItemTextMedium(CLng(tTable.GetValue(rowIndex, "Activity_PostProcessingType_Dimension_ID")))


                ' NOTE: order sequence of the icons is not important, the seperator HAS TO BE ;

                InitTextForItem(tTable, rowIndex, False, itm)

                ' Style 
                itm.Style = New Nortavex.Controls.Calendar.CalendarControl.StyleInfo()
                itm.Style.Icons = ""

                ' Background Color taken from user information

                Dim lngEmployeeID As Long = CLng(tTable.GetValue(rowIndex, "Activity_AssignedTo_Personnel_ID"))
                ' Without a saved colour this yields an empty colour, which the check below treats
                ' as non-black.
                itm.Style.BackGroundColor = GetColorActionColor(lngEmployeeID)

                If itm.Style.BackGroundColor = Color.Black Then
                    itm.Style.TextColor = Color.White
                Else
                    itm.Style.TextColor = Color.Black
                End If

                ' Mail
                If tTable.GetValueAsInt64(rowIndex, "CalendarActivity_InvitationStatus_Dimension_ID") = Nortavex.Business.Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id Then
                    itm.Style.Icons &= "mail;"
                End If

                ' Only the first GUID adds an icon; the other listed GUID and every other value
                ' add none.
                Select Case Application.Portal.GetItemGUIDbyID(CLng(tTable.GetValue(rowIndex, "Activity_BOID")))
                    Case "f41d7a2c-6e22-42b8-b7c7-5399a6ed3868"
                        itm.Style.Icons &= "Vacation;"
                    Case "7dd6f515-f455-4549-8a74-b4e4f8576d69"
                    Case Else
                End Select

                ' indicate that the current user created this item as a participant instead of an activity identifier
                If CBool(tTable.GetValue(rowIndex, "Activity_CreatedAsParticipant")) Then
                    itm.Style.Icons &= "Participant;"
                End If

                ' Appointement private ?
                If Application.Portal.GetItemGUIDbyID(CLng(tTable.GetValue(rowIndex, "Activity_Private_Dimension_ID"))) = "0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35" Then
                    itm.Style.Icons &= "private;"
                End If

                ' Appointement reminder ?
                Dim lRem As Date = CDate(tTable.GetValue(rowIndex, "Activity_DateReminder"))
                ' A reminder date on 1 January of any year counts as no reminder. A date such as 5
                ' March adds the icon.
                If lRem.DayOfYear > 1 Then
                    itm.Style.Icons &= "reminder;"
                End If

                ' Has attachments ?
                If CInt(tTable.GetValue(rowIndex, "Activity_AttachmentCount")) <> 0 Then
                    itm.Style.Icons &= "attachment;"
                End If

                ' Flag check
                Dim lFlagItemID As Long = CLng(tTable.GetValue(rowIndex, "Activity_Flag_Dimension_ID"))
                If lFlagItemID <> 0 Then
                    Dim sFlag As String = Portal.Cache.GetItemText(lFlagItemID, "[{Dimension_Picturename}]")
                    If Not String.IsNullOrEmpty(sFlag) Then
                        itm.Style.Icons &= sFlag & ";"
                    End If
                End If

                ' Priority check
                Dim lngPriorityId As Long = CLng(tTable.GetValue(rowIndex, "Activity_Priority_Dimension_ID"))
                ' Adds the priority's picture name unless the priority id is 0 or equals the id of
                ' this one GUID.
                If lngPriorityId <> 0 AndAlso _
                   lngPriorityId <> Portal.GetItemIDbyGUID("0bc599b5-1c28-4ede-a7ff-ec65482017b0") Then
                    itm.Style.Icons &= Portal.Cache.GetItemText(lngPriorityId, "[{Dimension_Picturename}]") & ";"
                End If

                If CInt(tTable.GetValue(rowIndex, "HasResource")) Then
                    itm.Style.Icons &= "Resource;"
                End If

                ' Framecolor aus ShowTimeAs heranziehen
                Dim lShowTimeArgbColor As Integer = CInt(tTable.GetValue(rowIndex, "ShowTimeArgbColor"))
                ' A stored ARGB value of 0 means the border falls back to blue.
                If lShowTimeArgbColor <> 0 Then
                    itm.Style.BorderFillColor = Color.FromArgb(lShowTimeArgbColor)
                Else
                    itm.Style.BorderFillColor = Color.Blue
                End If

                ' Both branches set black text, so this decides the final text colour for every
                ' appointment. A completed status also adds "flag-complete;".
                Dim lStatus As String = Application.Portal.GetItemGUIDbyID(CLng(tTable.GetValue(rowIndex, "Activity_Status_Dimension_ID")))
                If lStatus = "4568db74-fcac-4b75-8192-aef727cc7367" Then
                    itm.Style.TextColor = Color.Black
                    itm.Style.Icons &= "flag-complete;"

                Else
                    itm.Style.TextColor = Color.Black
                End If

                calendarItems.Add(itm)
            Next

        Catch ex As Exception
            Application.Portal.Trace.Log(ex, Me)
            ' The exception is logged with its full details, then replaced by a new exception
            ' carrying only the message. The caller gets neither the original type nor its stack.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns an appointment filter into a series filter. It always requires the recurrence business
    ''' object and excludes declined invitations. A given filter is ANDed in front and its column
    ''' names are rewritten. The text replacement is case-insensitive and applies to every
    ''' occurrence, including inside longer names and literals.
    ''' </summary>
    Private Function GetRecurrenceRestriction(Filter As String) As String
        Dim recurrencesConditionInternal As String =
         String.Format("(Recurrence_BOID = {0}" & ControlChars.NewLine &
                       "AND (Recurrence_InvitationStatus_Dimension_ID IS NULL OR Recurrence_InvitationStatus_Dimension_ID <> {1}))",
                       Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id, Nortavex.Business.Constants.Activities.Dimensions.AppointmentInvitationStatusDeclined.Id)

        If String.IsNullOrEmpty(Filter) Then
            Return recurrencesConditionInternal
        End If

        recurrencesConditionInternal = String.Format("({0}) AND {1}", Filter, recurrencesConditionInternal)
        ' Must run before the general replace. Otherwise the column would become
        ' Recurrence_AssignedTo_Personnel_ID instead of Recurrence_Personnel_ID. Example:
        ' "Activity_AssignedTo_Personnel_ID = 7 AND Activity_Subject LIKE 'x%'" becomes
        ' "Recurrence_Personnel_ID = 7 AND Recurrence_Subject LIKE 'x%'".
        recurrencesConditionInternal = Replace(recurrencesConditionInternal, "Activity_AssignedTo_Personnel_ID", "Recurrence_Personnel_ID", 1, -1, CompareMethod.Text)
        recurrencesConditionInternal = Replace(recurrencesConditionInternal, "Activity_", "Recurrence_", 1, -1, CompareMethod.Text)
        Return recurrencesConditionInternal
    End Function

    ''' <summary>
    ''' Expands the series template, inserts the date and restriction condition into its WHERE part,
    ''' then expands again so placeholders inside the restriction are also replaced. A series is
    ''' kept if it starts before the end date and either ends on or after the start date or has no
    ''' end date.
    ''' </summary>
    Private Function GetRecurrenceItemsSelectSql(StartDate As DateTime, EndDate As DateTime, Restriction As String) As String
        Dim lSQLArr(1) As String
        Dim lSQL As String

        lSQL = "[{SQLTemplate.Recurrences.SelectCalendar}]"

        lSQL = ReplaceSQL(lSQL, True, Nothing, False)

        Dim sDate As String = BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(StartDate, DateFormat.GeneralDate)
        ' Adds another day on top of the exclusive end the callers already pass. An end of 10 Mar
        ' 00:00 is compared as 11 Mar 00:00.
        Dim eDate As String = BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(EndDate.AddDays(1), DateFormat.GeneralDate)

        Dim p1 As String = "(Recurrence_DateStart < " & eDate & ") AND (Recurrence_DateEnd >= " & sDate & " OR Recurrence_NoEndDate = 1)"

        If Restriction <> "" Then
            p1 &= " AND (" & Restriction & ")"
        End If

        lSQL = BW2Browser.Tools.TableUtilities.InsertIntoWherePart(lSQL, p1)

        lSQL = ReplaceSQL(lSQL, True, Nothing, False)
        Return lSQL
    End Function

    ''' <summary>
    ''' With a condition, the block-date query is built from that condition after placeholder
    ''' expansion. Without one, it refers to the "recurrences" select and its Recurrence_ID column
    ''' by name. That only works when both selects run in the same script, as in the synchronous
    ''' refresh.
    ''' </summary>
    Private Function GetRecurrenceBlockDatesSelectSql(StartDate As DateTime, EndDate As DateTime, Optional recurrenceCondition As String = Nothing) As String
        Dim recurrenceService = New RecurrenceBlockDatesService(Me.Portal)

        If Not String.IsNullOrEmpty(recurrenceCondition) Then
            recurrenceCondition = ReplaceSQL(recurrenceCondition, True, Nothing, False)
            Return recurrenceService.GetRecurrenceBlockDatesQuerySqlByRecurrenceCondition(StartDate, EndDate, recurrenceCondition)
        End If

        Return recurrenceService.GetRecurrenceBlockDatesQuerySql(StartDate, EndDate, "recurrences", "Recurrence_ID")
    End Function

    ''' <summary>
    ''' Expands every series row into occurrences within the window. Series without blocked dates
    ''' get an empty set. A failing row shows a message with its start date and subject and
    ''' rethrows, which stops the loop for the remaining rows.
    ''' </summary>
    Private Sub GetRecurrenceItems(tbRecurrences As Table, tbBlockDates As Table, calendarItems As ArrayList, StartDate As DateTime, EndDate As DateTime)
        If tbRecurrences Is Nothing OrElse tbRecurrences.RowCount = 0 Then
            Return
        End If
        Dim blockedDatesByRecurrenceIds As Dictionary(Of Long, HashSet(Of DateTime)) = New RecurrenceBlockDatesService(Me.Portal).LoadBlockedDates(tbBlockDates)

        For i As Integer = 0 To tbRecurrences.RowCount - 1
            Try
                Dim lngRecurrenceId As Long = tbRecurrences.GetValueAsInt64(i, "Recurrence_ID")
                Dim blockedDates As HashSet(Of DateTime) = New HashSet(Of DateTime)()
                If blockedDatesByRecurrenceIds.ContainsKey(lngRecurrenceId) Then
                    blockedDates = blockedDatesByRecurrenceIds.Item(lngRecurrenceId)
                End If

                AddRecurrenceItems(calendarItems, StartDate, EndDate, tbRecurrences, blockedDates, i)
            Catch ex As Exception
                Me.MsgBox(String.Format("Unexpected error while adding recurrence with start date [{0:yyyy-MM-dd}] and subject [{1}] to calendar: {2}",
                                        CDate(tbRecurrences.GetValue(i, "Recurrence_DateStart")),
                                        CStr(tbRecurrences.GetValue(i, "Recurrence_Subject")),
                                        ex.Message),
                          "Prime",
                          BW2Browser.Forms.MessageBoxStyle.Critical,
                          BW2Browser.Forms.MessageBoxButtonStyle.OKOnly,
                          Nothing,
                          "")
                Throw
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Gets the occurrences between the two dates, skipping the blocked dates. It adds one item per
    ''' occurrence, so all occurrences of a series share the same item id.
    ''' </summary>
    Private Sub AddRecurrenceItems(calendarItems As ArrayList, ActualStartDate As DateTime, ActualEndDate As DateTime, OriginTable As Table, blockedDates As HashSet(Of DateTime), RowIndex As Integer)

        Dim intervals As List(Of DateTimeInterval) = RecurrenceFactory.CreateRecurrence(OriginTable, RowIndex, Portal).GetOccurrences(ActualStartDate, ActualEndDate, blockedDates)

        For Each oInterval As DateTimeInterval In intervals
            AddingRecurrence(calendarItems, OriginTable, RowIndex, oInterval.Start, oInterval.End)
        Next

    End Sub

    ''' <summary>
    ''' Builds one item for one occurrence from a series row, following the same rules as
    ''' appointments with the series columns. The occurrence times come from the interval, not from
    ''' the row.
    ''' </summary>
    Protected Sub AddingRecurrence(calendarItems As ArrayList, OriginTable As Table, rowIndex As Integer, StartDate As DateTime, EndDate As DateTime)
        With OriginTable
            Dim itm As New Nortavex.Controls.Calendar.CalendarControl.Item()

            itm.ItemBOID = CLng(.GetValue(rowIndex, "Recurrence_BOID"))
            itm.GUID = Application.Portal.GetItemGUIDbyID(CLng(.GetValue(rowIndex, "Recurrence_BOID")))
            itm.ID = CLng(.GetValue(rowIndex, "Recurrence_ID"))

            itm.StartDateTime = StartDate
            itm.EndDateTime = EndDate
            itm.IsAllDay = CBool(.GetValue(rowIndex, "Recurrence_IsAllDay"))


            InitTextForItem(OriginTable, rowIndex, True, itm)

            ' Background
            Dim lngEmployeeID As Long = CLng(.GetValue(rowIndex, "Recurrence_Personnel_ID"))
            itm.Style.BackGroundColor = GetColorActionColor(lngEmployeeID)

            If itm.Style.BackGroundColor = Color.Black Then
                itm.Style.TextColor = Color.White
            Else
                itm.Style.TextColor = Color.Black
            End If

            If Application.Portal.GetItemGUIDbyID(CLng(.GetValue(rowIndex, "Recurrence_Private_Dimension_ID"))) = "0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35" Then
                itm.Style.Icons &= "private;"
            End If

            ' NOTE: order sequence of the icons is not important, the seperator HAS TO BE ;

            ' Reminder
            If CInt(.GetValue(rowIndex, "Recurrence_DateReminder")) > 0 Then
                itm.Style.Icons &= "reminder;"
            End If

            ' Flag
            Dim lFlagItemId As Long = CLng(.GetValue(rowIndex, "Recurrence_Flag_Dimension_ID"))
            If lFlagItemId <> 0 Then
                Dim sFlag As String = Portal.Cache.GetItemText(lFlagItemId, "[{Dimension_Picturename}]")
                If Not String.IsNullOrEmpty(sFlag) Then
                    itm.Style.Icons &= sFlag & ";"
                End If
            End If

            ' Priority check
            Dim lngPriorityId As Long = CLng(.GetValue(rowIndex, "Recurrence_Priority_Dimension_ID"))
            If lngPriorityId <> 0 AndAlso _
               lngPriorityId <> Portal.GetItemIDbyGUID("0bc599b5-1c28-4ede-a7ff-ec65482017b0") Then
                itm.Style.Icons &= Portal.Cache.GetItemText(lngPriorityId, "[{Dimension_Picturename}]") & ";"
            End If

            If CBool(.GetValue(rowIndex, "Recurrence_CreatedAsParticipant")) Then
                itm.Style.Icons &= "Participant;"
            End If

            If .GetValueAsInt64(rowIndex, "Recurrence_InvitationStatus_Dimension_ID") = Nortavex.Business.Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id Then
                itm.Style.Icons &= "mail;"
            End If


            If CInt(.GetValue(rowIndex, "HasResource")) Then
                itm.Style.Icons &= "Resource;"
            End If

            ' Framecolor aus ShowTimeAs heranziehen
            Dim lShowTimeArgbColor As Integer = CInt(.GetValue(rowIndex, "ShowTimeArgbColor"))
            ' A non-zero integer counts as True here, so this is the same test as the
            ' appointment's <> 0 check.
            If lShowTimeArgbColor Then
                itm.Style.BorderFillColor = Color.FromArgb(lShowTimeArgbColor)
            Else
                itm.Style.BorderFillColor = Color.Blue
            End If


            Dim lStatus As String = Application.Portal.GetItemGUIDbyID(CLng(.GetValue(rowIndex, "Recurrence_Status_Dimension_ID")))
            ' As with appointments, both branches end with black text, so the white text set for a
            ' black background does not remain.
            If lStatus = "4568db74-fcac-4b75-8192-aef727cc7367" Then
                itm.Style.TextColor = Color.Black
                itm.Style.Icons &= "flag-complete;"

            Else
                itm.Style.TextColor = Color.Black
            End If

            calendarItems.Add(itm)
        End With

    End Sub

#End Region

#Region " Helper "

    ''' <summary>
    ''' Builds the item's text from one row. The prefix joins assigned person, account, account
    ''' contact and project. The postfix joins location, personnel contact, team and personnel. Both
    ''' parts are separated with ", ". The assigned person, account contact and personnel are left
    ''' out when they are the current user. Ids of 0, or names with empty text, are skipped.
    ''' </summary>
    Private Sub InitTextForItem(tTable As Table, rowIndex As Integer, isRecurrence As Boolean, ByRef item As Nortavex.Controls.Calendar.CalendarControl.Item)
        Dim strPrefixText As String = ""
        Dim strPostfixText As String = ""

        Dim lid As Long = CLng(GetPartData(tTable, rowIndex, "Activity_AssignedTo_Personnel_ID", isRecurrence))

        ' To
        If lid <> 0 AndAlso lid <> Portal.User.ID Then
            strPrefixText = Application.Portal.Cache.GetItemTextShort(lid)
        End If

        lid = CLng(GetPartData(tTable, rowIndex, "Activity_Account_ID", isRecurrence))
        If lid <> 0 Then
            Dim qn As String = Application.Portal.Cache.GetItemTextMedium(lid)
            If qn <> "" Then
                If strPrefixText <> "" Then
                    strPrefixText &= ", "
                End If
                strPrefixText &= qn
            End If
        End If

        lid = CLng(GetPartData(tTable, rowIndex, "Activity_AccountContact_ID", isRecurrence))
        If lid <> 0 AndAlso lid <> Portal.User.ID Then
            Dim qn As String = Application.Portal.Cache.GetItemTextMedium(lid)
            If qn <> "" Then
                If strPrefixText <> "" Then
                    strPrefixText &= ", "
                End If
                strPrefixText &= qn
            End If
        End If

        lid = CLng(GetPartData(tTable, rowIndex, "Activity_Project_ID", isRecurrence))
        If lid <> 0 Then
            Dim qn As String = Application.Portal.Cache.GetItemTextMedium(lid)
            If qn <> "" Then
                If strPrefixText <> "" Then
                    strPrefixText &= ", "
                End If
                strPrefixText &= qn
            End If
        End If

        ' POSTFIXTEXT
        Dim strPlace As String = CStr(GetPartData(tTable, rowIndex, "Activity_Location", isRecurrence))
        lid = CLng(GetPartData(tTable, rowIndex, "Activity_PersonnelContact_ID", isRecurrence))
        If lid <> 0 Then
            Dim nn As String = Application.Portal.Cache.GetItemTextMedium(lid)
            If nn <> "" Then
                If strPlace <> "" Then
                    strPlace &= ", "
                End If
                strPlace &= nn
            End If
        End If

        lid = CLng(GetPartData(tTable, rowIndex, "Activity_AssignedTo_Team_ID", isRecurrence))
        If lid <> 0 Then
            Dim tn As String = Application.Portal.Cache.GetItemTextMedium(lid)
            If tn <> "" Then
                If strPlace <> "" Then
                    strPlace &= ", "
                End If
                strPlace &= tn
            End If
        End If

        lid = CLng(GetPartData(tTable, rowIndex, "Activity_Personnel_ID", isRecurrence))
        If lid <> 0 AndAlso lid <> Portal.User.ID Then
            Dim tn As String = Application.Portal.Cache.GetItemTextMedium(lid)
            If tn <> "" Then
                If strPlace <> "" Then
                    strPlace &= ", "
                End If
                strPlace &= tn
            End If
        End If

        'MIDDLELINE
        Dim s2 As String = CStr(GetPartData(tTable, rowIndex, "Activity_Subject", isRecurrence))

        ' PrefixText and PostfixText keep the plain joined text. Only Text gets the parentheses
        ' and line breaks.
        item.Subject = s2
        item.PrefixText = strPrefixText
        item.PostfixText = strPlace

        If strPrefixText <> "" Then
            strPrefixText = "(" & strPrefixText & ")" & vbNewLine
        End If

        If strPlace <> "" Then
            strPlace = (vbNewLine & "(" & strPlace & ")")
        End If
        ' For prefix "AB, Project X", subject "Review" and place "Room 2", Text becomes "(AB,
        ' Project X)", a newline, "Review", a newline, "(Room 2)". Empty parts drop out together
        ' with their brackets and line breaks.
        item.Text = strPrefixText & s2 & strPlace
    End Sub

    ''' <summary>
    ''' Maps an appointment column name to its series column when IsRecurrence is set. The assigned
    ''' person maps to Recurrence_Personnel_ID; any other name has "Activity_" replaced, so
    ''' "Activity_Project_ID" becomes "Recurrence_Project_ID". Returns Nothing when the table lacks
    ''' the column.
    ''' </summary>
    Private Function GetPartData(tTable As Table, RowIndex As Integer, ColName As String, IsRecurrence As Boolean) As Object
        If IsRecurrence Then
            If ColName = "Activity_AssignedTo_Personnel_ID" Then
                ColName = "Recurrence_Personnel_ID"
            Else
                ColName = Replace(ColName, "Activity_", "Recurrence_", 1, -1, CompareMethod.Text)
            End If
        End If
        Dim result As Object
        If tTable.Columns.Exists(ColName) Then
            result = tTable.GetValue(RowIndex, ColName)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the colour saved by the picker for this id, which callers pass as an employee id.
    ''' Without a setting it returns Nothing, which is an empty Color.
    ''' </summary>
    Private Function GetColorActionColor(ColorID As Long) As Drawing.Color
        If UserSettings.KeyExists("ColorAction:" & ColorID) Then
            Return Drawing.Color.FromArgb(UserSettings.GetInteger("ColorAction:" & ColorID))
        Else
            Return Nothing
        End If
    End Function

#End Region

    Public Overrides Function GetMenuProvider() As OblaTec.BW2Browser.Controls.IMenuProvider
        ' Hands a menu provider built around the same "Calendar1" control that the event handlers
        ' use.
        Return New CalendarControlMenuProvider(DirectCast(Me.Host.Control("Calendar1"), Nortavex.Controls.Calendar.CalendarControl))
    End Function

    ''' <summary>
    ''' Snapshot of the tables from the last refresh. It answers lookups by calendar item id:
    ''' appointments by Activity_ID, series by Recurrence_ID. Where it checks both tables, the
    ''' appointment table is searched first, so an id present in both resolves to the appointment.
    ''' It also keeps the lower-cased union of both tables' column names for filter matching.
    ''' </summary>
    Private Class LoadedData
        ''' <summary>
        ''' Gets a table contaiing all appointments in the range.
        ''' </summary>
        Public ReadOnly Property Appointments As Table

        ''' <summary>
        ''' Gets a table contaiing all recurrences that are displayed.
        ''' </summary>
        Public ReadOnly Property Recurrences As Table

        ''' <summary>
        ''' Gets a set of column names of appointment / recurrence table.
        ''' </summary>
        Private ColumnNames As HashSet(Of String)

        ''' <summary>
        ''' Initializes data based on result set.
        ''' </summary>
        ''' <param name="rs"></param>
        ''' <remarks></remarks>
        Public Sub New(rs As ResultSet)
            ' Nothing leaves both tables and the column set empty. The other members check for
            ' Nothing before using them.
            If rs IsNot Nothing Then
                Me._Appointments = rs.GetTable("appointmentItems")
                Me._Recurrences = rs.GetTable("recurrences")
                Me.InitColumnNames(Me.Appointments, Me.Recurrences)
            End If
        End Sub

        ''' <summary>
        ''' Initializes data based on tables.
        ''' </summary>
        ''' <param name="tAppointments">Appointments table.</param>
        ''' <param name="tRecurrences">Recurrences table.</param>
        ''' <remarks></remarks>
        Public Sub New(tAppointments As Table, tRecurrences As Table)
            Me._Appointments = tAppointments
            Me._Recurrences = tRecurrences
            Me.InitColumnNames(tAppointments, tRecurrences)
        End Sub

#Region " InitColumnNames "

        ''' <summary>
        ''' Lower-cases names with the invariant culture, so ColumnExists matches only lower-case
        ''' keys. Both tables must be present, because their columns are read without a null check.
        ''' </summary>
        Private Sub InitColumnNames(tAppointments As Table, tRecurrences As Table)
            Me.ColumnNames = New HashSet(Of String)()
            For i As Integer = 0 To tAppointments.Columns.Count - 1
                Me.ColumnNames.Add(tAppointments.Columns.Column(i).Name.ToLower(CultureInfo.InvariantCulture))
            Next
            For i As Integer = 0 To tRecurrences.Columns.Count - 1
                Me.ColumnNames.Add(tRecurrences.Columns.Column(i).Name.ToLower(CultureInfo.InvariantCulture))
            Next
        End Sub

#End Region

#Region " GetAssignedToEmployeeId "
        ''' <summary>
        ''' Gets an id of an employee associated with the calendar item.
        ''' </summary>
        ''' <param name="calendarItemId">Calendar item id.</param>
        ''' <returns>Employee identificator or 0 if no employee is linked with calendar item.</returns>
        Public Function GetAssignedToEmployeeId(calendarItemId As Long) As Long

            If Me.Appointments IsNot Nothing Then
                Dim rowIndex As Integer = Me.Appointments.GetRowIndex(calendarItemId, "Activity_ID")
                If rowIndex >= 0 Then
                    Return CLng(Me.Appointments.GetValue(rowIndex, "Activity_AssignedTo_Personnel_ID"))
                End If
            End If

            If Me.Recurrences IsNot Nothing Then

                Dim rowIndex As Integer = Me.Recurrences.GetRowIndex(calendarItemId, "Recurrence_ID")
                If rowIndex >= 0 Then
                    Return CLng(Me.Recurrences.GetValue(rowIndex, "Recurrence_Personnel_ID"))
                End If

            End If
        End Function
#End Region

#Region " GetCalendarItemsWithEmployee "
        ''' <summary>
        ''' Gets the ids of all calendar items assigned to the employee.
        ''' </summary>
        ''' <param name="employeeId">Employee id.</param>
        ''' <returns>Set of calendar item ids.</returns>
        Public Function GetCalendarItemsAssignedTo(employeeId As Long) As HashSet(Of Long)
            Dim [set] As New HashSet(Of Long)

            If Me.Appointments IsNot Nothing Then
                For i As Integer = 0 To Me.Appointments.RowCount - 1
                    If CLng(Me.Appointments.GetValue(i, "Activity_AssignedTo_Personnel_ID")) = employeeId Then
                        [set].Add(CLng(Me.Appointments.GetValue(i, "Activity_ID")))
                    End If
                Next
            End If

            If Me.Recurrences IsNot Nothing Then

                For i As Integer = 0 To Me.Recurrences.RowCount - 1
                    If CLng(Me.Recurrences.GetValue(i, "Recurrence_Personnel_ID")) = employeeId Then
                        [set].Add(CLng(Me.Recurrences.GetValue(i, "Recurrence_ID")))
                    End If
                Next

            End If

            Return [set]
        End Function
#End Region

#Region " GetPropertiesForObjectActions "
        ''' <summary>
        ''' Gets properties for actions provided by tools class <see cref="WorkCalendars.WorkCalendarTools"/> associated with the calendar item.
        ''' </summary>
        ''' <param name="calendarItemId">Calendar item id.</param>
        ''' <returns>Properties for actions or null if item is not found.</returns>
        Public Function GetPropertiesForObjectActions(calendarItemId As Long) As IDictionary
            ' An appointment with StopMove set does not return its row; the same id is then looked
            ' up among the series. Series map onto Activity_ keys in a case-insensitive
            ' dictionary, with the status fixed to planned and the series id under
            ' Activity_Recurrence_ID.
            If Me.Appointments IsNot Nothing Then
                Dim rowIndex As Integer = Me.Appointments.GetRowIndex(calendarItemId, "Activity_ID")
                If rowIndex >= 0 Then
                    If Not CBool(Me.Appointments.GetValue(rowIndex, "StopMove")) Then
                        Return Me.Appointments.GetRowValues(rowIndex)
                    End If
                End If
            End If

            If Me.Recurrences IsNot Nothing Then
                Dim rowIndex As Integer = Me.Recurrences.GetRowIndex(calendarItemId, "Recurrence_ID")
                If rowIndex >= 0 Then
                    Dim origin As IDictionary = Me.Recurrences.GetRowValues(rowIndex)
                    Return New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase) From {
                        {"Activity_Status_Dimension_ID", Nortavex.Business.Constants.Activities.Dimensions.AppointmentStatusPlanned.Id},
                        {"Activity_AssignedTo_Personnel_ID", origin("Recurrence_Personnel_ID")},
                        {"Activity_Recurrence_ID", origin("Recurrence_ID")},
                        {"CalendarActivity_InvitationStatus_Dimension_ID", origin("Recurrence_InvitationStatus_Dimension_ID")}
                    }
                End If
            End If

            Return Nothing
        End Function
#End Region

#Region " ColumnExists "
        ''' <summary>
        ''' Checks if a column with the given name exist in either in appointments table or recurrence table.
        ''' </summary>
        ''' <param name="columnName">Column name.</param>
        ''' <returns>Column existence.</returns>
        Public Function ColumnExists(columnName As String) As Boolean
            ' HashSet uses its default comparer here, so the lookup is case-sensitive against the
            ' lower-cased names.
            If Me.ColumnNames IsNot Nothing Then
                Return Me.ColumnNames.Contains(columnName)
            End If
            Return False
        End Function
#End Region

        ''' <summary>
        ''' Returns the row's StopMove flag. The series table is searched only when the appointment
        ''' table exists and lacks the id. Every id that is not found is treated as locked (True).
        ''' </summary>
        Public Function StopMove(calendarItemId As Long) As Boolean
            If Me.Appointments IsNot Nothing Then
                Dim rowIndex As Integer = Me.Appointments.GetRowIndex(calendarItemId, "Activity_ID")
                If rowIndex >= 0 Then
                    Return Me.Appointments.GetValueAsBoolean(rowIndex, "StopMove")
                Else
                    rowIndex = Me.Recurrences.GetRowIndex(calendarItemId, "Recurrence_ID")
                    If rowIndex >= 0 Then
                        Return Me.Recurrences.GetValueAsBoolean(rowIndex, "StopMove")
                    End If
                End If
            End If

            Return True
        End Function
    End Class
End Class
End Namespace
