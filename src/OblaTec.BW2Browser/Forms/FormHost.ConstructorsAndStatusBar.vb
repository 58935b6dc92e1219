' Builds and tears down a form host that lays out a business item's controls inside an outer and
' an inner picture box with splitters, bars and a navigator tree. The constructor creates every
' child control first, then binds the business item, so binding and layout can rely on them. The
' status bar is filled in one lazily created cell: a mutation-date item, optional comment, flag
' and priority menu items, and anything the control data provider adds. Menu item keys carry the
' property name and item ID separated by colons, and the click handler parses them back. HideForm
' and OnDispose release this state in a fixed order.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Caching
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.ResultDefinitions
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global.Db
Imports System.Collections.Concurrent

Namespace Forms
Partial Public Class FormHost
    Inherits Control
    Implements IScrollable

    Public Sub SetStaticItemGUID(value As String)
        m_StaticItemGUID = value
    End Sub

#Region "Member Variables"
    Friend m_IgnoreSelectionChange As Boolean = False

    ''' <summary>
    ''' Margins around the action history bar, one per side, each starting at 4.
    ''' </summary>
    Private m_ActionHistoryBarLeftBorder As Integer = 4
    Private m_ActionHistoryBarUpperBorder As Integer = 4
    Private m_ActionHistoryBarRightBorder As Integer = 4
    Private m_ActionHistoryBarLowerBorder As Integer = 4

    Private m_DefaultMinSize As Integer = 20
    ''' <summary>
    ''' Instance field initializers run in textual order, so m_DefaultMinSize is already 20 here and
    ''' both minimums start at 20.
    ''' </summary>
    Private m_SplitterMinWidth As Integer = m_DefaultMinSize
    Private m_SplitterMinHeight As Integer = m_DefaultMinSize

    ''' <summary>
    ''' Starts at OutSplitter, with no splitter pressed and none active.
    ''' </summary>
    Private m_SplitterAreaPressed As Skin.SplitterArea = OblaTec.BW2Browser.Skin.SplitterArea.OutSplitter
    Private m_HorizontalSplitterState As SplitterState = SplitterState.Normal
    Private m_HorizontalSplitterPressed As Boolean = False
    Private m_CenterSplitterPressed As Boolean = False
    Private m_VerticalSplitterState As SplitterState = SplitterState.Normal
    Private m_VerticalSplitterPressed As Boolean = False
    Private m_SplitterDockRight As Boolean = False
    Private m_SplitterDockBottom As Boolean = False
    Private m_SplitterWidth As Integer = 0
    Private m_SplitterHeight As Integer = 0
    Private m_ActiveSplitter As SplitterType = SplitterType.None

    Private m_SettingLayout As Boolean = False
    Friend m_LayoutReady As Boolean = True
    Private m_IDSourceType As IDSourceType = IDSourceType.Open


    Protected m_SetSelectedID As Boolean = False
    Private m_CurrentCaption As String = ""

    Private m_ReLayout As Boolean

    Friend m_AllowMaximize As Boolean = True
    Friend m_AllowMinimize As Boolean = True
    Friend m_AllowHide As Boolean = True
    Friend m_AllowSizeHorizontal As Boolean = True
    Friend m_AllowSizeVertical As Boolean = True
    Friend m_ShowMenu As Boolean = False
    Friend m_ShowToolBar As Boolean = False
    Friend m_ShowStatusBar As Boolean = False
    Friend m_ShowOptionalToolBar As Boolean = True
    Friend m_ShowOptionalStatusBar As Boolean = True
    Friend m_ShowNavigator As Boolean = True

    ''' <summary>
    ''' The Current_ pair and the Layout_ pair of allowed splitter features both start as Move.
    ''' </summary>
    Friend m_Current_AllowedHorizontalSplitterFeature As Skin.SplitterFeature = OblaTec.BW2Browser.Skin.SplitterFeature.Move
    Friend m_Current_AllowedVerticalSplitterFeature As Skin.SplitterFeature = OblaTec.BW2Browser.Skin.SplitterFeature.Move
    Friend m_Layout_AllowedHorizontalSplitterFeature As Skin.SplitterFeature = OblaTec.BW2Browser.Skin.SplitterFeature.Move
    Friend m_Layout_AllowedVerticalSplitterFeature As Skin.SplitterFeature = OblaTec.BW2Browser.Skin.SplitterFeature.Move


    ''' <summary>
    ''' Default form size is 400 by 300 and the minimum is 400 by 150, so the minimum limits only
    ''' the height.
    ''' </summary>
    Friend m_FormSize As Size = New Size(400, 300)
    Friend m_FormMinSize As Size = New Size(400, 150)


    ''' <summary>
    ''' Created in a field initializer, so History receives this host after MyBase.New but before
    ''' the constructor body has built any child control; OnDispose disposes it.
    ''' </summary>
    Friend m_History As History = New History(Me)
    ''' <summary>
    ''' Keys are compared case-insensitively with the invariant culture. OnDispose replaces this
    ''' dictionary with a fresh empty one instead of setting it to Nothing.
    ''' </summary>
    Private m_ControlNames As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)


    Private m_Style As Integer = FormHostStyle.Chain
    Private m_BorderSize As Integer = 0
    ''' <summary>
    ''' All three splitter thicknesses are read from the control skin once, when the host is
    ''' created.
    ''' </summary>
    Private m_HorizontalSplitterSize As Integer = Skin.ControlSkin.SplitterSize(False)
    Private m_VerticalSplitterSize As Integer = Skin.ControlSkin.SplitterSize(False)
    Private m_CenterSplitterSize As Integer = Skin.ControlSkin.SplitterSize(False)
    Private m_ArrangeOnSize As Boolean = True
    Private m_LeftOffset As Integer = 0
    Private m_ObjectLeftOffset As Integer = 200
    ''' <summary>
    ''' Configured at the end of the constructor and disposed and set to Nothing in OnDispose.
    ''' </summary>
    Private WithEvents m_Navigator As TreeView = New TreeView()
    Private m_UserSettingsSaved As Boolean = False


    Private m_RightOffset As Integer = 0
    Private m_ObjectRightOffset As Integer = PreviewPageWidth
    ''' <summary>
    ''' Index of the status bar cell that holds this host's items; -1 until FillStatusBar adds the
    ''' cell.
    ''' </summary>
    Private m_CellStatusBar As Integer = -1
    Private m_setFocusControl As String = ""
    ' Declared in FormHost.vb (As Boolean); this repeat is left out of the build.
