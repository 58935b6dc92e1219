' Builds and maintains the chart's toolbar and its menus, and turns clicks on them into chart
' actions. ConfigureTB is the entry point: it asks ConfigureMenuItems to rebuild the keyed menu
' items, then copies a chosen subset onto the toolbar in a fixed order, with separators between
' groups. UpdateTB and the Enable/Disable helpers later adjust checks, selections and enabled
' states from the selected serie. OnMenuItemClickInternal first offers each click to the form
' through RaiseMenuItemClick and only then dispatches on the key. The file also holds the error
' reporting helpers and the SQL and filter text substitution helpers used when loading data.
#Region "Imports"

Imports System.EventArgs
Imports System.Xml.XPath
Imports System.Net.Mail
Imports System.Web
Imports System.Math
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Application
Imports OblaTec.BW2Global.Application

#End Region

Namespace Controls
    Partial Public Class Chart
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements IFilterableControl

#Region "Properties"

#End Region

#Region "Toolbar"

        ''' <summary>
        ''' Rebuilds the time scale drop-down from scratch on each call. Each entry's key is the
        ''' integer value of the axis type as text and its caption is the enum name, so the click
        ''' handler can turn the key back into the type with CInt. SelectedItem stays Nothing if the
        ''' current axis type is none of the five listed.
        ''' </summary>
        Private Sub AddDropDownButton_ChooseTimeScale(ByVal MItem As MenuItem, ByVal Key As String)
            '--------------------------------------------------------------------------------------
            'do a complete rebuild of the DropDownMenu each time the DropDownMenu is fired
            If MItem.KeyExists(Key) Then MItem(Key).Remove()

            'create new children
            Dim MenuItem As MenuItem = (New Menus(Me.Container.BusinessItem)).Add("DropDownMenuChooseTimeScale")
            MenuItem.Add(CInt(ChartAxes.Axis.X.Type.Day).ToString, ChartAxes.Axis.X.Type.Day.ToString, "calendar_day")
            MenuItem.Add(CInt(ChartAxes.Axis.X.Type.Week).ToString, ChartAxes.Axis.X.Type.Week.ToString, "calendar_week")
            MenuItem.Add(CInt(ChartAxes.Axis.X.Type.WorkWeek).ToString, ChartAxes.Axis.X.Type.WorkWeek.ToString, "calendar_workweek")
            MenuItem.Add(CInt(ChartAxes.Axis.X.Type.Month).ToString, ChartAxes.Axis.X.Type.Month.ToString, "calendar_month")
            MenuItem.Add(CInt(ChartAxes.Axis.X.Type.Year).ToString, ChartAxes.Axis.X.Type.Year.ToString, "calendar_year")
            Dim MenuItems As MenuItem() = MenuItem.GetChildren()

            'set current selected
            Dim SelectedItem As MenuItem = Nothing
            ' The indexes match the order of the five Add calls above, because GetChildren returns
            ' the entries in that order. Reordering the Adds means changing these indexes too.
            Select Case Me.m_Axes.m_X.m_Type
                Case ChartAxes.Axis.X.Type.Day : SelectedItem = MenuItems(0)
                Case ChartAxes.Axis.X.Type.Week : SelectedItem = MenuItems(1)
                Case ChartAxes.Axis.X.Type.WorkWeek : SelectedItem = MenuItems(2)
                Case ChartAxes.Axis.X.Type.Month : SelectedItem = MenuItems(3)
                Case ChartAxes.Axis.X.Type.Year : SelectedItem = MenuItems(4)
            End Select

            'add to toolbar's menubar
            MItem.AddDropDownButton(Key, MenuItems, "", SelectedItem)
        End Sub

        ''' <summary>
        ''' Replaces the date picker item with one whose caption is the current scroll position. Its
        ''' width is the caption's text width, with a floor of 40, plus room for the picker button
        ''' and its spacing.
        ''' </summary>
        Private Sub AddDatePicker_ChooseDate(ByVal MItem As MenuItem, ByVal Key As String)
            '--------------------------------------------------------------------------------
            'do a complete rebuild of the DatePicker each time the DropDownMenu is fired
            If MItem.KeyExists(Key) Then MItem(Key).Remove()

            'create new children
            Dim Caption As String = GetScrollCaption()
            ' Example: a caption 30 wide gives Max(40, 30) = 40, and the final width is 40 +
            ' ButtonSize + SpaceBetween. A caption 120 wide keeps 120.
            Dim width As Integer = Max(40, GetStringWidth(Caption, Me.m_Font))
            Dim menuitem As Tools.DatePickerMenuItem = MItem.AddDatePicker(Key, Caption, _
              width + DatePickerBody.ButtonSize + DatePickerBody.SpaceBetween)
            menuitem.AutoSize = True
        End Sub

        ''' <summary>
        ''' Fills a renderer drop-down from GetRendererList under its own parent menu so the child
        ''' keys stay unique. It preselects the selected serie's renderer, otherwise the first entry
        ''' after sorting, and uses that entry's tooltip for the button.
        ''' </summary>
        Friend Sub AddTBRenderer(ByVal MItem As MenuItem, ByVal Key As String)
            Dim menus As Menus = New Menus(Me.Container.BusinessItem)
            Dim Parent As MenuItem = menus.Add("ChartRendererDDMItem")      'to create unique child-internnames
            'add items
            Dim ListItems As ListItems = Me.GetRendererList()
            For i As Integer = 0 To ListItems.Count - 1
                Dim li As ListItem = ListItems.Item(i)
                Parent.Add(li.Key, li.CurrentCaption, li.PictureID)
                li = Nothing
            Next
            Dim MenuItems As MenuItem() = Parent.GetChildren()
            Dim selected As MenuItem = Nothing
            If Me.m_SelectedSerie IsNot Nothing Then
                ' The renderer type's integer value is used as the lookup key, which assumes the
                ' renderer list items use the same numbers as their keys.
                selected = Parent.Item(Me.m_SelectedSerie.RenderHint.Renderer.m_Type)   ' convert integer to String
            End If
            If MenuItems IsNot Nothing Then
                ' Sorting happens after the selected item has been looked up by key, so the choice
                ' does not depend on order. Only the fallback to element 0 sees the sorted order.
                If MenuItems.Length > 1 Then System.Array.Sort(MenuItems, New MenuItemCompareByName)
                If (MenuItems.Length > 0) AndAlso (selected Is Nothing) Then
                    selected = MenuItems(0)
                End If
            End If
            Dim TooltipText As String = ""
            If selected IsNot Nothing Then TooltipText = selected.CurrentToolTipText
            MItem.AddDropDownButton(Key, MenuItems, TooltipText, selected)

        End Sub

        ''' <summary>
        ''' Adds the color palette image list and marks the selected serie's palette as chosen.
        ''' </summary>
        Friend Sub AddTBColorPalette(ByVal MItem As MenuItem, ByVal Key As String)
            'add menu items
            Try
                ' The flag makes m_ListColorPalette_SelectionChange return at once while the
                ' selection is set here, so building the toolbar does not recolor the serie. The
                ' Finally block clears the flag even if the lookup throws.
                Me.m_IgnorePropertyChange = True
                MItem.AddImageList(Key, Me.m_ListColorPalette, 90)

                'set current selection
                If Me.m_SelectedSerie IsNot Nothing Then
                    Me.m_ListColorPalette.Item(Me.m_SelectedSerie.m_Colors.Palette).Selected = True
                End If
            Finally
                Me.m_IgnorePropertyChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Clears the control's menu items and recreates every keyed entry that ConfigureTB and the
        ''' click handler look up. Each key is prefixed with GUID so that several charts on one form
        ''' do not collide.
        ''' </summary>
        Private Sub ConfigureMenuItems()
            If Not ToolbarVisible Then Exit Sub
            With Me.MenuItem
                .Clear()

                'Add menuitems dependent on settings
                .Add(Me.GUID + "ChartProps", "Properties", "organize", "TTTEditUserSettings")
                .Add(Me.GUID + "ChartRestoreLayout", "ControlResetUserSettings", "grid_resetusersettings", "ControlResetUserSettings")
                .Add(Me.GUID + "ChartRefresh", "Refresh", "refresh", "TTTGridRefreshData")
                .Add(Me.GUID + "ExcelExport", "Export to Excel", "excelexport", "TTTGridExcelExport")
                ' The series switch button appears only when there is a choice, meaning more than
                ' one serie with one of them selected. ConfigureTB and UpdateTB check whether the
                ' key exists before using it.
                If (Me.Series.Count > 1) AndAlso (Me.m_SelectedSerie IsNot Nothing) Then
                    .AddMenuButton(Me.GUID + "ChartSeries", Me.m_SelectedSerie.Caption)
                End If
                Me.AddTBColorPalette(Me.MenuItem, Me.GUID + "ChartColorPalette")
                Me.AddTBRenderer(Me.MenuItem, Me.GUID + "ChartRenderer")
                ' The scroll buttons have no caption, only an image. They reach the toolbar only
                ' in time scale style.
                .Add(Me.GUID + "ScrollForward", "", "forward")
                .Add(Me.GUID + "ScrollBackward", "", "backward")
            End With
        End Sub

        ''' <summary>
        ''' Must run after anything that changes the series, the style or the filters, because it
        ''' rebuilds the menu items and then the toolbar. The order of the blocks below is the
        ''' left-to-right order of the toolbar.
        ''' </summary>
        Friend Sub ConfigureTB()
            If Not ToolbarVisible Then Exit Sub
            With Me.MenuItem
                ' Counts the groups already added so that a separator goes only between groups and
                ' never before the first one.
                Dim menuitemcount As Integer = 0

                'Reconstruct/configure toolbar menu
                ConfigureMenuItems()

                'Reconstruct/configure toolbar
                Me.m_TB.Clear(False)

                'Add new menuitems
                If .KeyExists(Me.GUID + "ChartProps") Then
                    ' ChartRestoreLayout is created by ConfigureMenuItems but is not put on the
                    ' toolbar. It is reached only through the right-click popup in m_TB_Click.
                    Me.m_TB.Add(.Item(Me.GUID + "ChartProps"), False, 0)
                    menuitemcount += 1
                End If
                If .KeyExists(Me.GUID + "ChartSeries") Then
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_TB.Add(.Item(Me.GUID + "ChartSeries"), True, 0)
                    menuitemcount += 1
                End If
                If .KeyExists(Me.GUID + "ChartRenderer") Then
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_TB.Add(.Item(Me.GUID + "ChartRenderer"), False, 0)
                    menuitemcount += 1
                End If
                If .KeyExists(Me.GUID + "ChartColorPalette") Then
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_TB.Add(.Item(Me.GUID + "ChartColorPalette"), False, 0)
                    menuitemcount += 1
                End If
                If .KeyExists(Me.GUID + "ChartRefresh") Then
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_TB.Add(.Item(Me.GUID + "ChartRefresh"), False, 0)
                    menuitemcount += 1
                End If
                ' The database filters place their own items, which use the fixed keys handled
                ' near the end of OnMenuItemClickInternal.
                If Me.m_TBShowFilters Then
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_DatabaseFilters.AddToToolbar(Me.m_TB, Me.MenuItem)
                    menuitemcount += 1
                End If
                If .KeyExists(Me.GUID + "ExcelExport") Then
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_TB.Add(.Item(Me.GUID + "ExcelExport"), False, 0)
                    menuitemcount += 1
                End If
                ' The time scale drop-down and the date picker are rebuilt here rather than in
                ' ConfigureMenuItems, so they reflect the current axis type and scroll caption.
                ' Their toolbar order is scale, back, date, forward.
                If (Me.m_Style = Chart.Style.TimeScale) Then
                    Me.AddDropDownButton_ChooseTimeScale(Me.MenuItem, Me.GUID + "ChooseTimeScale")
                    Me.AddDatePicker_ChooseDate(Me.MenuItem, Me.GUID + "ScrollCaption")
                    If menuitemcount > 0 Then Me.m_TB.AddSeparator()
                    Me.m_TB.Add(.Item(Me.GUID + "ChooseTimeScale"), False, 0)
                    Me.m_TB.Add(.Item(Me.GUID + "ScrollBackward"), False, 0)
                    Me.m_TB.Add(.Item(Me.GUID + "ScrollCaption"), False, 0)
                    Me.m_TB.Add(.Item(Me.GUID + "ScrollForward"), False, 0)
                    menuitemcount += 1
                End If

                ' Lets the form adjust item enabled states after the rebuild, and then repaints
                ' the toolbar.
                Me.RaiseQueryMenuItemEnabled()
                Me.m_TB.Refresh()
            End With
        End Sub

        ''' <summary>
        ''' Enables every chart item, except that the properties button stays disabled while the
        ''' organize window is enabled.
        ''' </summary>
        Private Sub EnableTB()
            If Me.IsOrganizeWindowEnabled() Then
                Me.DisableTBItem(Me.GUID + "ChartProps")
            Else
                Me.EnableTBItem(Me.GUID + "ChartProps")
            End If
            Me.EnableTBItem(Me.GUID + "ChartRenderer")
            Me.EnableTBItem(Me.GUID + "ChartColorPalette")
            Me.EnableTBItem(Me.GUID + "ChartSeries")
            Me.EnableTBItem(Me.GUID + "ChartRefresh")
            Me.EnableTBItem(Me.GUID + "ExcelExport")
            Me.EnableTBItem(Me.GUID + "ScrollForward")
            Me.EnableTBItem(Me.GUID + "ScrollBackward")
        End Sub

        Private Sub DisableTB()
            Me.DisableTBItem(Me.GUID + "ChartProps")
            Me.DisableTBItem(Me.GUID + "ChartRenderer")
            Me.DisableTBItem(Me.GUID + "ChartColorPalette")
            Me.DisableTBItem(Me.GUID + "ChartSeries")
            Me.DisableTBItem(Me.GUID + "ChartRefresh")
            Me.DisableTBItem(Me.GUID + "ExcelExport")
            Me.DisableTBItem(Me.GUID + "ScrollForward")
            Me.DisableTBItem(Me.GUID + "ScrollBackward")
        End Sub

        ''' <summary>
        ''' Also handles the organize window's DisableTBItem event, so that window can switch
        ''' toolbar items itself. The Exists check makes unknown or absent keys do nothing.
        ''' </summary>
        Private Sub DisableTBItem(ByVal Type As String) Handles m_OrganizeWindow.DisableTBItem
            If Me.m_TB.Exists(Type) Then Me.m_TB.Item(Type).Enabled = False
        End Sub

        Private Sub EnableTBItem(ByVal Type As String) Handles m_OrganizeWindow.EnableTBItem
            If Me.m_TB.Exists(Type) Then Me.m_TB.Item(Type).Enabled = True
        End Sub

        ''' <summary>
        ''' Brings the existing toolbar in line with the selected serie without rebuilding it. With
        ''' no series or no selected serie, everything is disabled. A serie whose m_Enabled is false
        ''' also gets a disabled toolbar after its selections are synced.
        ''' </summary>
        Private Sub UpdateTB()
            If Not ToolbarVisible Then Exit Sub
            If (Me.Series.Count <= 0) OrElse (Me.m_SelectedSerie Is Nothing) Then
                Me.DisableTB()
            Else
                If Me.MenuItem.KeyExists(Me.GUID + "ChartProps") Then Me.MenuItem.Item(Me.GUID + "ChartProps").Checked = IsOrganizeWindowEnabled()
                If Me.MenuItem.KeyExists(Me.GUID + "ChartSeries") Then
                    DirectCast(Me.MenuItem.Item(Me.GUID + "ChartSeries"), MenuButtonMenuItem).SetCaptionKey(Me.m_SelectedSerie.Caption)
                End If
                If Me.MenuItem.KeyExists(Me.GUID + "ChartRenderer") Then
                    ' GetDropDownItem looks the entry up by the renderer type. The same item
                    ' becomes both the selected entry and the one shown on the button.
                    Dim menuitem As MenuItem = DirectCast(Me.MenuItem.Item(Me.GUID + "ChartRenderer"), DropDownButtonMenuItem).GetDropDownItem(Me.m_SelectedSerie.RenderHint.Renderer.m_Type)
                    DirectCast(Me.MenuItem.Item(Me.GUID + "ChartRenderer"), DropDownButtonMenuItem).SelectedItem = menuitem
                    DirectCast(Me.MenuItem.Item(Me.GUID + "ChartRenderer"), DropDownButtonMenuItem).ButtonItem = menuitem
                End If
                Me.m_ListColorPalette.Item(Me.m_SelectedSerie.m_Colors.Palette).Selected = True
                If Not Me.m_SelectedSerie.m_Enabled Then
                    Me.DisableTB()
                Else
                    Me.EnableTB()
                End If
            End If
            Me.RaiseQueryMenuItemEnabled()
        End Sub

