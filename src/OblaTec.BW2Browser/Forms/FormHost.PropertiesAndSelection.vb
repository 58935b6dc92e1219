' Provides the host's layout properties, name-based lookups of registered controls and containers,
' XML export of the layout, and the shared designer state for selection, focus, active container
' and clipboard. Selection flows through SelectedControl, which hands Ctrl/Shift clicks to
' AddToMultiSelect, repaints the old and new selection and loads the new one into m_EditItem.
' Focus is negotiated in two stages: FocusControl asks the owning host's ActiveControl to switch,
' and ActiveControl lets the current control veto through DoLeave and the target through DoEnter.
' The selection, focus, active container, multi-select container and clipboard fields are used
' from Shared members, so one set of them serves all hosts. Cut, Copy and Delete always act on
' whatever SelectedControl currently holds.
Imports System.Xml

Namespace Forms

Partial Public Class FormHost
    Inherits Control

    ' control menu
    '# indicates wether we want to show the toolbar or not
    '# the default Size of a window (in pixels)
    '# the minimum Size the window can be (in pixels)

    '# reference controlcontainers -> control
    '# layoutstyle

    Public Property Style() As Integer
        Get
            Return m_Style
        End Get
        Set(ByVal Value As Integer)
            ' Only a real change does anything: the frames are switched first, and then the outer
            ' and inner resize handlers are called directly with empty EventArgs so that both
            ' frames are sized for the new style.
            If m_Style <> Value Then
                m_Style = Value
                SwitchFrames()
                m_Outer_Resize(m_Outer, New EventArgs())
                m_Inner_Resize(m_Inner, New EventArgs())
            End If
        End Set
    End Property

    Public ReadOnly Property PatternGUID() As String
        Get
            ' Stays Nothing when no pattern is attached, so callers get Nothing rather than an
            ' exception.
            Dim retval As String = Nothing
            If m_Pattern IsNot Nothing Then
                retval = m_Pattern.GUID
            End If
            Return retval
        End Get
    End Property

    Public ReadOnly Property FirstContainer() As Container
        Get
            Return m_ChainContainers.FirstContainer
        End Get
    End Property

    Friend ReadOnly Property Containers() As Containers
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_ChainContainers
        End Get
    End Property

    Public Function GetContainers() As ControlContainer()
        ' The array is sized for every registered entry, filled only with ControlContainer
        ' entries, then trimmed to the count found. For example, 5 entries of which 2 are
        ' containers give a 5-slot array cut to 2. With no containers it ends as a zero-length
        ' array.
        Dim clonearray(m_ControlNames.Count - 1) As ControlContainer
        Dim i As Integer
        For Each tmp In m_ControlNames
            If TypeOf tmp.Value Is ControlContainer Then
                clonearray(i) = CType(tmp.Value, ControlContainer)
                i += 1
            End If
        Next
        ReDim Preserve clonearray(i - 1)
        Return clonearray
    End Function

    Public ReadOnly Property ControlContainers() As ControlContainer()
        Get
            ' Returns the field itself rather than a copy, so changes made by callers to the
            ' elements affect the host.
            Return m_Containers
        End Get
    End Property

    Public Sub SavePatterns()
        ' In chain style the top-level containers form a linked list followed through
        ' NextContainer. Other styles keep them in the m_Containers array.
        If m_Style = FormHostStyle.Chain Then
            Dim c As Container = m_ChainContainers.FirstContainer
            Do While c IsNot Nothing
                SavePatternsRecursive(c)
                c = c.NextContainer
            Loop
        Else
            For i As Integer = 0 To m_Containers.GetUpperBound(0)
                If m_Containers(i).Pattern IsNot Nothing Then
                    m_Containers(i).SavePattern()
                End If
            Next
        End If
    End Sub

    Private Sub SavePatternsRecursive(ByVal c As Container)
        ' A container that has a pattern saves it and its children are not visited. Only
        ' containers without a pattern pass the walk down to their children.
        If c.Pattern IsNot Nothing Then
            c.SavePattern()
        Else
            c = c.FirstChild
            Do While c IsNot Nothing
                SavePatternsRecursive(c)
                c = c.NextContainer
            Loop
        End If
    End Sub
    Public Function GetBrowseLayoutXML() As String
        ' Without any control containers there is nothing to export, so the result is an empty
        ' string rather than an XML document.
        If ControlContainers Is Nothing Then
            Return ""
        End If
        Dim stringWriter As New IO.StringWriter()
        Using writer As New XmlTextWriter(stringWriter)
            writer.Indentation = 2
            writer.IndentChar = " "c
            writer.Formatting = Formatting.Indented
            ' The declaration is written as raw text, so it states UTF-8 even though the
            ' StringWriter underneath reports UTF-16.
            writer.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
            writer.WriteStartElement("BW2BrowseLayout")
            ' The root carries the user-chosen size of the host returned by GetFormHost, not the
            ' current control size.
            writer.WriteAttributeString("Width", CStr(GetFormHost.m_UserSize.Width))
            writer.WriteAttributeString("Height", CStr(GetFormHost.m_UserSize.Height))

            ' The BrowseLayout and HadExportedFormHost flags travel in the context to the
            ' exporters called below, and page numbering starts at 1.
            Dim needContext As New BusinessObjects.ExportContext
            needContext.PageUniqueNumber = 1
            needContext.CustomData(("BrowseLayout")) = True
            needContext.CustomData(("HadExportedFormHost")) = True
            ' Only the first control container is exported. Any further containers in the array do
            ' not appear in the browse layout.
            ControlContainers(0).ExportLayout(writer, needContext)

            writer.WriteEndElement()
            Return stringWriter.ToString
        End Using
    End Function
    ''' <summary>
    ''' Same framing as GetBrowseLayoutXML, but under a BW2Layout root. The whole host exports
    ''' itself with a fresh context that has no custom flags.
    ''' </summary>
    Public Function GetLayoutXML() As String
        Dim stringWriter As New IO.StringWriter
        Using writer As New XmlTextWriter(stringWriter)

            writer.Indentation = 2
            writer.IndentChar = " "c
            writer.Formatting = Formatting.Indented
            writer.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
            writer.WriteStartElement("BW2Layout")

            Dim needContext As New BusinessObjects.ExportContext()
            needContext.PageUniqueNumber = 1
            ExportLayout(writer, needContext)

            writer.WriteEndElement()
            Return stringWriter.ToString
        End Using
    End Function
    Friend Shared Property ControlToAdd() As String
        Get
            Return m_ControlToAdd
        End Get
        Set(ByVal Value As String)
            ' The values "Container" and "ChildContainer" are never stored. They act at once on
            ' the current selection, and if no branch applies the stored value is simply left
            ' unchanged.
            If Value = "Container" Then
                ' hier moeten we letten sinds hij constant deze Value aan de main browsewindow zet
                If TypeOf m_SelectedControl Is ExtendedFormHost Then
                    ' A chain-style host that is itself selected gets a new top-level container
                    ' appended.
                    If CType(m_SelectedControl, FormHost).Style = FormHostStyle.Chain Then
                        CType(m_SelectedControl, FormHost).Containers.Add()
                        Exit Property
                    End If
                ElseIf TypeOf m_SelectedControl Is Container Then
                    If CType(m_SelectedControl, Container).Host.Style = FormHostStyle.Chain Then
                        ' A selected container in a chain-style host passes itself to Add, so the
                        ' new container is created relative to it.
                        CType(m_SelectedControl, Container).Containers.Add(CType(m_SelectedControl, Container))
                        Exit Property
                    End If
                End If
            ElseIf Value = "ChildContainer" Then
                ' A child container is only added when the selection is a Container. A selected
                ' chain-style host is excluded outright.
                If Not (TypeOf m_SelectedControl Is ExtendedFormHost AndAlso CType(m_SelectedControl, ExtendedFormHost).Style = FormHostStyle.Chain) Then
                    If TypeOf m_SelectedControl Is Container Then
                        CType(m_SelectedControl, Container).Containers.AddChild(CType(m_SelectedControl, Container))
                        Exit Property
                    End If
                End If
            Else
                ' Any other value is kept until the next control is placed.
                m_ControlToAdd = Value
            End If
        End Set
    End Property

    Default Public ReadOnly Property Control(ByVal Name As String) As Control
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' Unknown names return Nothing. An entry that is not a Control makes the CType cast
            ' throw InvalidCastException.
            If m_ControlNames.ContainsKey(Name) Then
                Return CType(m_ControlNames(Name), Control)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ControlContainer(ByVal Name As String) As ControlContainer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' Same lookup as the default indexer, but the cast to ControlContainer throws if the
            ' entry has another type.
            If m_ControlNames.ContainsKey(Name) Then
                Return CType(m_ControlNames(Name), ControlContainer)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Overloads ReadOnly Property Container(ByVal Name As String) As Container
        Get
            Dim tmp As Object = Nothing
            ' TryGetValue does the lookup once. DirectCast then requires the stored object to
            ' really be a Container.
            If m_ControlNames.TryGetValue(Name, tmp) Then
                Return DirectCast(tmp, Container)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Visibility of container might be changed in designer, but not in business code yet.
    ''' here we can switch visibility but also do our checks on possible null references.
    ''' </summary>
    ''' <remarks>Subscripting code should avoid Container-access at compile time (option strict fails otherwize).</remarks>
    Public Sub TryChangeContainerVisibility(ByVal name As String, ByVal visible As Boolean)
        ' Names that are not registered are ignored, so calling code can switch visibility without
        ' checking the name first.
        Dim tmp = Me.Container(name)
        If tmp IsNot Nothing Then
            tmp.Visible = visible
        End If
    End Sub

    Public ReadOnly Property Page(ByVal ContainerName As String, ByVal PageName As String) As Page
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' The wildcard searches only the top-level chain of containers, in order, and returns
            ' the first page with that name. Child containers are not searched.
            If ContainerName = "*" Then
                Dim cc As Container = Me.FirstContainer
                Do While cc IsNot Nothing
                    If cc.Pages.Exists(PageName) Then
                        Dim pg As Page = cc.Pages(PageName)
                        If pg IsNot Nothing Then
                            Return pg
                        End If
                    End If
                    cc = cc.NextContainer
                Loop
            End If

            ' If the wildcard finds nothing, the code falls through to the ordinary lookup with
            ' "*" as the container name.
            Dim retval As Page = Nothing

            ' Returns Nothing when the container name is unknown or the container has no page of
            ' that name.
            If m_ControlNames.ContainsKey(ContainerName) Then
                Dim c As Container = CType(m_ControlNames(ContainerName), Container)
                If c.Pages.Exists(PageName) Then
                    retval = c.Pages(PageName)
                Else
                    c = Nothing
                End If
            End If

            Return retval
        End Get
    End Property
    Friend ReadOnly Property ControlNames() As IDictionary(Of String, Object)
        Get
            Return m_ControlNames
        End Get
    End Property
    Public Function GetControls() As Control()
        ' Built the same way as GetContainers: sized for all entries, filled with the Control
        ' entries, then trimmed to the count found.
        Dim clonearray(m_ControlNames.Count - 1) As Control
        Dim i As Integer
        For Each tmp In m_ControlNames
            If TypeOf tmp.Value Is Control Then
                clonearray(i) = CType(tmp.Value, Control)
                i += 1
            End If
        Next
        ReDim Preserve clonearray(i - 1)
        Return clonearray
    End Function
    Public ReadOnly Property ToolBar() As OblaTec.BW2Browser.Controls.ToolBar
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_Toolbar
        End Get
    End Property

    Public ReadOnly Property StartBar() As OblaTec.BW2Browser.Controls.StartBar
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_StartBar
        End Get
    End Property

    Public ReadOnly Property StatusBar() As OblaTec.BW2Browser.Controls.ToolBar
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_StatusBar
        End Get
    End Property
    Public Overridable Property ShowToolBar() As Boolean
        Get
            ' The toolbar is shown only when both flags are set. The setter changes only the
            ' optional flag, so with m_ShowToolBar False, setting True still leaves the toolbar
            ' hidden.
            Return m_ShowOptionalToolBar AndAlso m_ShowToolBar
        End Get
        Set(ByVal Value As Boolean)
            If m_ShowOptionalToolBar <> Value Then
                m_ShowOptionalToolBar = Value
                ' The visibility is taken from the combined getter, and then the size and layout
                ' are recalculated so the client area reflects the change.
                m_Toolbar.Visible = ShowToolBar
                Me.OnResize(Me.Position, Me.Size)
                Arrange()
            End If
        End Set
    End Property
    Public Overridable Property ShowStatusBar() As Boolean
        Get
            ' Effective visibility again needs both flags. Unlike ShowToolBar, this setter has no
            ' change check and re-lays out on every assignment.
            Return m_ShowOptionalStatusBar AndAlso m_ShowStatusBar
        End Get
        Set(ByVal Value As Boolean)
            m_ShowOptionalStatusBar = Value
            m_StatusBar.Visible = ShowStatusBar
            Me.OnResize(Me.Position, Me.Size)
            Arrange()
        End Set
    End Property
    Public Overridable Property ShowActionHistoryBar() As Boolean
        Get
            ' Returns the requested state, which can differ from the bar's real visibility.
            Return m_ActionHistoryBarVisible
        End Get
        Set(ByVal value As Boolean)
            ' The guard compares the real visibility with the request. A bar with no items stays
            ' hidden when True is requested, so each later True request runs this block again.
            If m_ActionHistoryBar.Visible <> value Then

                If value Then
                    If m_ActionHistoryBar.ItemCount > 0 Then
                        m_ActionHistoryBar.Visible = True
                    End If
                Else
                    m_ActionHistoryBar.Visible = False
                End If
                m_ActionHistoryBarVisible = value
                Me.OnResize(Me.Position, Me.Size)
                Arrange()
            End If
        End Set
    End Property
    Public Overridable Property ShowNavigator() As Boolean
        Get
            Return m_ShowNavigator
        End Get
        Set(ByVal Value As Boolean)
            m_ShowNavigator = Value
            ' Hiding the navigator moves the current left offset into m_ObjectLeftOffset and
            ' zeroes it. For example, an offset of 150 becomes 0 with 150 kept aside.
            If Not m_ShowNavigator AndAlso m_LeftOffset > 0 Then
                m_ObjectLeftOffset = m_LeftOffset
                m_LeftOffset = 0
            ElseIf m_ShowNavigator AndAlso m_LeftOffset = 0 Then
                ' Showing restores the offset that was kept aside. When none was kept, both
                ' offsets default to 200.
                m_LeftOffset = m_ObjectLeftOffset
                If m_LeftOffset = 0 Then
                    m_LeftOffset = 200
                    m_ObjectLeftOffset = 200
                End If
            End If
            UpdateNavigatorDisplay()
            ' The business item's toolbar is refreshed after the display update, and only when a
            ' business item is attached.
            If BusinessItem IsNot Nothing Then
                BusinessItem.UpdateToolBar()
            End If
        End Set
    End Property

    Friend Property FormSize() As Size
        Get
            Return pFormSize
        End Get
        Set(ByVal Value As Size)
            ' Writes through the overridable pFormSize, so a derived class decides where the size
            ' is really kept.
            pFormSize = Value
        End Set
    End Property

    Friend Overridable Property FormMinSize() As Size
        Get
            Return m_FormMinSize
        End Get
        Set(ByVal Value As Size)
            m_FormMinSize = Value
            ' Each dimension of the current form size is raised to the new minimum and never
            ' lowered. For example, 500x100 with a minimum of 400x200 becomes 500x200.
            Dim Size As Size = m_FormSize
            If m_FormSize.Width < m_FormMinSize.Width Then
                Size.Width = m_FormMinSize.Width
            End If
            If m_FormSize.Height < m_FormMinSize.Height Then
                Size.Height = m_FormMinSize.Height
            End If
            Me.FormSize = Size
        End Set
    End Property

    Public Overrides ReadOnly Property GetDefaultSize() As Size
        Get
            Return New Size(400, 300)
        End Get
    End Property


    ''' <summary>
    ''' Only bars that exist and are visible are subtracted. The vertical scrollbar takes width,
    ''' while the horizontal scrollbar, status bar, action history bar with its two borders, toolbar
    ''' and start bar all take height. For example, 400x300 with a 24-pixel toolbar and a 20-pixel
    ''' status bar gives 400x256.
    ''' </summary>
    Public Overridable ReadOnly Property ClientSize As Size
        Get
            Dim w As Integer = Me.Size.Width
            Dim h As Integer = Me.Size.Height
            Dim scrollbarholder As Integer
            If Me.ScrollV IsNot Nothing AndAlso Me.ScrollV.Visible Then scrollbarholder = Me.ScrollV.Size.Width
            Dim statusbarholder As Integer
            If Me.ScrollH IsNot Nothing AndAlso Me.ScrollH.Visible Then statusbarholder = statusbarholder + Me.ScrollH.Size.Height
            If m_StatusBar IsNot Nothing AndAlso m_StatusBar.Visible Then statusbarholder = statusbarholder + Me.m_StatusBar.Size.Height
            If m_ActionHistoryBar IsNot Nothing AndAlso m_ActionHistoryBar.Visible Then statusbarholder = statusbarholder + Me.m_ActionHistoryBar.Size.Height + Me.m_ActionHistoryBarUpperBorder + Me.m_ActionHistoryBarLowerBorder
            If m_Toolbar IsNot Nothing AndAlso m_Toolbar.Visible Then statusbarholder = statusbarholder + Me.m_Toolbar.Size.Height
            If m_StartBar IsNot Nothing AndAlso m_StartBar.Visible Then statusbarholder = statusbarholder + Me.m_StartBar.Size.Height
            Return New Size(w - scrollbarholder, h - statusbarholder)
        End Get
    End Property


    ''' <summary>
    ''' The backing accessor behind FormSize. Overriding it redirects both FormSize and the clamping
    ''' done in FormMinSize.
    ''' </summary>
    Protected Overridable Property pFormSize() As Size
        Get
            Return m_FormSize
        End Get
        Set(ByVal Value As Size)
            m_FormSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Voor alle containers default aangekregen! zie Arrange zonder argumenten
    ''' </summary>
    Public Property DefaultMinSize() As Integer
        Get
            Return m_DefaultMinSize
        End Get
        Set(ByVal Value As Integer)
            m_DefaultMinSize = Value
        End Set
    End Property
    Friend ReadOnly Property Sizing() As Boolean
        Get
            Return GetSizing()
        End Get
    End Property
    ''' <summary>
    ''' A host counts as sizing while its own splitter drag is active or while any host it is nested
    ''' in is sizing, checked recursively up through Container.Host.
    ''' </summary>
    Protected Overridable Function GetSizing() As Boolean
        If Me.Container.Host IsNot Nothing Then
            Return Not m_ActiveSplitter = SplitterType.none OrElse CType(Me.Container.Host, FormHost).Sizing
        Else
            Return Not m_ActiveSplitter = SplitterType.none
        End If
    End Function
    Friend ReadOnly Property SettingLayout() As Boolean
        Get
            Return m_SettingLayout
        End Get
    End Property
    Public Shared Property FocusControl() As Control
        Get
            Return m_FocusControl
        End Get
        Set(ByVal Value As Control)
            ' The focus control is one shared value for all hosts. Assigning the current value
            ' again does nothing.
            If Not m_FocusControl Is Value Then
                Dim oldfocus As Control = m_FocusControl
                If Not Value Is Nothing Then
                    ' A control without a container cannot take focus, so the assignment is
                    ' dropped.
                    If Value.Container Is Nothing Then
                        Exit Property
                    End If
                    If Not Value.Container.Host Is Nothing Then
                        ' The owning host is asked to activate the control first. If it did not
                        ' become active, for example because the previous control vetoed the
                        ' change, focus stays where it was.
                        CType(Value.Container.Host, FormHost).ActiveControl = Value
                        If Value.Active = False Then
                            Exit Property
                        End If
                    ElseIf Not Value.Parent Is Nothing Then
                        If TypeOf Value.Parent Is FormHost Then
                            ' A control placed directly on a FormHost clears that host's active
                            ' control. Focus is abandoned if the host kept an active control,
                            ' meaning the clear was refused.
                            CType(Value.Parent, FormHost).ActiveControl = Nothing
                            If Not Value.Parent Is Nothing Then
                                If Not CType(Value.Parent, FormHost).ActiveControl Is Nothing Then
                                    Exit Property
                                End If
                            Else
                                Exit Property
                            End If
                        End If
                    End If
                End If
                m_FocusControl = Value
                If Not m_FocusControl Is Nothing Then
                    ' The new control gets DoSetFocus before the old one gets DoLeaveFocus.
                    m_FocusControl.DoSetFocus()
                End If
                If Not oldfocus Is Nothing Then
                    oldfocus.DoLeaveFocus()
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property ActiveCtrl() As Control
        Get
            Return m_ActiveControl
        End Get
    End Property
    Public ReadOnly Property NextActiveCtrl() As Control
        Get
            Return m_NextActiveControl
        End Get
    End Property
    Friend Property ActiveControl() As Control
        Get
            Return m_ActiveControl
        End Get
        Set(ByVal Value As Control)
            If Not m_ActiveControl Is Value Then
                ' While the switch is negotiated, m_NextActiveControl holds the target, so DoLeave
                ' and DoEnter handlers can read it through NextActiveCtrl. It is reset to the
                ' current control on a veto and to Nothing on success.
                m_NextActiveControl = Value
                If Not m_ActiveControl Is Nothing AndAlso _
                    Not m_ActiveControl.Disposed AndAlso Not m_ActiveControl.DoLeave(Value) Then
                    m_NextActiveControl = m_ActiveControl
                    Exit Property
                ElseIf Not Value Is Nothing Then
                    ' In edit mode the target's FocusEnabled and DoEnter checks are skipped, so
                    ' any control can become active while designing.
                    If Not m_Editmode Then
                        If Not Value.FocusEnabled Then
                            m_NextActiveControl = m_ActiveControl
                            Exit Property
                        ElseIf Not Value.DoEnter(m_ActiveControl) Then
                            m_NextActiveControl = m_ActiveControl
                            Exit Property
                        End If
                    End If
                    ' Activating a control also makes its Container the shared active container,
                    ' which fires the leave and enter notifications.
                    If TypeOf Value.Container Is Container Then
                        ActiveContainer = CType(Value.Container, Container)
                    End If
                End If
                m_ActiveControl = Value
                m_NextActiveControl = Nothing
                ' When the host's form is a BW2Form, the container and name of the new active
                ' control are recorded in that form's m_oldContainer and m_oldFocusControl.
                If Not m_ActiveControl Is Nothing AndAlso TypeOf m_ActiveControl.Container.Host.GetForm Is BW2Form Then
                    CType(m_ActiveControl.Container.Host.GetForm, BW2Form).m_oldContainer = m_ActiveControl.Container
                    CType(m_ActiveControl.Container.Host.GetForm, BW2Form).m_oldFocusControl = m_ActiveControl.Name
                End If
            End If
        End Set
    End Property
    Public Overrides Sub DeActivateChain()
        ' m_Closing stops re-entry when deactivating a child leads back into this host. The
        ' Finally block resets it even when the method throws.
        If Not m_Closing Then
            m_Closing = True
            Try
                ActiveControl = Nothing
                ' The shared focus is cleared only when it belongs to this host, so focus in other
                ' hosts is left alone.
                If Not FocusControl Is Nothing AndAlso Not FocusControl.Container Is Nothing AndAlso _
                    FocusControl.Container.Host Is Me Then
                    FocusControl = Nothing
                End If
                ' A control still active here refused to leave. It gets focus back and the
                ' deactivation fails with an exception.
                If Not ActiveControl Is Nothing Then
                    ActiveControl.SetFocus()
                    Throw New Exception("unable to deactivate control")
                Else
                    ' Only after this host has let go is every registered control told to
                    ' deactivate its own chain.
                    For Each tmp In m_ControlNames
                        If TypeOf tmp.Value Is Control Then
                            CType(tmp.Value, Control).DeActivateChain()
                        End If
                    Next
                End If
            Finally
                m_Closing = False
            End Try
        End If
    End Sub
    Friend Shared Property ActiveContainer() As ControlContainer
        Get
            Return m_ActiveContainer
        End Get
        Set(ByVal Value As ControlContainer)
            ' The old container gets LeaveActive before the new one gets EnterActive. Only
            ' Container instances are notified, although any ControlContainer can be stored.
            If Not m_ActiveContainer Is Value Then
                If TypeOf m_ActiveContainer Is Container Then
                    CType(m_ActiveContainer, Container).LeaveActive()
                End If
                m_ActiveContainer = Value
                If TypeOf m_ActiveContainer Is Container Then
                    CType(m_ActiveContainer, Container).EnterActive()
                End If
            End If
        End Set
    End Property
    Friend Shared Sub AddToMultiSelect(ByVal c As Control)
        ' The control being edited is released first. If it keeps the active control, adding to
        ' the multi-selection is aborted with an exception.
        If Not m_EditItem.Host Is Nothing Then
            m_EditItem.Host.DeActivateChain()
            If Not m_EditItem.m_ContentHost.ActiveControl Is Nothing Then
                Throw New Exception("unable to leave activecontrol")
            End If
        End If

        ' A single selection, or none, turns into a new Page. That Page holds the previous
        ' control, if there was one, and the new control, and is tied to the container of the
        ' previous control or else of the new one.
        If Not TypeOf m_SelectedControl Is Page Then
            If TypeOf m_SelectedControl Is Control Then
                ' The move and resize handlers follow only a single selected control, so they are
                ' removed before the Page takes over.
                RemoveHandler CType(m_SelectedControl, Control).Move, AddressOf SelectedControlMove
                RemoveHandler CType(m_SelectedControl, Control).Resize, AddressOf SelectedControlResize
            End If
            If TypeOf m_SelectedControl Is Control Then
                m_MultiSelectContainer = CType(m_SelectedControl, Control).Container
            Else
                m_MultiSelectContainer = c.Container
            End If

            Dim m As New Page(m_MultiSelectContainer)
            If TypeOf m_SelectedControl Is Control Then
                m.Add(CType(m_SelectedControl, Control))
            End If
            m.Add(c)
            Dim p As Page = m
            Dim oldcontrol As Control = Nothing
            If TypeOf m_SelectedControl Is Control Then oldcontrol = CType(m_SelectedControl, Control)

            ' The field is set directly instead of through the SelectedControl setter, which would
            ' otherwise deactivate and repaint everything a second time.
            m_SelectedControl = p
            m_EditItem.SetType(p)
            RefreshEditProperties()

            If TypeOf oldcontrol Is Control Then
                ' The previous control's rectangle is repainted now that it is drawn as part of
                ' the group.
                oldcontrol.Container.Refresh(oldcontrol.Rect)
            End If
        Else
            Dim p As Page = CType(m_SelectedControl, Page)
            ' With a multi-selection already in place, a click toggles the control's membership in
            ' it.
            If p.Contains(c) Then
                p.Remove(c)
            Else
                p.Add(c)
            End If
            ' When one control is left, the group collapses back to a single selection. m_Pasting
            ' is raised meanwhile so the setter's Ctrl/Shift check does not send the call straight
            ' back here, and it is restored even if the setter throws.
            If p.ControlCount = 1 Then
                Dim wasPasting As Boolean = m_Pasting
                m_Pasting = True
                Try
                    SelectedControl = p(0)
                Finally
                    m_Pasting = wasPasting
                End Try
            Else
                m_EditItem.SetType(p)
                RefreshEditProperties()
            End If
        End If

        ' The toggled control is repainted at once so its selection state shows without waiting
        ' for a full refresh.
        Dim g As Graphics = c.Container.CreateGraphics
        If Not g Is Nothing Then
            Try
                c.Paint(g)
            Finally
                g.Dispose()
            End Try
        End If

        ' Focus moves to the host that owns the grouped controls.
        If Not m_MultiSelectContainer Is Nothing Then
            FocusControl = m_MultiSelectContainer.Host
        End If
    End Sub
    Public Shared ReadOnly Property ControlPressed() As Boolean
        Get
            Return BW2Form.ControlPressed
        End Get
    End Property

    Public Shared ReadOnly Property ShiftPressed() As Boolean
        Get
            Return BW2Form.ShiftPressed
        End Get
    End Property
    Friend Shared Property SelectedControl() As Object
        Get
            Return m_SelectedControl
        End Get
        Set(ByVal Value As Object)
            If Not m_EditItem Is Nothing Then
                If Not m_EditItem.m_ContentHost Is Nothing Then
                    ' Do not add the first selection if we have a multiselection canditate
                    If Not m_Pasting Then

                        ' The multi-select path is taken only with Ctrl or Shift held, a value to
                        ' select, and an existing selection that is a Control or a Page. Pasting
                        ' skips it entirely.
                        If (FormHost.ControlPressed OrElse FormHost.ShiftPressed) AndAlso _
                            Not m_SelectedControl Is Nothing AndAlso Not Value Is Nothing _
                            AndAlso (TypeOf m_SelectedControl Is Control OrElse TypeOf m_SelectedControl Is Page) Then
                            If TypeOf Value Is Control Then
                                ' A control joins the selection when it is in the current
                                ' multi-select container, or in the same container as the single
                                ' selected control. Controls from another container replace the
                                ' selection instead.
                                If CType(Value, Control).Container Is m_MultiSelectContainer Then
                                    ' Allready a multiselection in progress, add this control to the list
                                    AddToMultiSelect(CType(Value, Control))
                                    Exit Property
                                ElseIf TypeOf m_SelectedControl Is Control Then
                                    If CType(Value, Control).Container Is CType(m_SelectedControl, Control).Container Then
                                        AddToMultiSelect(CType(Value, Control))
                                        Exit Property
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The control being edited must give up its active control before the
                    ' selection changes. Otherwise the change fails with an exception.
                    If Not m_EditItem.Host Is Nothing Then
                        m_EditItem.Host.DeActivateChain()
                        If Not m_EditItem.m_ContentHost.ActiveControl Is Nothing Then
                            Throw New Exception("unable to leave activecontrol")
                        End If
                    End If
                    Dim oldselection As Object = m_SelectedControl
                    m_SelectedControl = Value

                    ' Selecting a control inside a Container also makes that container the shared
                    ' active container.
                    If TypeOf m_SelectedControl Is Control AndAlso TypeOf CType(m_SelectedControl, Control).Container Is Container Then
                        ActiveContainer = CType(m_SelectedControl, Control).Container
                    End If

                    ' Reassigning the same selection skips the repaint and the edit refresh below.
                    If Not oldselection Is m_SelectedControl Then
                        Dim Graph As Graphics
                        If Not oldselection Is Nothing Then
                            If TypeOf oldselection Is Control Then
                                If Not TypeOf m_SelectedControl Is ExtendedFormHost Then
                                    RemoveHandler CType(oldselection, Control).Move, AddressOf SelectedControlMove
                                    RemoveHandler CType(oldselection, Control).Resize, AddressOf SelectedControlResize
                                End If
                                If Not CType(oldselection, Control).Container Is Nothing Then
                                    Graph = CType(oldselection, Control).Container.CreateGraphics
                                    If Not Graph Is Nothing Then
                                        Try
                                            CType(oldselection, Control).Paint(Graph)
                                        Finally
                                            Graph.Dispose()
                                        End Try
                                    End If
                                End If
                            ElseIf TypeOf oldselection Is ControlContainer Then
                                ' A deselected container gets Unselect rather than a repaint.
                                CType(oldselection, ControlContainer).Unselect()
                            ElseIf TypeOf oldselection Is Page Then
                                Dim p As Page = CType(oldselection, Page)
                                ' Errors while repainting the old group are caught and ignored, so
                                ' the selection change still completes. The multi-select container
                                ' is cleared afterwards.
                                Try
                                    Dim i As Integer
                                    Graph = m_MultiSelectContainer.CreateGraphics()
                                    Try

                                        For i = 0 To p.ControlCount - 1
                                            p.Control(i).Paint(Graph)
                                        Next
                                    Finally
                                        If Graph IsNot Nothing Then
                                            CType(Graph, IDisposable).Dispose()
                                        End If
                                    End Try
                                Catch
                                End Try
                                m_MultiSelectContainer = Nothing
                            End If

                        End If
                        If Not m_SelectedControl Is Nothing Then
                            If TypeOf m_SelectedControl Is Control Then
                                ' The new selection is painted and focus moves to its host. For a
                                ' group, the host of the multi-select container is used.
                                Graph = CType(m_SelectedControl, Control).Container.CreateGraphics()
                                If Not Graph Is Nothing Then
                                    CType(m_SelectedControl, Control).Paint(Graph)
                                    Graph.Dispose()
                                End If
                                FocusControl = CType(m_SelectedControl, Control).Container.Host
                            ElseIf TypeOf m_SelectedControl Is ControlContainer Then
                                CType(m_SelectedControl, ControlContainer).Refresh()
                                FocusControl = CType(m_SelectedControl, ControlContainer).Host
                            ElseIf TypeOf m_SelectedControl Is Page Then
                                Dim p As Page = CType(m_SelectedControl, Page)
                                Dim i As Integer
                                Graph = m_MultiSelectContainer.CreateGraphics
                                If Not Graph Is Nothing Then
                                    For i = 0 To p.ControlCount - 1
                                        p.Control(i).Paint(Graph)
                                    Next
                                    Graph.Dispose()
                                End If
                                FocusControl = m_MultiSelectContainer.Host
                            End If
                            ' Every selection must implement IEditable. Otherwise the editor is
                            ' emptied and an ArgumentException is thrown after the field has
                            ' already been assigned.
                            Dim bwedit As OblaTec.BW2Browser.Controls.Design.IEditable = TryCast(m_SelectedControl, BW2Browser.Controls.Design.IEditable)
                            If bwedit Is Nothing Then
                                m_EditItem.NoType()
                                Throw New ArgumentException("doesn't implement IEditable: " & m_SelectedControl.GetType.ToString)
                            End If
                            m_EditItem.SetType(bwedit)
                            If TypeOf m_SelectedControl Is Control AndAlso Not TypeOf m_SelectedControl Is ExtendedFormHost Then
                                ' The new control's move and resize events keep the editor in
                                ' step. Hosts are not hooked.
                                AddHandler CType(m_SelectedControl, Control).Move, AddressOf SelectedControlMove
                                AddHandler CType(m_SelectedControl, Control).Resize, AddressOf SelectedControlResize
                            End If
                            RefreshEditProperties()
                        ElseIf Not m_EditItem Is Nothing Then
                            m_EditItem.NoType()
                        End If
                        ' The editor's tree is validated whenever the selection really changed,
                        ' including a change to Nothing.
                        m_EditItem.ValidateTree()
                    End If
                End If
            End If
        End Set
    End Property
    Public Shared Sub RefreshEditProperties()
        ' Only an editable selection with a current edit item is copied into the editor.
        If TypeOf m_SelectedControl Is OblaTec.BW2Browser.Controls.Design.IEditable AndAlso Not m_EditItem Is Nothing AndAlso Not m_EditItem.CurrentItem Is Nothing Then
            Try
                ' m_NoPropertyRefresh stays True while the properties are filled in, and Finally
                ' resets it even if filling fails.
                m_NoPropertyRefresh = True
                CType(m_SelectedControl, OblaTec.BW2Browser.Controls.Design.IEditable).FillEditProperties(m_EditItem.CurrentItem)
            Finally
                m_NoPropertyRefresh = False
            End Try
        End If
    End Sub
    Friend Shared ReadOnly Property ClipBoardAvailable() As Boolean
        Get
            ' True once a copy has recorded a clipboard type other than none.
            Return Not m_ClipboardType = Clipboardtype.none
        End Get
    End Property
    Friend Shared Sub Cut()
        If Not m_SelectedControl Is Nothing Then
            ' Cut is a Copy followed by a Delete. m_WasCopied is then set back to False, so it
            ' stays True only after a plain Copy.
            Copy()
            Delete()
            m_WasCopied = False
        End If
    End Sub
    Friend Shared Sub Delete()
        If Not m_SelectedControl Is Nothing Then
            Dim delContainer As ControlContainer = Nothing
            ' A container is removed from its Containers collection, and delContainer stays
            ' Nothing, so the selection is cleared.
            If TypeOf m_SelectedControl Is Container Then
                Dim c As Container = CType(m_SelectedControl, Container)
                c.Containers.Remove(c)

            ElseIf TypeOf m_SelectedControl Is Control Then
                Dim c As Control = CType(m_SelectedControl, Control)
                ' A single control is unhooked and removed, and the selection then moves to the
                ' container that held it.
                RemoveHandler c.Move, AddressOf SelectedControlMove
                RemoveHandler c.Resize, AddressOf SelectedControlResize
                delContainer = c.Container
                c.Container.Remove(c)
            ElseIf TypeOf m_SelectedControl Is Page Then
                Dim i As Integer
                Dim p As Page = CType(m_SelectedControl, Page)
                ' Every member of the group is removed from the multi-select container, and that
                ' container becomes the new selection.
                For i = 0 To p.ControlCount - 1
                    m_MultiSelectContainer.Remove(p.Control(i))
                Next
                delContainer = m_MultiSelectContainer
            End If
            ' The assignment goes through the SelectedControl setter, so the usual repaint, focus
            ' and editor refresh follow the deletion.
            SelectedControl = delContainer
        End If
    End Sub
    Friend Shared Sub Copy()
        If Not m_SelectedControl Is Nothing Then
            Dim MemStream As New IO.MemoryStream()
            Dim outstream As New IO.BinaryWriter(MemStream)
            ' Each kind writes its own header before its layout: a control writes its type name, a
            ' container writes whether it has a parent, and a group writes only the Page layout.
            If TypeOf m_SelectedControl Is Control Then
                m_ClipboardType = Clipboardtype.Control
                outstream.Write(CType(m_SelectedControl, Control).GetType.ToString)
                CType(m_SelectedControl, Control).GetLayoutStream(outstream)
            ElseIf TypeOf m_SelectedControl Is Page Then
                m_ClipboardType = Clipboardtype.MultiControl
                Dim p As Page = CType(m_SelectedControl, Page)
                p.GetLayoutStream(outstream, Nothing)
            ElseIf TypeOf m_SelectedControl Is Container Then
                m_ClipboardType = Clipboardtype.Container
                outstream.Write(CType(m_SelectedControl, Container).Parent IsNot Nothing)
                CType(m_SelectedControl, Container).GetLayoutStream(outstream)
            Else
                ' For any other selection the type becomes none, so ClipBoardAvailable turns False
                ' even though the buffer below is still rewritten.
                m_ClipboardType = Clipboardtype.none
            End If
            ' The buffer is sized to the stream length and read back from the start before the
            ' writers are closed. An empty stream gives a zero-length buffer.
            ReDim m_Clipboard(CInt(MemStream.Length) - 1)
            MemStream.Seek(0, IO.SeekOrigin.Begin)
            MemStream.Read(m_Clipboard, 0, CInt(MemStream.Length))
            outstream.Close()
            MemStream.Close()
            If Not m_EditItem Is Nothing Then
                ' The editor's Paste menu entry follows the clipboard state after every copy.
                m_EditItem.Menus("Paste").Enabled = ClipBoardAvailable
            End If
            m_WasCopied = True
        End If
    End Sub

End Class

End Namespace