#If FORMHOST_FIELDS_REPEATED Then
    Private m_raisingEvent = False
#End If
    Private m_NavigationElements As Hashtable = New Hashtable()
    ''' <summary>
    ''' Both splitter positions start at -1.
    ''' </summary>
    Private m_SplitterPosSetX As Integer = -1

    Private m_SplitterPosSetY As Integer = -1

    Private m_GridScrollStates As Hashtable

    ''' <summary>
    ''' PageControlCount and PageControls are keyed by Page; OnDispose clears both and then sets
    ''' them to Nothing.
    ''' </summary>
    Friend PageControlCount As Dictionary(Of Page, Integer) = New Dictionary(Of Page, Integer)()
    Friend PageControls As Dictionary(Of Page, Control) = New Dictionary(Of Page, Control)()
    ''' <summary>
    ''' Declared WithEvents so its events can be handled by this class; disposed in OnDispose.
    ''' </summary>
    Private WithEvents m_AsyncPageControlCount As AsyncGetTableConsumer = New AsyncGetTableConsumer()
    Private m_UPC_Tables As Dictionary(Of String, Table) = New Dictionary(Of String, Table)()
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Passes Nothing as the control data provider. BusinessItem is ByRef and is handed on ByRef to
    ''' the full constructor.
    ''' </summary>
    Public Sub New(ByVal Container As ControlContainer, ByRef BusinessItem As BusinessItem)

        MyClass.New(Container, BusinessItem, Nothing)
    End Sub

    Public Sub New(ByVal Container As ControlContainer, ByRef BusinessItem As BusinessItem,
                   controlDataProvider As IControlDataProvider)

        ' The base constructor must run first; field initializers such as m_History run right
        ' after it and before the rest of this body.
        MyBase.New(Container)
        ' A fixed GUID kept by the base class as the edit item identifier.
        MyBase.EditItemGUID = "77f3a236-4b40-4aad-a75b-6c0c946cfc3e"
        Me.UseMemoryBitmap = False
        Me.InhibitRefreshPaint = True

        ' m_Outer and m_Inner do not exist yet, so this call only sets m_SurfaceColor, which the
        ' center splitter and m_Draw use further down.
        SetColors()

        ' Controls are created by name through the application's control factory. The vertical
        ' scroll bar starts at 0, moves 10 per step and stays hidden.
        m_ScrollV = Application.Controls.CreateInstance("ScrollBar", Me)
        m_ScrollV.Min = 0
        m_ScrollV.ValueStep = 10
        m_ScrollV.Visible = False
        AddHandler m_ScrollV.Scroll, AddressOf m_ScrollV_Scroll


        ' Only the application's start item gets a ribbon control; every other item gets a plain
        ' ToolBar. Both are one bar high.
        If BusinessItem IsNot Nothing AndAlso BusinessItem Is Application.StartItem Then
            m_Toolbar = CType(Application.Controls.CreateInstance("Nortavex.Controls.Navigation.Ribbon", Me), OblaTec.BW2Browser.Controls.ToolBar)
            m_Toolbar.Size = New Size(0, Application.CurrentStyle.Metrics.BarHeight)
        Else
            m_Toolbar = CType(Application.Controls.CreateInstance("ToolBar", Me), OblaTec.BW2Browser.Controls.ToolBar)
            m_Toolbar.Size = New Size(0, Application.CurrentStyle.Metrics.BarHeight)
        End If

        m_Toolbar.Visible = False

        ' The start bar is two bar heights tall and starts hidden.
        m_StartBar = CType(Application.Controls.CreateInstance("StartBar", Me), OblaTec.BW2Browser.Controls.StartBar)
        m_StartBar.Size = New Size(0, (Application.CurrentStyle.Metrics.BarHeight * 2))
        m_StartBar.Visible = False

        m_StatusBar = CType(Application.Controls.CreateInstance("ToolBar", Me), OblaTec.BW2Browser.Controls.ToolBar)
        m_StatusBar.Size = New Size(0, Application.CurrentStyle.Metrics.BarHeight)
        m_StatusBar.ToolBarItemsLocation = OblaTec.BW2Browser.Skin.ToolBarItemsLocation.Left
        ' For the start item the skin can override the status bar: a ForceStatusBarSize above 0
        ' fixes its height, and the item location always comes from the skin.
        If BusinessItem IsNot Nothing AndAlso BusinessItem Is Application.StartItem Then
            If Me.Skin.FormSkin.ForceStatusBarSize > 0 Then
                m_StatusBar.IsForceStatusBarSize = True
                m_StatusBar.Size = New Size(0, Me.Skin.FormSkin.ForceStatusBarSize)
            End If
            m_StatusBar.ToolBarItemsLocation = Me.Skin.FormSkin.ToolBarItemsLocation
        End If
        m_StatusBar.BarPosition = OblaTec.BW2Browser.Controls.ToolBarPosition.Bottom
        m_StatusBar.DrawCaptions = OblaTec.BW2Browser.Controls.ToolBar.DrawCaptionStyle.All
        m_StatusBar.Visible = False

        ' The action history bar is two bar heights tall and is named "ActionHistory".
        m_ActionHistoryBar = CType(Application.Controls.CreateInstance("ActionHistoryBar", Me), ActionHistoryBar)
        m_ActionHistoryBar.Size = New Size(0, (Application.CurrentStyle.Metrics.BarHeight * 2))
        m_ActionHistoryBar.Visible = False
        m_ActionHistoryBar.m_Name = "ActionHistory"

        ' The inner box sits at 0,0 inside the outer box, which is placed at this host's position.
        ' Both take the container's back color here, not the surface color; SetColors repaints
        ' them later on a design style change.
        m_Outer = New BW2PictureBox
        m_Outer.Location = Me.Position
        m_Outer.Visible = False
        m_Inner = New BW2PictureBox
        m_Inner.Location = New Point(0, 0)
        m_Outer.Controls.Add(m_Inner)
        m_Outer.BackColor = Container.Backcolor
        m_Inner.BackColor = Container.Backcolor

        ' From now on every back color change of the inner box is copied to the outer box.
        AddHandler m_Inner.BackColorChanged, AddressOf SyncOuterInner

        ' In edit mode the outer box is not added to the container, and the toolbar stays hidden.
        If Not Container.Editmode Then
            Container.AddBox(m_Outer)
        End If

        If Container.Editmode Then
            m_Toolbar.Visible = False
        End If

        m_CenterSplitter = New BW2PictureBox
        m_HorizontalSplitter = New BW2PictureBox
        m_VerticalSplitter = New BW2PictureBox

        ' The center splitter moves both ways, the vertical splitter up and down, and the
        ' horizontal splitter left and right.
        m_CenterSplitter.Cursor = Cursors.SizeAll
        m_VerticalSplitter.Cursor = Cursors.SizeNS
        m_HorizontalSplitter.Cursor = Cursors.SizeWE

        m_CenterSplitter.BackColor = m_SurfaceColor

        ' m_Draw paints with the surface color and m_PictureBoxDraw with the container's back
        ' color; both skip the memory bitmap.
        m_Draw = New Drawing(m_SurfaceColor)
        m_Draw.UseMemBitmap = False

        m_PictureBoxDraw = New Drawing(Container.Backcolor)
        m_PictureBoxDraw.UseMemBitmap = False
        m_PictureBoxDraw.BaseColor = Container.Backcolor

        m_Inner.Controls.Add(m_CenterSplitter)
        m_Inner.Controls.Add(m_HorizontalSplitter)
        m_Inner.Controls.Add(m_VerticalSplitter)

        ' SetBusinessItem runs only after all child controls, splitters and drawing helpers exist.
        SwitchFrames()
        Me.SetBusinessItem(BusinessItem, controlDataProvider)

        ' When no business item ends up bound, one resize pass still lays out the empty host.
        If m_BusinessItem Is Nothing Then Me.OnResize(Position, Size)
        ' The navigator is a bare tree: no tab stop, no plus/minus signs, no lines, no scrolling,
        ' and its selection is hidden.
        m_Navigator.TabStop = False
        m_Navigator.ShowPlusMinus = False
        m_Navigator.ShowLines = False
        m_Navigator.Scrollable = False
        m_Navigator.HideSelection = True

        ' m_Style starts as Chain. Any exception in this setup is swallowed by the empty Catch,
        ' which can leave the navigator only partly set up.
        If m_Style = FormHostStyle.Chain Then
            Try
                m_Navigator.Visible = False
                m_Outer.Controls.Add(m_Navigator)
                m_Navigator.BackColor = Me.Container.App.CurrentStyle.Colors.GetColor("Surface")
                m_Navigator.BorderStyle = BorderStyle.None
                m_Navigator.ImageList = New ImageList
                m_Navigator.ImageList.ColorDepth = ColorDepth.Depth32Bit
                If Me.Container.BusinessItem IsNot Nothing Then
                    ' Icons are added in the order collapsed, expanded, collapsed, giving image
                    ' indexes 0, 1 and 2. The list stays empty when the container has no business
                    ' item.
                    m_Navigator.ImageList.Images.Add(Me.Container.BusinessItem.GetIcon("ContainerCollapsed"))
                    m_Navigator.ImageList.Images.Add(Me.Container.BusinessItem.GetIcon("ContainerExpanded"))
                    m_Navigator.ImageList.Images.Add(Me.Container.BusinessItem.GetIcon("ContainerCollapsed"))
                End If
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Hiding is refused while an extended host shows modal forms. A failure to deactivate the
    ''' chain is rethrown and stops the hide, but a failing OnHide on the provider is only traced.
    ''' </summary>
    Public Sub HideForm()
        Dim isExtendedFormHost As Boolean = TypeOf Me Is ExtendedFormHost
        If isExtendedFormHost AndAlso CType(Me, ExtendedFormHost).m_ModalItems.Count > 0 Then Throw New Exception("cannot hide while modal forms are visible")

        Try
            DeActivateChain()
        Catch ex As Exception
            Throw New BW2Exception("unable to inactivate activecontrol", ex)
        End Try

        Try
            If m_controlDataProvider IsNot Nothing Then m_controlDataProvider.OnHide()
        Catch ex As Exception
            TraceError(ex)
        End Try

        If (isExtendedFormHost) Then
            CType(Me, ExtendedFormHost).HideForm()
        End If

        If Me.Editmode Then
            Me.SetEditmode(False)
        End If

        ' An extended host is disposed; any other host is only cleared.
        If isExtendedFormHost Then
            Me.Dispose()
        Else
            Me.Clear()
        End If
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Updates are suspended while the bar is rebuilt, and the Finally resumes them even if a step
    ''' throws. m_controlDataProvider must be set before this is called.
    ''' </summary>
    Public Sub FillStatusBar()
        Try
            StatusBar.SuspendUpdate()

            ' The cell is added once; later calls empty it and refill it, so items do not pile up
            ' across calls.
            If m_CellStatusBar < 0 Then
                m_CellStatusBar = StatusBar.AddCell(False)
                StatusBar.Cell(m_CellStatusBar).RenderStyle = OblaTec.BW2Browser.Controls.ToolBarCellStyle.None
            ElseIf StatusBar.Cell(m_CellStatusBar) IsNot Nothing Then
                StatusBar.Cell(m_CellStatusBar).Clear()
            End If

            ' The mutation-date item needs a stored item; a provider ID of 0 skips it.
            If m_controlDataProvider.ID <> 0 Then
                AddMutationMenuItem()
            End If

            m_controlDataProvider.UpdateStatusBar(Me)

            StatusBar.Visible = True
        Finally
            StatusBar.ResumeUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Find-or-create by key: the click handler is attached only when the item is first created, so
    ''' refilling the bar never attaches a second handler.
    ''' </summary>
    Private Sub AddMutationMenuItem()
        Dim mutationMenuItem As MenuItem = m_controlDataProvider.Menus.FindMenuItem("Item_MutationDate")
        If mutationMenuItem Is Nothing Then

            mutationMenuItem = m_controlDataProvider.Menus.Add("Item_MutationDate", "", "edit_history", "")
            AddHandler mutationMenuItem.OnClick, AddressOf ShowMutationHistoryOnMenuItemClick
        End If

        ' The tooltip has two lines, creation date and last modification date, each formatted by
        ' FormatDate.
        Dim tooltip As String = Me.GetCaptionByKey("Created") & ": " & FormatDate(CDate(Me.BusinessItem.Properties("Item_CreationDate").Value))
        tooltip &= vbCrLf & Me.GetCaptionByKey("LastModified") & ": " & FormatDate(CDate(Me.BusinessItem.Properties("Item_MutationDate").Value))
        mutationMenuItem.CurrentToolTipText = tooltip

        AddStatusBarItem(mutationMenuItem, False)
    End Sub


    ''' <summary>
    ''' Uses calendar days only: a value from yesterday at 23:59 gives deltaDays 1 ("Yesterday")
    ''' even if it was only minutes ago. Today's date omits the weekday. Any other date starts with
    ''' the short weekday name, and a caption is appended when a key was chosen.
    ''' </summary>
    Private Function FormatDate(dateValue As DateTime) As String
        Dim formattedDate As String = dateValue.ToString("dd.MM.yyyy HH:mm")
        Dim deltaDays As Integer
        Dim consoleLanguageKey As String

        Dim diff As TimeSpan = DateTime.Today - dateValue.Date
        deltaDays = diff.Days

        consoleLanguageKey = String.Empty

        ' Cases are tested in order, so -3 hits "ThisWeek" before "Case Is < 0" and only values
        ' below -7 become "Future". Anything above 31 gets no key. Example: deltaDays 10 gives
        ' "ddd, dd.MM.yyyy HH:mm" followed by the "LastMonth" caption in parentheses.
        Select Case deltaDays
            Case 0
                consoleLanguageKey = "Today"
            Case 1
                consoleLanguageKey = "Yesterday"
            Case 2 To 7
                consoleLanguageKey = "LastWeek"
            Case 8 To 31
                consoleLanguageKey = "LastMonth"
            Case -7 To -1
                consoleLanguageKey = "ThisWeek"
            Case Is < 0
                consoleLanguageKey = "Future"
        End Select

        formattedDate = (If(deltaDays = 0, String.Empty, dateValue.ToString("ddd, "))) & formattedDate

        If Not String.IsNullOrEmpty(consoleLanguageKey) Then
            Return String.Format("{0} ({1})", formattedDate, GetCaptionByKey(consoleLanguageKey))
        End If

        Return formattedDate
    End Function

    ''' <summary>
    ''' Opens a fixed business object with Runtime_Item_ID set to the current provider ID.
    ''' </summary>
    Private Sub ShowMutationHistoryOnMenuItemClick(ByVal sender As MenuItem, ByVal b As System.Windows.Forms.MouseButtons)
        Dim muHisBo As BusinessItem = BusinessItem.CreateItem("fc31cc6e-dca4-4088-a5d1-d44518685022", False)
        muHisBo.Properties("Runtime_Item_ID").Value = m_controlDataProvider.ID
        muHisBo.Show()
    End Sub


    ''' <summary>
    ''' Same find-or-create pattern as the mutation-date item, but this one is added with its
    ''' caption shown.
    ''' </summary>
    Public Sub AddCommentMenuItem()
        Dim mutationMenuItem As MenuItem = m_controlDataProvider.Menus.FindMenuItem("ItemComments")
        If mutationMenuItem Is Nothing Then
            mutationMenuItem = m_controlDataProvider.Menus.Add("ItemComments", "comments", "comments", "")
            AddHandler mutationMenuItem.OnClick, AddressOf ShowCommentsOnMenuItemClick
        End If

        AddStatusBarItem(mutationMenuItem, True)
    End Sub

    ''' <summary>
    ''' Does nothing until AddCommentMenuItem has created the item. A count of 0 shows only the
    ''' caption, and 3 shows "(3) " before it.
    ''' </summary>
    Public Sub UpdateCountOfComments(ByVal commentCount As Integer)
        Dim mutationMenuItem As MenuItem = m_controlDataProvider.Menus.FindMenuItem("ItemComments")
        If mutationMenuItem IsNot Nothing Then
            If commentCount = 0 Then
                mutationMenuItem.CurrentCaption = String.Format("{0}", GetCaptionByKey("comments"))
            Else
                mutationMenuItem.CurrentCaption = String.Format("({0}) {1}", commentCount, GetCaptionByKey("comments"))
            End If
        End If
    End Sub


    Private Sub ShowCommentsOnMenuItemClick(ByVal sender As MenuItem, button As MouseButtons)
        ' Comments belong to a stored item, so an unsaved one (ID 0) only gets the save message.
        If (m_controlDataProvider.ID = 0) Then
            BusinessItem.ShowInformation(Of IInteractive)("NeedToSaveMessage", "Prime", True, Nothing)
            Return
        End If


        Dim muHisBo As BusinessItem = BusinessItem.CreateItem("a13e102c-1d8c-4cd3-909a-34c445d3832b", False)
        muHisBo.Properties("Runtime_Item_ID").Value = m_controlDataProvider.ID
        muHisBo.Show()
    End Sub

    Public Sub AddFlagPropertyMenuItem()
        ' The same GUID is used for the menu key, the "(none)" picture and the provider that lists
        ' the selectable IDs. The priority item below follows the same pattern.
        Dim mutationMenuItem As MenuItem = InitPropertyMenuItem("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8", "_Flag_Dimension_ID", "GetFlagPropertyName", New ActiveDimensionPropertyMenuItemProvider("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8"))
        AddStatusBarItem(mutationMenuItem, False)
    End Sub

    Public Sub AddPriorityPropertyMenuItem()
        Dim mutationMenuItem As MenuItem = InitPropertyMenuItem("1a0c591f-1cdf-4543-a4d4-601d26dadc36", "_Priority_Dimension_ID", "GetPriorityPropertyName", New ActiveDimensionPropertyMenuItemProvider("1a0c591f-1cdf-4543-a4d4-601d26dadc36"))
        AddStatusBarItem(mutationMenuItem, False)
    End Sub

    ''' <summary>
    ''' When several properties match, the one with the shortest name wins; names of 20 and 25
    ''' characters yield the 20-character one. Returns Nothing when none match or when anything
    ''' throws (the error is logged), and AddStatusBarItem then skips it.
    ''' </summary>
    Private Function InitPropertyMenuItem(boguid As String, propertyNameEnding As String, promptPropNameKey As String, menuItemProvider As IPropertyMenuItemProvider) As MenuItem

        Try
            Dim properties = BusinessItem.FindProperties(propertyNameEnding)
            Dim flagDimensionProp = properties.OrderBy(Function(pr) pr.Name.Length).FirstOrDefault()

            If flagDimensionProp Is Nothing Then
                Return Nothing
            End If

            ' Key layout "ItemProperty:<property>:<guid>" matches the one AddMenuItemForProperty
            ' creates, so an existing item is reused and only reconfigured.
            Dim flagMenuItem As MenuItem = m_controlDataProvider.Menus.FindMenuItem(String.Format("ItemProperty:{0}:{1}", flagDimensionProp.Name, boguid))
            If flagMenuItem Is Nothing Then flagMenuItem = AddMenuItemForProperty(flagDimensionProp, boguid, menuItemProvider)

            ConfigureMenuItem(flagDimensionProp, flagMenuItem)
            Return flagMenuItem
        Catch ex As Exception
            m_controlDataProvider.Portal.Trace.Log(ex, Me)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' A value of 0 keeps the current caption, tooltip and picture (for a new item, "(none)"). A
    ''' read-only property disables the item.
    ''' </summary>
    Private Sub ConfigureMenuItem(prop As BusinessProperty, menuItem As MenuItem)
        Dim propval As Long = prop.ValueAsInt64
        If propval <> 0 Then
            menuItem.CurrentCaption = m_controlDataProvider.Portal.Cache.GetItemTextMedium(propval)
            menuItem.CurrentToolTipText = menuItem.CurrentCaption
            menuItem.PictureID = m_controlDataProvider.Portal.Cache.GetItemTextPictureName(propval)
        End If
        menuItem.Enabled = Not prop.ReadOnly
    End Sub

    ''' <summary>
    ''' Entries are sorted by their drop-down text. A property that does not require a value first
    ''' gets an empty-caption entry keyed with -1 and the GUID, which clears the value.
    ''' </summary>
    Private Function AddMenuItemForProperty(prop As BusinessProperty, boguid As String, menuItemProvider As IPropertyMenuItemProvider) As MenuItem
        Dim flagMenuItem As MenuItem = Nothing
        Dim boInf As BusinessObjectInfo = m_controlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(boguid)
        flagMenuItem = m_controlDataProvider.Menus.Add(String.Format("ItemProperty:{0}:{1}", prop.Name, boguid), "(none)", boInf.PictureKey, "(none)")


        Dim orderedIDs = (From id As Long In menuItemProvider.GetItemIds() Order By m_controlDataProvider.Portal.Cache.GetItemTextDropDown(id)).ToArray()

        If prop.RequiresValue = False Then
            Dim mi As MenuItem = flagMenuItem.Add(String.Format("ItemProperty:{0}:{1}:{2}", prop.Name, "-1", boguid), String.Empty)
            AddHandler mi.OnClick, AddressOf ChangePropertyMenuItem
        End If

        For i = 0 To orderedIDs.Length - 1
            ' Regular entry keys have three parts, "ItemProperty:<property>:<id>", without the
            ' GUID.
            Dim mi As MenuItem = flagMenuItem.Add(String.Format("ItemProperty:{0}:{1}", prop.Name, orderedIDs(i)), m_controlDataProvider.Portal.Cache.GetItemTextMedium(orderedIDs(i)), m_controlDataProvider.Portal.Cache.GetItemTextPictureName(orderedIDs(i)), "")
            AddHandler mi.OnClick, AddressOf ChangePropertyMenuItem
        Next
        Return flagMenuItem
    End Function

    ''' <summary>
    ''' Splitting on ":" assumes the property name contains no colon. With
    ''' "ItemProperty:&lt;property&gt;:42", part 1 is the name and part 2 is 42. Part 3 (the GUID)
    ''' exists only for the -1 clear entry and restores the "(none)" picture. The chosen entry's
    ''' caption, tooltip and picture are copied to the parent item; errors are logged.
    ''' </summary>
    Private Sub ChangePropertyMenuItem(sender As MenuItem, button As MouseButtons)
        Try
            Dim values As String() = sender.Key.Split(New Char() {":"c})
            Dim propName As String = values(1)
            Dim id As Int64 = Convert.ToInt64(values(2))
            If id = -1 Then
                Me.BusinessItem.FindProperty(propName).ManagedValue = Nothing
                Dim boInfo As BusinessObjectInfo = m_controlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(values(3))
                sender.Parent.CurrentCaption = Me.GetCaptionByKey("(none)")
                sender.Parent.CurrentToolTipText = sender.Parent.CurrentCaption
                sender.Parent.PictureID = boInfo.PictureKey
            Else

                Me.BusinessItem.FindProperty(propName).ManagedValue = id
                sender.Parent.CurrentCaption = sender.CurrentCaption
                sender.Parent.CurrentToolTipText = sender.CurrentToolTipText
                sender.Parent.PictureID = sender.PictureID
            End If
        Catch ex As Exception
            m_controlDataProvider.Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is ignored. Items go into m_CellStatusBar, so FillStatusBar must have created that
    ''' cell first.
    ''' </summary>
    Public Sub AddStatusBarItem(ByVal item As MenuItem, Optional ByVal showCaption As Boolean = False)
        If (item IsNot Nothing) Then
            StatusBar.Add(item, showCaption, m_CellStatusBar)
        End If
    End Sub


    ''' <summary>
    ''' Hinzufügen eines Trennzeichens auf die Statusleiste
    ''' </summary>
    Public Sub AddStatusBarSeparator()
        ' Uses the same cell index as AddStatusBarItem.
        StatusBar.AddSeparator(m_CellStatusBar)
    End Sub

    ''' <summary>
    ''' The null checks are needed because the constructor calls this before m_Outer and m_Inner
    ''' exist.
    ''' </summary>
    Private Sub SetColors()
        Me.m_SurfaceColor = Me.Application.CurrentStyle.Colors.GetColor("Surface")

        If Me.m_Outer IsNot Nothing Then
            Me.m_Outer.BackColor = Me.m_SurfaceColor
        End If

        If Me.m_Inner IsNot Nothing Then
            Me.m_Inner.BackColor = Me.m_SurfaceColor
        End If
    End Sub
    ''' <summary>
    ''' Shared handler that forwards the wheel delta to whatever control is recorded in
    ''' m_MouseOverControl, and does nothing when none is.
    ''' </summary>
    Public Shared Sub MouseOverControlMouseWheel(sender As Object, e As MouseEventArgs)
        If m_MouseOverControl IsNot Nothing Then
            Call m_MouseOverControl.MouseWheel(e.Delta, sender)
        End If
    End Sub

    Private Sub SyncOuterInner(sender As Object, e As EventArgs)
        Try
            If Me.m_Outer IsNot Nothing AndAlso Me.m_Inner IsNot Nothing Then
                m_Outer.BackColor = m_Inner.BackColor
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Colors are refreshed before the base handler runs. The style change is then passed to the
    ''' container, or, when there is none, to each non-null entry of m_Containers.
    ''' </summary>
    Public Overrides Sub OnDesignStyleChanged()
        SetColors()
        MyBase.OnDesignStyleChanged()
        If Me.Container IsNot Nothing Then
            Me.Container.OnDesignStyleChanged()
        ElseIf Me.m_Containers IsNot Nothing Then
            For Each box As ControlContainer In Me.m_Containers
                If box IsNot Nothing Then
                    box.OnDesignStyleChanged()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' On Error Resume Next skips any failing statement, so one failed release does not stop the
    ''' rest of the teardown.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        On Error Resume Next

        If Not m_StatusBar Is Nothing Then
            m_StatusBar.Dispose()
            m_StatusBar = Nothing
        End If

        If Not m_StartBar Is Nothing Then
            m_StartBar.Dispose()
            m_StartBar = Nothing
        End If

        If Not m_PictureBoxDraw Is Nothing Then
            m_PictureBoxDraw.Dispose()
        End If
        m_PictureBoxDraw = Nothing

        m_NextActiveControl = Nothing
        m_ActiveControl = Nothing

        m_Navigator.Dispose()
        m_Navigator = Nothing

        If m_NavigationElements IsNot Nothing Then
            m_NavigationElements.Clear()
            m_NavigationElements = Nothing
        End If

        m_ControlNames = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)

        If Me.Editmode Then
            Me.SetEditmode(False)
        End If

        ' User settings are written while m_BusinessItem is still set. Only a plain host closes
        ' its business item; an extended host leaves it open.
        If m_BusinessItem IsNot Nothing Then
            WriteUserSettings()
            If Not TypeOf Me Is ExtendedFormHost Then
                m_BusinessItem.Close()
            End If
        End If

        If Not m_ChainContainers Is Nothing Then
            m_ChainContainers.Dispose()
        End If

        Dim intIndex As Integer

        If Not m_Containers Is Nothing Then
            For intIndex = 0 To m_Containers.GetUpperBound(0)
                m_Containers(intIndex).Dispose()
            Next
        End If

        m_controlDataProvider = Nothing
        m_BusinessItem = Nothing

        m_CenterSplitter.Dispose()
        m_CenterSplitter = Nothing
        m_HorizontalSplitter.Dispose()
        m_HorizontalSplitter = Nothing
        m_VerticalSplitter.Dispose()
        m_VerticalSplitter = Nothing

        m_Draw.Dispose()
        m_Draw = Nothing

        If Not Me.m_Boxes Is Nothing Then
            For intIndex = 0 To Me.m_Boxes.GetUpperBound(0)

                If Not Me.m_Boxes(intIndex) Is Nothing Then
                    Me.m_Boxes(intIndex).Dispose()
                End If
            Next
        End If

        Me.m_Inner.Dispose()
        Me.m_Inner = Nothing
        ' The outer box is removed from the container before it is disposed.
        Me.Container.RemoveBox(Me.m_Outer)

        Me.m_Outer.Dispose()
        Me.m_Outer = Nothing

        Me.m_History.Dispose()
        Me.m_History = Nothing

        PageControlCount.Clear()
        PageControlCount = Nothing

        Me.PageControls.Clear()
        Me.PageControls = Nothing

        m_UPC_Tables = Nothing

        If m_AsyncPageControlCount IsNot Nothing Then
            m_AsyncPageControlCount.Dispose()
        End If
        m_AsyncPageControlCount = Nothing

        MyBase.OnDispose()
    End Sub


    ''' <summary>
    ''' ArrangeHost resizes and then arranges; DoResize below only resizes, both using the current
    ''' position and size.
    ''' </summary>
    Public Sub ArrangeHost()
        Me.OnResize(Position, Size)
        Arrange()
    End Sub

    Public Sub DoResize()
        Me.OnResize(Position, Size)
    End Sub


#End Region
End Class
End Namespace