#End Region

#Region "MenuItem/ToolBarItem Events"

        ''' <summary>
        ''' Offers the click to the form first. Only when the form does not mark it handled does the
        ''' chart act on the key. Any exception from the actions is traced, not rethrown.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            Try
                'raise by form
                If RaiseMenuItemClick(sender) Then Exit Sub

                Select Case sender.Key
                    Case Me.GUID + "Copy"
                        Me.MenuItem.Item(Me.GUID + "Copy").Checked = True
                        Me.Copy2Clipboard()
                    Case Me.GUID + "ExcelExport"
                        Me.ExcelExport()
                    Case Me.GUID + "ChartRefresh"
                        ' Clearing the error flag that SetException sets lets RefreshData try
                        ' loading again.
                        Me.m_ChartException = False
                        Me.RefreshData()
                    Case Me.GUID + "ChartProps"
                        ' The properties button is disabled before the window is created so it
                        ' cannot be clicked twice. It is enabled again only if creation fails.
                        DisableTBItem(Me.GUID + "ChartProps")

                        ' User settings are saved before the organize window opens.
                        Me.SaveUserSettings()
                        Try
                            Me.m_OrganizeWindow = DirectCast(Me.m_Application.CreateItem(Me.m_OrganizeWindowGUID, False), ChartProps)
                        Catch ex As Exception
                            BW2Browser.Application.MsgBox(Me.Container.BusinessItem, "Can't open Runtime Properties.", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            EnableTBItem(Me.GUID + "ChartProps")
                            Exit Sub
                        End Try
                        Try
                            ' The window gets its chart reference before Show, so it can read the
                            ' chart as soon as it appears.
                            Me.m_OrganizeWindow.m_Chart = Me
                            Me.m_OrganizeWindow.Show()
                        Catch ex As Exception
                            Me.m_Portal.Trace.BW2Trace(ex, Me)
                        End Try
                    Case Me.GUID + "ChartRestoreLayout"
                        Me.RestoreLayout()
                    Case Me.GUID + "ChartSeries"
                        Try
                            Dim menubutton As MenuButtonMenuItem = DirectCast(sender, MenuButtonMenuItem)
                            ' Reuses the "SeriesMenuButton" menu if it exists, after clearing it,
                            ' so the popup always lists the current series. Entry keys are
                            ' "SerieMenuButton" plus the serie's internal name, which
                            ' m_SeriesMenuItem_OnClick parses.
                            If Me.MenuItem.Menus.KeyExists("SeriesMenuButton") Then
                                Me.m_SeriesMenuItem = Me.MenuItem.Menus.Item("SeriesMenuButton")
                                Me.m_SeriesMenuItem.Clear()
                            Else
                                Me.m_SeriesMenuItem = Me.MenuItem.Menus.Add("SeriesMenuButton")
                            End If
                            For i As Integer = 0 To Me.Series.Count - 1
                                Me.m_SeriesMenuItem.Add("SerieMenuButton" + Me.Series.Item(i).m_InternalName, Me.Series.Item(i).Caption)
                            Next
                            menubutton.ShowPopUp(Me.m_SeriesMenuItem, Me.m_TB)
                        Catch ex As Exception
                            Me.m_Portal.Trace.BW2Trace(ex, Me)
                        End Try
                    Case Me.GUID + "ChartRenderer"
                        Dim menu As DropDownButtonMenuItem = DirectCast(sender, DropDownButtonMenuItem)
                        ' The chosen entry's key is cast to a renderer type. Only a local refresh
                        ' follows, with no new data load.
                        Me.m_SelectedSerie.RenderHint.SetRenderer(CType(menu.SelectedItem.Key, ChartRenderer.Type))
                        Me.RefreshDataLocal()
                    Case Me.GUID + "ChooseTimeScale"
                        If TypeOf sender Is DropDownButtonMenuItem Then
                            ' The key holds the enum's integer as text, as set in
                            ' AddDropDownButton_ChooseTimeScale. Choosing the scale already active
                            ' does nothing.
                            Dim NewTimeAxisType As ChartAxes.Axis.X.Type = CInt(DirectCast(sender, DropDownButtonMenuItem).SelectedItem.Key)
                            If NewTimeAxisType = Me.m_Axes.m_X.m_Type Then Exit Sub

                            ' The change is first raised to the container as a
                            ' TimeScaleSettingsChanged event. The same object is then passed to
                            ' SetTimeScaleAxis, so whatever the container's handlers leave in it
                            ' is what gets applied.
                            Dim e As New Chart.TimeScaleSettingsChanged
                            e.StartDate = Me.m_TimeScale_StartDate
                            e.Style = Me.m_Style
                            e.TimeAxisType = NewTimeAxisType
                            Me.Container.RaiseControlEvent(Me, e)
                            Me.SetTimeScaleAxis(e)
                        End If
                    Case Me.GUID + "ScrollForward"
                        Me.ScrollForward()
                    Case Me.GUID + "ScrollBackward"
                        Me.ScrollBackward()
                    ' The filter keys have no GUID prefix because the database filters add those
                    ' items themselves.
                    Case "FilterBrowser"
                        Me.m_DatabaseFilters.ShowBrowser()
                    Case "SavedFilters"
                        Me.m_DatabaseFilters.SelectFilter(sender)
                    Case "ClearFilter"
                        Me.m_DatabaseFilters.ClearSelectedFilter()
                        ' After the filter is cleared, the toolbar is rebuilt to reflect the
                        ' filter state and the data is reloaded.
                        Me.ConfigureTB()
                        Me.RefreshData()
                End Select
            Catch ex As Exception
                Me.m_Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Handles clicks in the series popup. Substring(15) cuts off the 15-character
        ''' "SerieMenuButton" prefix and leaves the internal name used to look up the serie. For
        ''' example, "SerieMenuButtonS2" becomes "S2".
        ''' </summary>
        Private Sub m_SeriesMenuItem_OnClick(ByVal sender As MenuItem, ByVal Button As MouseButtons) Handles m_SeriesMenuItem.OnClick
            If Not RaiseMenuItemClick(sender) Then
                If sender.Key.StartsWith("SerieMenuButton") Then
                    Try
                        Me.SelectedSerie = Series.Item(sender.Key.Substring(15))
                    Catch ex As Exception
                        Me.m_Portal.Trace.BW2Trace(ex, Me)
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' A right click that the toolbar reports with no item shows a popup holding only the reset
        ''' layout entry.
        ''' </summary>
        Private Sub m_TB_Click(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles m_TB.Click
            If sender Is Nothing AndAlso Button = MouseButtons.Right Then
                Dim menu As New MenuBar
                menu.Add(Me.MenuItem.Item(Me.GUID + "ChartRestoreLayout"))
                menu.ShowPopUp()
            End If
        End Sub

        ''' <summary>
        ''' Reacts only to a date picker AfterClick from a toolbar whose item name is this chart's
        ''' scroll caption key. It marks the event handled and scrolls the chart to the chosen date.
        ''' </summary>
        Private Sub m_Item_ControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg) Handles m_Item.ControlEvent
            If (TypeOf sender Is ToolBar) AndAlso (TypeOf e Is Tools.DatePickerMenuItem.AfterClick) Then
                Dim ev As Tools.DatePickerMenuItem.AfterClick = DirectCast(e, Tools.DatePickerMenuItem.AfterClick)
                If ev.MenuItemName = Me.GUID + "ScrollCaption" Then
                    ev.Handled = True
                    Me.ScrollTo(ev.SelectedDate)
                End If
            End If
        End Sub

#Region "RaiseEvents"

        ''' <summary>
        ''' Asks the form, under the key "Custom", to adjust menu item enabled states. It is skipped
        ''' until the control has been shown.
        ''' </summary>
        Private Sub RaiseQueryMenuItemEnabled()
            If Me.NotYetVisible Then Exit Sub
            Dim e As New QueryMenuItemEnabled
            e.Key = "Custom"
            Me.Container.RaiseControlEvent(Me, e)
        End Sub

        ''' <summary>
        ''' Strips the GUID prefix so the form sees stable names. For example, a key of GUID +
        ''' "ChartRefresh" raises "MenuItem.ChartRefresh". Returns True only when a handler sets
        ''' Handled. Otherwise the function reaches its end and returns False.
        ''' </summary>
        Private Function RaiseMenuItemClick(ByVal Sender As Tools.MenuItem) As Boolean
            'Raise menuitemclick event by form
            Dim key As String = Sender.Key
            If key.StartsWith(Me.GUID) Then key = key.Substring(Me.GUID.Length)
            Dim e As New ControlEventArg("MenuItem." + key)
            Me.Container.RaiseControlEvent(Me, e)

            'Return is Item clicked is handled
            If e.Handled Then Return True
        End Function

#End Region

        ''' <summary>
        ''' Mirrors the chart's Enabled property onto its toolbar, except while the business item is
        ''' entering edit mode or when there is no business item.
        ''' </summary>
        Private Sub Chart_PropertyChanged(ByVal sender As Forms.Control, ByVal PropertyName As String) Handles Me.PropertyChanged
            If (Me.Container.BusinessItem IsNot Nothing) AndAlso Not Me.Container.BusinessItem.EnteringEditmode AndAlso (PropertyName = "Enabled") Then
                Me.m_TB.Enabled = Me.Enabled
                Me.m_TB.Refresh()
            End If
        End Sub

        ''' <summary>
        ''' Applies the chosen palette to the selected serie and updates the palette button's
        ''' tooltip. It returns early while AddTBColorPalette is setting the selection or when no
        ''' serie is selected.
        ''' </summary>
        Friend Sub m_ListColorPalette_SelectionChange() Handles m_ListColorPalette.SelectionChange
            '------------------------------------------------------------------------------------
            'change colors of series / wait for change of legend too
            If Me.m_IgnorePropertyChange Then Exit Sub
            If Me.m_SelectedSerie Is Nothing Then Exit Sub
            ' The legend node count is 0 when the serie has no legend or no nodes. SetColors
            ' receives it together with the palette type.
            Dim LegendNodesCount As Integer = 0
            If (Me.m_SelectedSerie.m_Legend IsNot Nothing) AndAlso (Me.m_SelectedSerie.m_Legend.m_Nodes IsNot Nothing) Then
                LegendNodesCount = Me.m_SelectedSerie.m_Legend.Count
            End If
            Me.m_SelectedSerie.m_Colors.SetColors(CType(Me.m_ListColorPalette.SelectedItem.Key, ChartSeries.Serie.Colors.Type), LegendNodesCount)

            If Me.MenuItem.KeyExists(Me.GUID + "ChartColorPalette") Then
                With Me.MenuItem.Item(Me.GUID + "ChartColorPalette")
                    ' Palettes not listed here leave the tooltip unchanged.
                    Select Case Me.m_SelectedSerie.m_Colors.Palette
                        Case ChartSeries.Serie.Colors.Type.Colorful : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteColorful")
                        Case ChartSeries.Serie.Colors.Type.HighContrast : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteHighContrast")
                        Case ChartSeries.Serie.Colors.Type.PastelShade : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPalettePastelShade")
                        Case ChartSeries.Serie.Colors.Type.ShadesRed : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteShadesRed")
                        Case ChartSeries.Serie.Colors.Type.ShadesBlue : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteShadesBlue")
                        Case ChartSeries.Serie.Colors.Type.ShadesGreen : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteShadesGreen")
                        Case ChartSeries.Serie.Colors.Type.ShadesYellow : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteShadesYellow")
                        Case ChartSeries.Serie.Colors.Type.UniBlue : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteUniBlue")
                        Case ChartSeries.Serie.Colors.Type.UniGreen : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteUniGreen")
                        Case ChartSeries.Serie.Colors.Type.UniRed : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteUniRed")
                        Case ChartSeries.Serie.Colors.Type.UniYellow : .CurrentToolTipText = Me.GetCaptionByKey("BW2ChartColorPaletteUniYellow")
                    End Select
                End With
            End If

            ' Redraws only once the control is visible. Legend and colors are reapplied only when
            ' the chart is not empty.
            If Not Me.NotYetVisible Then
                If Not Me.IsEmpty() Then Me.SetLegendAndColors()
                Me.Refresh()
            End If
        End Sub

        Private Sub m_ListSeries_SelectionChange() Handles m_ListSeries.SelectionChange
            ' Each list item's key holds the serie object itself, so it is cast directly and
            ' passed with the current edit item to SetSerie.
            Me.SetSerie(Me.m_Edititem, DirectCast(Me.m_ListSeries.SelectedItem.Key, ChartSeries.Serie))
        End Sub

        ''' <summary>
        ''' Reports a communication failure. Solution developers also see the exception text. In
        ''' interactive mode a balloon appears on the edit item's "ChartSerieSelect" control when
        ''' its host has one, otherwise on the chart itself. Non-interactive runs only set the error
        ''' state. The exception is traced in every case.
        ''' </summary>
        Private Sub DataIOException(ByVal e As Exception)
            '------------------------------------------------------------------------------------------
            Dim msg As String = Me.GetCaptionByKey("BW2CommunicationError")
            If Me.Application.Interactive Then
                If Me.IsUserSolutionDeveloper Then msg += ": " + e.Message
                Me.SetException(msg)
                If (Me.m_Edititem IsNot Nothing) AndAlso Me.m_Edititem.Host.ControlNames.ContainsKey("ChartSerieSelect") Then
                    Dim control As Control = Me.m_Edititem.Host.Control("ChartSerieSelect")
                    control.BalloonBox(msg, Me.m_txtTitleBW2Notification, "msgbox2")
                Else
                    Me.BalloonBox(msg, Me.m_txtTitleBW2Notification, "msgbox2")
                End If
            Else
                Me.SetException(msg)
            End If

            Me.m_Portal.Trace.BW2Trace(e, Me)
        End Sub

        ''' <summary>
        ''' Same reporting as DataIOException but with the load-failure caption and without the
        ''' interactive check. If the reporting itself throws, only the original exception is
        ''' traced.
        ''' </summary>
        Private Sub DataException(ByVal e As Exception)
            '--------------------------------------------------------------------------------------------
            Try
                Dim msg As String = Me.GetCaptionByKey("GridCouldNotLoadData")
                If Me.IsUserSolutionDeveloper Then
                    msg += ": " + e.Message
                End If
                Me.SetException(msg)
                If (Me.m_Edititem IsNot Nothing) AndAlso Me.m_Edititem.Host.ControlNames.ContainsKey("ChartSerieSelect") Then
                    Dim control As Control = Me.m_Edititem.Host.Control("ChartSerieSelect")
                    control.BalloonBox(msg, Me.m_txtTitleBW2Notification, "msgbox2")
                Else
                    Me.BalloonBox(msg, Me.m_txtTitleBW2Notification, "msgbox2")
                End If
            Catch
                Me.m_Portal.Trace.BW2Trace(e, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Looks up the message as a caption key and wraps it in a BW2Exception before passing it
        ''' on.
        ''' </summary>
        Private Sub SetException(ByVal Message As String, Optional ByVal Serie As ChartSeries.Serie = Nothing, Optional ByVal ShowBalloonBox As Boolean = False)
            Message = Me.GetCaptionByKey(Message)
            Dim e As New BW2Global.BW2Exception(Message)
            Me.SetException(e, Serie, ShowBalloonBox)
        End Sub

        ''' <summary>
        ''' Sets the chart's error flag, and the serie's flag when a serie is given, traces the
        ''' exception, and shows a balloon only on request. The refresh button clears the chart flag
        ''' again.
        ''' </summary>
        Private Sub SetException(ByVal e As Exception, Optional ByVal Serie As ChartSeries.Serie = Nothing, Optional ByVal ShowBalloonBox As Boolean = False)
            Me.m_ChartException = True
            If Serie IsNot Nothing Then Serie.m_ChartException = True
            Me.m_Portal.Trace.BW2Trace(e, Me)
            If ShowBalloonBox Then
                Me.BalloonBox(e.Message, Me.m_txtTitleBW2Notification, "msgbox2")
            End If
        End Sub

#End Region

#Region " ReplaceString, Filter and Group"

        ''' <summary>
        ''' Runs the container's substitutions first and then the item's. If the item step throws,
        ''' the SQL returned is the one with only the container's substitutions.
        ''' </summary>
        Private Function ReplaceSQL(ByVal SQL As String, Optional ByVal SQLConform As Boolean = True, Optional ByVal FirstPlaceReplacements As IDictionary = Nothing) As String
            '-----------------------------------------------------------------------------------------------------------------------------------------
            'Perform String Substitutions
            '----------------------------
            '<BW2Session>
            '<BW2User>
            '<BW2Solution>
            'Following substitutions are only performed for the Current Item
            '<ModelID>
            '<OwnerID>
            'Remaining substitutions are handled per control type
            '----------------------------------------------------
            SQL = Me.Container.ReplaceSQL(SQL)

            'Replace ModelID, OwnerID
            Try
                SQL = Me.m_Item.ReplaceSQL(SQL, SQLConform, FirstPlaceReplacements, False)
            Catch
            End Try

            'return
            Return SQL
        End Function

        ''' <summary>
        ''' Tries each column's comma-separated related names against the filter's space-separated
        ''' tokens. Tokens are only trimmed, so a name touching a parenthesis, such as "(cust", is
        ''' not found as a token. For example, with related names "cust" and column name
        ''' "CustomerNo", "cust = 'cust'" becomes "CustomerNo = 'cust'": the quoted literal is
        ''' matched first and returned unchanged.
        ''' </summary>
        Private Function ReplaceFilterInner(ByVal FilterSQL As String, ByVal Cols As ChartSeries.Serie.Columns) As String
            '--------------------------------------------------------------------------------------------------------------

            For colIndex As Integer = 0 To Cols.Count - 1
                Dim col As ChartSeries.Serie.Columns.Column = Cols.Item(colIndex)

                'RelatedColumns are comma seperated columnnames
                'any substitutable in the filter are in RelatedColumns are replaced by selectable Column.Name
                If col.m_RelatedColumns <> "" Then
                    ' The names are compared exactly as split, so any spaces around commas in the
                    ' list become part of the name.
                    Dim SelRelCols As String() = Split(col.m_RelatedColumns, ",")
                    For SelRelColIndex As Integer = 0 To SelRelCols.GetUpperBound(0)
                        Dim Keys As String() = Split(FilterSQL, " ")
                        For keyIndex As Integer = 0 To Keys.GetUpperBound(0)
                            If String.Compare(Keys(keyIndex).Trim(), SelRelCols(SelRelColIndex), True) = 0 Then
                                ' Returns as soon as one related column name matches a whole
                                ' space-separated token, compared without regard to case. Every
                                ' whole-word occurrence of that name outside quoted values is then
                                ' replaced, and any further related columns are not looked at. When
                                ' nothing matches, the function ends without a value and returns Nothing.
                                Return Regex.Replace(FilterSQL, "'(?:[^']|'')*'|(?<!\w)" & Regex.Escape(SelRelCols(SelRelColIndex)) & "(?!\w)", Function(m) If(m.Value.StartsWith("'"), m.Value, col.m_Name), RegexOptions.IgnoreCase)
                            End If
                        Next
                    Next
                End If
            Next

        End Function

        ''' <summary>
        ''' Tries the category axis columns first and the value axis columns second, and the first
        ''' rewrite found wins. In VB, Nothing compares equal to "", so a Nothing result from
        ''' ReplaceFilterInner falls through, and the filter is returned unchanged when neither axis
        ''' matches.
        ''' </summary>
        Private Function ReplaceFilter(ByVal FilterSQL As String, ByVal Serie As ChartSeries.Serie) As String
            '------------------------------------------------------------------------------------------------
            Dim RetValue As String = ReplaceFilterInner(FilterSQL, Serie.ColumnsCategoryAxis)
            If RetValue <> "" Then Return RetValue

            RetValue = ReplaceFilterInner(FilterSQL, Serie.ColumnsValueAxis)
            If RetValue <> "" Then Return RetValue

            Return FilterSQL
        End Function

        ''' <summary>
        ''' Turns Nothing into an empty string and trims it. It then replaces each line feed and
        ''' each carriage return separately with a space, so "a" + vbCrLf + "b" becomes "a  b" with
        ''' two spaces.
        ''' </summary>
        Private Function TrimStringSimple(ByVal text As String) As String
            '-------------------------------------------------------------
            text = If(text Is Nothing, "", text)
            text = text.Trim
            If text = "" Then
            Else
                text = Replace(text, vbLf, " ") & ""
                text = Replace(text, vbCr, " ") & ""
            End If
            Return text
        End Function

#End Region

    End Class

End Namespace
