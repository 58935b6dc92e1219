' Drives a layout-design window. It builds the edit menus, the format bar and the toolbar, embeds
' a nested chain-style form host, and loads into that host an edit item for whatever the shared
' FormHost.SelectedControl currently points at. OnMenuItemClickInternal dispatches on the clicked
' item's key, covering both the menu keys built here and the toolbar keys added in OnFillToolBar,
' after first deactivating the host chain. ValidateTree re-enables menus to match the selection
' type and is called after the pattern, page and container-tree commands. SetType swaps the
' embedded edit item when the selection's edit GUID changes and re-raises that item's events.
' OnLayoutComplete must run before SetType or the menu handler, because both rely on m_ContentHost
' and on the menu keys it creates.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Controls.Design
    
    Friend Class EditLayoutBusinessItem
        Inherits BusinessItem
        ''' <summary>
        ''' Edit GUID of the type currently shown in m_ContentHost. SetType compares against it to
        ''' skip reloading when the new selection has the same edit GUID, and NoType blanks it so
        ''' the next differing GUID triggers a load.
        ''' </summary>
        Private m_CurrentGUID As String
        ''' <summary>
        ''' True only while SetType swaps the embedded edit item, so other code can check it to tell
        ''' loading from user edits.
        ''' </summary>
        Friend m_LoadingLayout As Boolean
        ''' <summary>
        ''' Nested chain-style FormHost created in OnLayoutComplete. SetType shows each edit item
        ''' inside it, and both the menu handler and SelectGroup check its ActiveControl after
        ''' deactivating the chain.
        ''' </summary>
        Friend m_ContentHost As FormHost
        ''' <summary>
        ''' Edit item for the current selection type. Its ControlEvent and PropertyChanged are
        ''' hooked by hand with AddHandler in SetType and unhooked before the item is replaced or
        ''' disposed.
        ''' </summary>
        Private WithEvents m_CurrentEditItem As BusinessItem
        ''' <summary>
        ''' Separate item that the EditLayout command opens in edit mode for the current edit item's
        ''' business object. It is cleared when it is closed, hidden, or when this window hides.
        ''' </summary>
        Private WithEvents m_MetaEditItem As BusinessItem

        ''' <summary>
        ''' Re-raised from the current edit item's PropertyChanged, with that item added as the
        ''' first argument so listeners know which edit item changed.
        ''' </summary>
        Public Event CurrentPropertyChanged(ByVal EditItem As BusinessItem, ByVal sender As BusinessProperty, ByVal OldValue As Object)
        ''' <summary>
        ''' Re-raised unchanged from the current edit item's ControlEvent.
        ''' </summary>
        Public Event CurrentControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)

        ''' <summary>
        ''' Resolves the business solution GUID behind the selection. A ControlContainer uses its
        ''' own business item, a Page uses the container of its first control, and a Control uses
        ''' its container. When nothing matches, or the Page is empty, the getter ends without a
        ''' Return and yields Nothing.
        ''' </summary>
        Public ReadOnly Property ControlBusinessSolutionGUID() As String
            Get
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    Return CType(FormHost.SelectedControl, ControlContainer).BusinessItem.AssignedBusinessSolutionGUID
                ElseIf TypeOf FormHost.SelectedControl Is Page Then
                    Dim p As Page
                    p = CType(FormHost.SelectedControl, Page)
                    If p.ControlCount > 0 Then
                        Return p.Control(0).Container.BusinessItem.AssignedBusinessSolutionGUID
                    End If
                ElseIf TypeOf FormHost.SelectedControl Is Control Then
                    Return CType(FormHost.SelectedControl, Control).Container.BusinessItem.AssignedBusinessSolutionGUID
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same resolution as ControlBusinessSolutionGUID, but returns the business item's own
        ''' GUID. It also yields Nothing for an empty Page or an unmatched selection.
        ''' </summary>
        Public ReadOnly Property ControlBusinessObjectGUID() As String
            Get
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    Return CType(FormHost.SelectedControl, ControlContainer).BusinessItem.GUID
                ElseIf TypeOf FormHost.SelectedControl Is Page Then
                    Dim p As Page
                    p = CType(FormHost.SelectedControl, Page)
                    If p.ControlCount > 0 Then
                        Return p.Control(0).Container.BusinessItem.GUID
                    End If
                ElseIf TypeOf FormHost.SelectedControl Is Control Then
                    Return CType(FormHost.SelectedControl, Control).Container.BusinessItem.GUID
                End If
            End Get
        End Property

        ''' <summary>
        ''' Closes the meta edit item and stores the host's TopMost state in user settings, which
        ''' OnLayoutComplete reads back the next time the window is laid out.
        ''' </summary>
        Protected Overrides Sub OnHide()
            If m_MetaEditItem IsNot Nothing Then
                m_MetaEditItem.Close()
                m_MetaEditItem = Nothing
            End If
            ' TopMost is only persisted when the host is an ExtendedFormHost, the same condition
            ' under which OnLayoutComplete restores it.
            If Me.Host IsNot Nothing AndAlso TypeOf Me.Host Is Forms.ExtendedFormHost Then
                UserSettings.SetValue("TopMost", CType(Me.Host, Forms.ExtendedFormHost).TopMost)
            End If
        End Sub

        ''' <summary>
        ''' Builds every menu and the format bar, restores TopMost, and creates the nested content
        ''' host. ValidateTree and OnMenuItemClickInternal look up the keys added here, so renaming
        ''' a key means changing all three places.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            Dim EX As ExtendedFormHost
            Dim FH As FormHost
            Dim MB As MenuBar
            If TypeOf Me.Host Is ExtendedFormHost Then
                EX = CType(Me.Host, ExtendedFormHost)
                EX.CaptionKey = "EditLayout"
                EX.AllowTopMost = True
                ' TopMost is applied only when OnHide saved a value earlier; otherwise the host's
                ' default stays.
                If UserSettings.KeyExists("TopMost") Then
                    EX.TopMost = UserSettings.GetBoolean("TopMost")
                End If
            End If
            ' Maximize and minimize are turned off whatever the host type is.
            Me.Host.AllowMaximize = False
            Me.Host.AllowMinimize = False

            Me.Menus.Add("Clipboard", "Clipboard", "", "")
            Me.Menus.Item("Clipboard").Add("Delete", "Delete", "Delete", "")
            Me.Menus.Item("Clipboard").Add("Cut", "Cut", "Cut", "")
            Me.Menus.Item("Clipboard").Add("Copy", "Copy", "Copy", "")
            Me.Menus.Item("Clipboard").Add("Paste", "Paste", "Paste", "")
            ' Each Format item is added to the Format menu, and the item returned by Add also goes
            ' into this bar, which is then attached to the menu as its assigned bar.
            MB = New MenuBar
            Me.Menus.Add("Format", "Format", "", "")
            MB.Add(Me.Menus.Item("Format").Add("ControlAlignLeft", "ControlAlignLeft", "ControlAlignLeft", ""))
            MB.Add(Me.Menus.Item("Format").Add("ControlAlignCenter", "ControlAlignCenter", "ControlAlignCenter", ""))
            MB.Add(Me.Menus.Item("Format").Add("ControlAlignRight", "ControlAlignRight", "ControlAlignRight", ""))
            MB.AddSeparator()
            MB.Add(Me.Menus.Item("Format").Add("ControlAlignTop", "ControlAlignTop", "ControlAlignTop", ""))
            MB.Add(Me.Menus.Item("Format").Add("ControlAlignMiddle", "ControlAlignMiddle", "ControlAlignMiddle", ""))
            MB.Add(Me.Menus.Item("Format").Add("ControlAlignBottom", "ControlAlignBottom", "ControlAlignBottom", ""))
            MB.AddSeparator()
            MB.Add(Me.Menus.Item("Format").Add("ControlSameSize", "ControlSameSize", "ControlSameSize", ""))
            MB.Add(Me.Menus.Item("Format").Add("ControlSameWidth", "ControlSameWidth", "ControlSameWidth", ""))
            MB.Add(Me.Menus.Item("Format").Add("ControlSameHeight", "ControlSameHeight", "ControlSameHeight", ""))
            Me.Menus.Item("Format").AssignedBar = MB

            Me.Menus.Add("Layout", "Layout", "", "")
            Me.Menus.Item("Layout").Add("SelectGroup", "SelectGroup", "", "")
            Me.Menus.Item("Layout").Add("ToUpperGroup", "ToUpperGroup", "", "")
            Me.Menus.Item("Layout").Add("ToNewGroupBelow", "ToNewGroupBelow", "", "")

            Me.Menus.Add("Order", "Order", "", "")
            Me.Menus.Item("Order").Add("BringToFront", "BringToFront", "", "")
            Me.Menus.Item("Order").Add("BringToBack", "BringToBack", "", "")
            Me.Menus.Item("Order").Add("BringForward", "BringForward", "", "")
            Me.Menus.Item("Order").Add("BringBackward", "BringBackward", "", "")

            Me.Menus.Add("Pattern", "Pattern", "", "")
            Me.Menus.Item("Pattern").Add("SaveAsPattern", "SaveAsSolutionPattern...", "", "")
            Me.Menus.Item("Pattern").Add("SavePattern", "SavePattern", "", "")
            Me.Menus.Item("Pattern").Add("LoadPattern", "LoadPattern...", "", "")
            Me.Menus.Item("Pattern").Add("DetachPattern", "DetachPattern", "", "")

            Me.Menus.Add("AddControl", "AddControl", "", "")
            ' The AddControl submenu is generated by reflection over the application's control
            ' types. Each usable type becomes an entry "Category/TypeName", so sorting groups
            ' entries by category and then by name.
            Dim T As Type()
            T = Me.Application.Controls.GetTypes()
            ' Sized for every type. pos counts the entries actually kept, and the ReDim below
            ' trims the unused tail.
            Dim s(T.GetUpperBound(0)) As String
            Dim I As Integer
            Dim pos As Integer
            pos = 0
            For I = 0 To T.GetUpperBound(0)
                ' Abstract types cannot be instantiated, and ControlToAdd filters out the listed
                ' helper controls, so neither gets a menu entry.
                If (Not T(I).IsAbstract) AndAlso ControlToAdd(T(I).Name) Then
                    Dim Cat As String
                    Cat = ""
                    Dim os() As Object
                    ' The category comes from DesignerCategoryAttribute, inherited attributes
                    ' included. A type without one gets an empty category and an entry string that
                    ' starts with "/".
                    os = T(I).GetCustomAttributes(GetType(System.ComponentModel.DesignerCategoryAttribute), True)
                    If os.Length >= 1 Then
                        Cat = CType(os(0), System.ComponentModel.DesignerCategoryAttribute).Category
                    End If
                    s(pos) = Cat & "/" & T(I).Name
                    pos = pos + 1
                End If
            Next
            ' Trims the array to the kept count. When no type qualified, pos - 1 is -1 and the
            ' array becomes empty, so the loop below adds nothing.
            ReDim Preserve s(pos - 1)
            System.Array.Sort(s)

            With Me.Menus.Item("AddControl")
                ' Six category submenus are created first with fixed keys and captions, so they
                ' keep this order whichever categories the types actually use.
                .Add("Cat-StandardControls", "Standard Controls")
                .Add("Cat-DataControls", "Data Controls")
                .Add("Cat-TextControls", "Text Controls")
                .Add("Cat-HTMLControls", "HTML Controls")
                .Add("Cat-HostControls", "Host Controls")
                .Add("Cat-SpecializedControls", "Specialized Controls")
                .AddSeparator()
                Dim J As Integer
                For J = 0 To s.GetUpperBound(0)
                    Dim str() As String
                    ' Splits each entry back into category and type name. For a type X with
                    ' category DataControls, str is {"DataControls", "X"}. The existing
                    ' Cat-DataControls submenu is reused, and the item gets the key AddControlX,
                    ' whose first 10 characters are later stripped to get back X.
                    str = Split(s(J), "/")
                    Dim mi As Tools.MenuItem
                    mi = Me.Menus.Item("AddControl")
                    ' An empty category places the item directly under AddControl. An unknown
                    ' category creates a new Cat- submenu captioned with the raw category text.
                    If str(0) <> "" Then
                        If Not mi.KeyExists("Cat-" & str(0)) Then
                            mi = mi.Add("Cat-" & str(0), str(0))
                        Else
                            mi = mi.Item("Cat-" & str(0))
                        End If
                    End If
                    mi.Add("AddControl" & str(1), str(1), "", "").CurrentCaption = str(1)
                Next
            End With

            Me.Menus.Add("Container", "Container", "", "")
            ' ChildParent starts with the ToChild caption; ValidateTree switches its caption key
            ' between tochild and toparent to suit the selection.
            Me.Menus.Item("Container").Add("ChildParent", "ToChild", "", "")
            Me.Menus.Item("Container").Add("AddNext", "AddContainer", "ContainerAddNext", "")
            Me.Menus.Item("Container").Add("AddChild", "AddChildContainer", "ContainerAddChild", "")
            Me.Menus.Item("Container").Add("MoveUp", "ContainerMoveUp", "ContainerMoveUp", "")
            Me.Menus.Item("Container").Add("MoveDown", "ContainerMoveDown", "ContainerMoveDown", "")
            Me.Menus.Add("Page", "Page", "", "")
            Me.Menus.Item("Page").Add("AddPage", "AddPage", "ContainerAddPage", "")
            Me.Menus.Item("Page").Add("RemovePage", "RemovePage", "ContainerRemovePage", "")

            ' Paste starts enabled only if FormHost reports clipboard content at layout time.
            Me.Menus.Item("Paste").Enabled = FormHost.ClipBoardAvailable
            Me.Host.ShowStatusBar = False
            Me.Host.ShowToolBar = True
            Me.Host.Style = FormHostStyle.SingleBox
            ' The content host is a second FormHost placed inside container 0 of this window's
            ' host, with no business item of its own. SetType later shows the selection's edit
            ' items in it.
            Dim C As Forms.ControlContainer
            Dim BI As BusinessItem
            BI = Nothing
            C = Me.Host.GetContainer(0)
            FH = New FormHost(C, BI)
            Me.Host.GetContainer(0).Add(FH)
            FH.Style = FormHostStyle.Chain
            FH.ToolBar.Visible = False
            ' Places the host inside the container borders and sizes it to the remaining client
            ' area, one pixel short in height; with all four anchors set it follows container
            ' resizes. Example: a 400x300 client with borders of 2 left, 2 right, 3 upper and 3
            ' lower gives 396x293 at (2, 3).
            FH.Position = New Point(FH.Container.LeftBorder, FH.Container.UpperBorder)
            FH.Size = New Size(FH.Container.Box.ClientSize.Width - FH.Container.LeftBorder - FH.Container.RightBorder, _
                                FH.Container.Box.ClientSize.Height - FH.Container.LowerBorder - FH.Container.UpperBorder - 1)
            FH.Anchor = New OblaTec.BW2Browser.Forms.Anchor(True, True, True, True)
            FH.Refresh()
            m_ContentHost = FH
        End Sub

        ''' <summary>
        ''' Returns True for non-empty names outside the exclusion list below. Names are compared in
        ''' lower case with the invariant culture, so "ToolBar" and "TOOLBAR" are both excluded. A
        ''' Nothing or empty name falls through and returns the default False.
        ''' </summary>
        Private Function ControlToAdd(ByVal Name As String) As Boolean
            If Not (Name Is Nothing OrElse Name = "") Then
                Name = Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                'Do not add the following controls:
                'ScrollBar
                'ToolBar
                'ExampleControl
                'ActionHistoryBar 
                'ColorPicker
                'DashHost
                'Control
                'SpecialControl
                'CurrentItemPropertyEditor 
                'ExtendedFormHost 

                If Name <> "scrollbar" AndAlso _
                    Name <> "toolbar" AndAlso _
                    Name <> "examplecontrol" AndAlso _
                    Name <> "actionhistorybar" AndAlso _
                    Name <> "colorpicker" AndAlso _
                    Name <> "dashhost" AndAlso _
                    Name <> "control" AndAlso _
                    Name <> "specialcontrol" AndAlso _
                    Name <> "currentitempropertyeditor" AndAlso _
                    Name <> "extendedformhost" Then
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Enables menus to match the type of FormHost.SelectedControl; if no type matches, every
        ''' menu, Clipboard included, is disabled. Container is tested before ControlContainer and
        ''' Page before Control, so the earlier branch wins wherever both tests would hold.
        ''' </summary>
        Friend Sub ValidateTree()
            Dim Move As Boolean, Insert As Boolean
            Me.Menus.Item("Clipboard").Enabled = True
            If TypeOf FormHost.SelectedControl Is Container Then
                Me.Menus.Item("Format").Enabled = False
                Me.Menus.Item("Layout").Enabled = False
                Me.Menus.Item("Order").Enabled = False
                Me.Menus.Item("Pattern").Enabled = True
                Me.Menus.Item("AddControl").Enabled = True
                Me.Menus.Item("Container").Enabled = True
                Me.Menus.Item("Page").Enabled = True
                Dim C As Container
                C = CType(FormHost.SelectedControl, Container)
                ' Move governs MoveUp and Insert governs MoveDown. MoveDown needs a following
                ' container; MoveUp needs the container not to be first among its siblings.
                Move = True
                Insert = (C.NextContainer IsNot Nothing)
                ' For a top-level container, ChildParent reads as to-child and is disabled for the
                ' very first container. For a child container it reads as to-parent and is always
                ' enabled.
                If C.Parent Is Nothing Then
                    If C Is C.Containers.FirstContainer Then
                        Move = False
                    End If

                    Me.Menus.Item("ChildParent").SetCaptionKey("tochild")
                    Me.Menus.Item("ChildParent").Enabled = Not C.Containers.FirstContainer Is C
                Else
                    If C.Parent.FirstChild Is C Then
                        Move = False
                    End If
                    Me.Menus.Item("ChildParent").SetCaptionKey("toparent")
                    Me.Menus.Item("ChildParent").Enabled = True
                End If
                Me.Menus.Item("MoveUp").Enabled = Move
                Me.Menus.Item("MoveDown").Enabled = Insert
                ' Removing a page is offered only when the container has more than one page.
                Me.Menus.Item("RemovePage").Enabled = C.m_PageCount > 1
                ' Saving and detaching a pattern are offered only when GetParentPattern returns
                ' one for this container.
                Me.Menus.Item("SavePattern").Enabled = C.GetParentPattern IsNot Nothing
                Me.Menus.Item("DetachPattern").Enabled = C.GetParentPattern IsNot Nothing

            ElseIf TypeOf FormHost.SelectedControl Is ControlContainer Then
                Me.Menus.Item("Format").Enabled = False
                Me.Menus.Item("Layout").Enabled = False
                Me.Menus.Item("Order").Enabled = False
                Me.Menus.Item("Pattern").Enabled = True
                Me.Menus.Item("AddControl").Enabled = True
                Me.Menus.Item("Container").Enabled = False
                Me.Menus.Item("Page").Enabled = False
                ' For a plain ControlContainer the check uses its own m_Pattern field rather than
                ' the parent lookup used for containers.
                Me.Menus.Item("SavePattern").Enabled = (CType(FormHost.SelectedControl, ControlContainer).m_Pattern IsNot Nothing)
                Me.Menus.Item("DetachPattern").Enabled = (CType(FormHost.SelectedControl, ControlContainer).m_Pattern IsNot Nothing)

            ElseIf TypeOf FormHost.SelectedControl Is Page Then
                ' A Page selection, such as the multi-selection SelectGroup builds, allows
                ' alignment and ordering but not grouping or patterns.
                Me.Menus.Item("Format").Enabled = True
                Me.Menus.Item("Layout").Enabled = False
                Me.Menus.Item("Order").Enabled = True
                Me.Menus.Item("Pattern").Enabled = False
                Me.Menus.Item("AddControl").Enabled = True
                Me.Menus.Item("Container").Enabled = False
                Me.Menus.Item("Page").Enabled = False
            ElseIf TypeOf FormHost.SelectedControl Is Control Then
                Me.Menus.Item("Format").Enabled = True
                Me.Menus.Item("Layout").Enabled = True
                Me.Menus.Item("Order").Enabled = True
                Me.Menus.Item("Pattern").Enabled = False
                Me.Menus.Item("AddControl").Enabled = True
                Me.Menus.Item("Container").Enabled = False
                Me.Menus.Item("Page").Enabled = False
            Else
                Me.Menus.Item("Clipboard").Enabled = False
                Me.Menus.Item("Format").Enabled = False
                Me.Menus.Item("Layout").Enabled = False
                Me.Menus.Item("Order").Enabled = False
                Me.Menus.Item("Pattern").Enabled = False
                Me.Menus.Item("AddControl").Enabled = False
                Me.Menus.Item("Container").Enabled = False
                Me.Menus.Item("Page").Enabled = False
            End If
        End Sub

        ''' <summary>
        ''' Finds the controls forming the group directly above the selected control on its page,
        ''' and expects the selection to be a Control. Candidates are controls that intersect the
        ''' selection or overlap it horizontally. Of those whose bottom edge is at or above the
        ''' cutoff y, only the ones with the greatest bottom edge are returned.
        ''' </summary>
        Private Shared Function GetNextUppers() As Control()
            Dim I As Integer, J As Integer, P As Page, N() As Control = New Control(500) {}, c As Control, y As Integer, r As Rectangle
            c = CType(FormHost.SelectedControl, Control)
            ' The cutoff starts at the selection's top. Each intersecting control moves it to that
            ' control's bottom plus one, so the last intersecting control in page order decides
            ' the cutoff.
            y = c.Position.Y
            r = c.Rect
            P = c.Container.Page
            Dim K As Integer
            For I = 0 To P.ControlCount - 1
                If P.Control(I) IsNot c Then
                    If r.IntersectsWith(P.Control(I).Rect) Then
                        y = P.Control(I).Position.Y + P.Control(I).Size.Height + 1
                        N(K) = P.Control(I)
                        K = K + 1
                    Else
                        ' Horizontal overlap means the candidate's left or right edge lies within
                        ' the selection's span, or the candidate spans it completely. Example:
                        ' with the selection at X 100..200, a control at X 50 with width 80 (right
                        ' edge 130) qualifies by its right edge.
                        If ((P.Control(I).Position.X >= c.Position.X AndAlso P.Control(I).Position.X <= c.Position.X + c.Size.Width) OrElse _
                            (P.Control(I).Position.X + P.Control(I).Size.Width >= c.Position.X AndAlso P.Control(I).Position.X + P.Control(I).Size.Width <= c.Position.X + c.Size.Width)) OrElse _
                            (P.Control(I).Position.X <= c.Position.X AndAlso P.Control(I).Position.X + P.Control(I).Size.Width >= c.Position.X + c.Size.Width) Then
                            N(K) = P.Control(I)
                            K = K + 1
                        End If
                    End If
                End If
            Next
            Dim NN(500) As Control
            J = 0
            Dim Y2 As Integer = 0
            ' Keeps the greatest bottom edge not below y; a larger one restarts the list at index
            ' 0 and an equal one is appended. Example: with y = 100 and bottoms 60, 90, 90, 120,
            ' the 120 is skipped, the 60 is replaced, and both 90s are returned.
            For I = 0 To K - 1
                If N(I).Position.Y + N(I).Size.Height <= y Then
                    If N(I).Position.Y + N(I).Size.Height > Y2 Then
                        NN(0) = N(I)
                        J = 1
                        Y2 = N(I).Position.Y + N(I).Size.Height
                    ElseIf N(I).Position.Y + N(I).Size.Height = Y2 Then
                        NN(J) = N(I)
                        J = J + 1
                    End If
                End If
            Next
            ' With no candidate, J is 0 and the array is trimmed to empty, which ToGroupUpper
            ' checks through Length.
            ReDim Preserve NN(J - 1)
            Return NN
        End Function

        ''' <summary>
        ''' Moves the selected control directly beneath the group found by GetNextUppers, Distance
        ''' pixels below that group's lowest bottom edge. The control is stretched to the group's
        ''' combined horizontal span and keeps its own height. Example: uppers at X 10 with width
        ''' 100 and at X 120 with width 80, both ending at 50, with Distance 4, give the rect (10,
        ''' 54, 190, height).
        ''' </summary>
        Friend Shared Sub ToGroupUpper(ByVal Distance As Integer)
            Dim c As Control, cc() As Control, i As Integer, ymax As Integer
            Dim xmin As Integer, xmax As Integer, minc As Control, maxc As Control
            Dim aa As Anchor
            If TypeOf FormHost.SelectedControl Is Control Then
                c = CType(FormHost.SelectedControl, Control)
                cc = GetNextUppers()
                ' xmin starts at the container box width and is lowered by each upper further
                ' left; xmax and ymax start at zero and only grow.
                xmin = c.Container.Box.Size.Width
                If cc.Length > 0 Then
                    For i = 0 To cc.GetUpperBound(0)
                        ymax = Math.Max(ymax, cc(i).Position.Y + cc(i).Size.Height)
                        If cc(i).Position.X < xmin Then
                            xmin = cc(i).Position.X
                            minc = cc(i)
                        End If
                        If cc(i).Position.X + cc(i).Size.Width > xmax Then
                            xmax = cc(i).Position.X + cc(i).Size.Width
                            maxc = cc(i)
                        End If
                    Next
                    ' The new anchor copies the left side and its relative flag from the leftmost
                    ' upper, and the right side and its flag from the rightmost, so the control
                    ' stretches like the group. Top and bottom anchors are off.
                    aa = New Anchor(minc.Anchor.Left, False, maxc.Anchor.Right, False)
                    aa.LeftRelative = minc.Anchor.LeftRelative
                    aa.RightRelative = maxc.Anchor.RightRelative
                    c.Anchor = aa
                    ' Events are suppressed while Rect is set, and the new size is recorded as
                    ' OriginalSize before events are switched back on.
                    c.InhibitRaiseEvents = True
                    c.Rect = New Rectangle(xmin, ymax + Distance, xmax - xmin, c.Size.Height)
                    c.OriginalSize = c.Rect.Size
                    c.InhibitRaiseEvents = False
                    ' A control that already has a layout hint recomputes it with True, and the
                    ' container's glue lines are then rebuilt to match.
                    If c.LayoutHint <> "" Then
                        c.UpdateLayoutHint(True)
                        c.Container.UpdateGlueLines()
                    End If
                    ' A captioned control takes the caption width of the leftmost upper, or
                    ' failing that of the rightmost. W stays -1 when neither upper has a caption,
                    ' and the width is then left unchanged.
                    If TypeOf c Is ICaptionControl Then
                        Dim W As Integer = -1
                        If TypeOf minc Is ICaptionControl Then
                            W = CType(minc, ICaptionControl).CaptionWidth
                        ElseIf TypeOf maxc Is ICaptionControl Then
                            W = CType(maxc, ICaptionControl).CaptionWidth
                        End If
                        If W > -1 Then
                            c.EditPropertyChanged(Nothing, "CaptionWidth", W)
                        End If
                    End If
                    ' SetHeightExternal is called only when the control sits in a Container rather
                    ' than a plain ControlContainer.
                    If TypeOf c.Container Is Container Then
                        CType(c.Container, Container).SetHeightExternal()
                    End If
                    FormHost.RefreshEditProperties()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces a single selected control with a multi-selection of the control and its
        ''' neighbours. FindNeighbours fills the table. With more than one entry, a new Page in the
        ''' control's container collects them and becomes the selection; otherwise the control is
        ''' simply reselected.
        ''' </summary>
        Private Sub SelectGroup()
            If TypeOf FormHost.SelectedControl Is Control Then
                Dim ht As New Hashtable, c As Control, p As Page, en As IDictionaryEnumerator
                c = CType(FormHost.SelectedControl, Control)
                c.FindNeighbours(ht, Nothing)
                If ht.Count > 1 Then
                    ' The chain is deactivated first. If the content host still has an active
                    ' control afterwards, an exception is thrown before any selection state
                    ' changes.
                    If Me.Host IsNot Nothing Then
                        Me.Host.DeActivateChain()
                        If m_ContentHost.ActiveControl IsNot Nothing Then
                            Throw New Exception("unable to leave activecontrol")
                        End If
                    End If
                    ' m_MultiSelectContainer records which container owns the group; the Format
                    ' commands and the tab and hint tools read it. m_SelectedControl is set
                    ' directly and the edit item retyped by hand, instead of going through the
                    ' SelectedControl setter used in the Else branch.
                    FormHost.m_MultiSelectContainer = c.Container
                    p = New Page(FormHost.m_MultiSelectContainer)
                    en = ht.GetEnumerator
                    Dim Dent As DictionaryEntry
                    While en.MoveNext
                        Dent = CType(en.Current, DictionaryEntry)
                        p.Add(CType(Dent.Value, Control))
                    End While
                    FormHost.m_SelectedControl = p
                    FormHost.m_EditItem.SetType(p)
                    c.Container.Refresh()
                Else
                    FormHost.SelectedControl = c
                End If
            End If
        End Sub

        ''' <summary>
        ''' A Click on a control whose name starts with AddControl sets FormHost.ControlToAdd to the
        ''' type name after the 10-character prefix, so "AddControlGrid" yields "Grid".
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            If e.Name = "Click" Then
                If sender.Name.StartsWith("AddControl") Then
                    FormHost.ControlToAdd = sender.Name.Substring(10)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Deactivates the host chain first, throwing if the content host keeps an active control,
        ''' then runs the action for the clicked item's key. Keys are compared exactly, except for
        ''' the AddControl prefix and the final Format branch, which matches on the parent menu's
        ''' key.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As MouseButtons)
            Dim PI As PatternInfo
            If Me.Host IsNot Nothing Then
                Me.Host.DeActivateChain()
                If m_ContentHost.ActiveControl IsNot Nothing Then
                    Throw New Exception("unable to leave activecontrol")
                End If
            End If
            If sender.Key = "SaveLayout" Then
                FormHost.SaveLayout()
            ElseIf sender.Key = "EditLayout" AndAlso m_CurrentEditItem IsNot Nothing Then
                ' EditLayout toggles a separate item for the current edit item's business object:
                ' one click creates it, shows it and puts its host in edit mode, and the next
                ' click closes it.
                If m_MetaEditItem Is Nothing Then
                    m_MetaEditItem = MyBase.CreateItem(m_CurrentEditItem.BusinessObject.ID, CType(Nothing, Database.DBScript), False)
                    m_MetaEditItem.Show()
                    m_MetaEditItem.Host.SetEditmode(True)
                Else
                    m_MetaEditItem.Close()
                    m_MetaEditItem = Nothing
                End If
            ElseIf sender.Key = "Delete" Then
                FormHost.Delete()
            ElseIf sender.Key = "Copy" Then
                FormHost.Copy()
            ElseIf sender.Key = "Paste" Then
                FormHost.Paste()
            ElseIf sender.Key = "Cut" Then
                FormHost.Cut()
            ElseIf sender.Key.StartsWith("AddControl") Then
                ' With Application.m_ControlPlaceDirect set, the control is added at once to the
                ' selected ControlContainer and nothing happens for other selections. Otherwise
                ' only FormHost.ControlToAdd is set and placement is left to FormHost.
                If OblaTec.BW2Browser.Application.m_ControlPlaceDirect Then
                    Dim C As Control, CC As ControlContainer
                    If TypeOf FormHost.SelectedControl Is ControlContainer Then
                        CC = CType(FormHost.SelectedControl, ControlContainer)
                        C = CC.Add(sender.Key.Substring(10))
                        ' The new control must be selected before ToGroupUpper runs, because that
                        ' method works on FormHost.SelectedControl.
                        FormHost.SelectedControl = C
                        ' The first control in a container fills the client area inside the
                        ' borders and above the page-rows area. A TreeGrid is anchored on all four
                        ' sides, any other control only left and right. Later controls are stacked
                        ' under the nearest group above at the small control distance.
                        If CC.ControlCount = 1 Then
                            C.Position = New Point(CC.LeftBorder, CC.UpperBorder)
                            C.Size = New Size(CC.Box.Width - CC.LeftBorder - CC.RightBorder, _
                            CC.Box.Height - CC.UpperBorder - CC.PageRowsAreaHeight - CC.LowerBorder)
                            If TypeOf C Is TreeGrid Then
                                C.Anchor = New Anchor(True, True, True, True)
                            Else
                                C.Anchor = New Anchor(True, False, True, False)
                            End If
                        Else
                            ToGroupUpper(Control.m_SmallControlDistance)
                        End If
                        ' The layout and appearance callbacks run after position, size and anchor
                        ' have been set.
                        C.CallOnLayout()
                        C.CallAppears()
                        FormHost.RefreshEditProperties()
                    End If
                Else
                    FormHost.ControlToAdd = sender.Key.Substring(10)
                End If
            ElseIf sender.Key = "SaveAsPattern" Then
                ' Pattern saves run inside Try, so a failure is traced instead of propagated, and
                ' ValidateTree is then skipped.
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    Try
                        CType(FormHost.SelectedControl, ControlContainer).SaveAsPattern(False)
                        ValidateTree()
                    Catch ex As Exception
                        Me.Portal.m_Trace.BW2Trace(ex, Me)
                    End Try
                End If
            ElseIf sender.Key = "SaveAsItemPattern" Then
                ' Same flow as SaveAsPattern, but passes True to SaveAsPattern.
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    Try
                        CType(FormHost.SelectedControl, ControlContainer).SaveAsPattern(True)
                        ValidateTree()
                    Catch ex As Exception
                        Me.Portal.m_Trace.BW2Trace(ex, Me)
                    End Try
                End If
            ElseIf sender.Key = "SavePattern" Then
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    CType(FormHost.SelectedControl, ControlContainer).SavePattern()
                End If
            ElseIf sender.Key = "DetachPattern" Then
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    CType(FormHost.SelectedControl, ControlContainer).DetachPattern()
                    ValidateTree()
                End If
            ElseIf sender.Key = "LoadPattern" Then
                If TypeOf FormHost.SelectedControl Is ControlContainer Then
                    Dim c As ControlContainer = CType(FormHost.SelectedControl, ControlContainer)
                    Dim SolutionGUID As String
                    ' For a business object with this fixed GUID, the solution GUID is read from
                    ' the browse info; otherwise it comes from the business object itself.
                    If c.BusinessItem.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" Then
                        SolutionGUID = CType(c.BusinessItem, BrowseLayoutItem).BrowseInfo.BusinessSolutionGUID
                    Else
                        SolutionGUID = c.BusinessItem.BusinessObject.BusinessSolutionGUID
                    End If
                    Dim gb As Long
                    ' A Browse result of 0 is treated as no pattern chosen.
                    gb = Browse("3231470f-6b50-41a5-827b-26280d49c25d", 0, "", "", MessageBoxButton.OK)

                    If gb <> 0 Then
                        ' A failed lookup is swallowed, leaving PI as Nothing so that no pattern
                        ' is loaded.
                        Try
                            PI = Me.Portal.PatternInfos.Item(gb)
                        Catch
                        End Try
                        If PI IsNot Nothing Then
                            ' A plain ControlContainer receiving a pattern that is not a
                            ' single-container pattern triggers a warning, but the load below
                            ' still runs.
                            If Not TypeOf c Is Container AndAlso PI.m_Type <> PatternInfo.PatternType.SingleContainer Then
                                Dim ib As IInteractive
                                ' The message service is resolved from the container factory and
                                ' initialised with this item before it is used.
                                ib = Nortavex.ContainerFactory.GetItem(Of IInteractive)(Nothing)
                                ib.Init(Me)
                                ib.ShowInformation(New ShowInformationInfo() With {.Message = "BW2WrongSinglePatternPrompt", .Title = "BW2WrongSinglePatternTitle", .IsExclamation = True})

                            End If
                            ' After loading, the pattern-source names are cleared and the property
                            ' view is refreshed. ValidateTree runs whether or not a pattern was
                            ' loaded.
                            c.LoadPattern(PI.GUID)
                            c.PatternSourcePatternName = ""
                            c.PatternSourcePropertyName = ""
                            FormHost.RefreshEditProperties()
                        End If
                    End If
                    ValidateTree()
                End If
            ElseIf sender.Key = "AddPage" Then
                If TypeOf FormHost.SelectedControl Is Container Then
                    CType(FormHost.SelectedControl, Container).AddPage()
                    ValidateTree()
                End If
            ElseIf sender.Key = "RemovePage" Then
                If TypeOf FormHost.SelectedControl Is Container Then
                    CType(FormHost.SelectedControl, Container).RemovePage(-1)
                    ValidateTree()
                End If
            ElseIf sender.Key = "ChildParent" Then
                ' Calls ToChild for a container without a parent and ToParent otherwise, matching
                ' the caption that ValidateTree set.
                If TypeOf FormHost.SelectedControl Is Container Then
                    Dim c As Container = CType(FormHost.SelectedControl, Container)
                    If c.Parent Is Nothing Then
                        c.ToChild()
                    Else
                        c.ToParent()
                    End If
                    ValidateTree()
                End If
            ElseIf sender.Key = "AddNext" Then
                ' AddNext and AddChild pass the selected container to the shared Containers
                ' collection as the reference point for the new container.
                If TypeOf FormHost.SelectedControl Is Container Then
                    Dim c As Container = CType(FormHost.SelectedControl, Container)
                    c.Containers.Add(c)
                    ValidateTree()
                End If
            ElseIf sender.Key = "AddChild" Then
                If TypeOf FormHost.SelectedControl Is Container Then
                    Dim c As Container = CType(FormHost.SelectedControl, Container)
                    c.Containers.AddChild(c)
                    ValidateTree()
                End If
            ElseIf sender.Key = "MoveUp" Then
                If TypeOf FormHost.SelectedControl Is Container Then
                    Dim c As Container = CType(FormHost.SelectedControl, Container)
                    c.Containers.MoveUp(c)
                    ValidateTree()
                End If
            ElseIf sender.Key = "MoveDown" Then
                If TypeOf FormHost.SelectedControl Is Container Then
                    Dim c As Container = CType(FormHost.SelectedControl, Container)
                    c.Containers.MoveDown(c)
                    ValidateTree()
                End If
            ElseIf sender.Key = "ToUpperGroup" Then
                ' ToUpperGroup places the control under the group above at the small control
                ' distance; ToNewGroupBelow does the same with the large distance.
                If TypeOf FormHost.SelectedControl Is Control Then
                    ToGroupUpper(Control.m_SmallControlDistance)
                End If
            ElseIf sender.Key = "ToNewGroupBelow" Then
                If TypeOf FormHost.SelectedControl Is Control Then
                    ToGroupUpper(Control.m_LargeControlDistance)
                End If
            ElseIf sender.Key = "SelectGroup" Then
                If TypeOf FormHost.SelectedControl Is Control Then
                    SelectGroup()
                End If
            ElseIf sender.Key = "SetTabIndices" Then
                ' The three tool actions trace any exception instead of letting it escape the
                ' handler. SetTabIndices runs only when something is selected.
                If FormHost.SelectedControl IsNot Nothing Then
                    Try
                        SetTabIndices()
                    Catch ex As Exception
                        Me.Portal.m_Trace.BW2Trace(ex, Me)
                    End Try
                End If
            ElseIf sender.Key = "SetLayoutHints" Then
                Try
                    SetLayoutHints()
                Catch ex As Exception
                    Me.Portal.m_Trace.BW2Trace(ex, Me)
                End Try
            ElseIf sender.Key = "ClearLayoutHints" Then
                Try
                    ClearLayoutHints()
                Catch ex As Exception
                    Me.Portal.m_Trace.BW2Trace(ex, Me)
                End Try
            ElseIf sender.Parent.Key = "Format" Then
                ' Format commands apply only to a Page selection. Every other control on the page
                ' is aligned to, or resized like, the m_MenuSelectedControl of the multi-select
                ' container, and that reference control itself stays put.
                If TypeOf FormHost.SelectedControl Is Page Then
                    Dim p As Page, c As ControlContainer, i As Integer, d As Integer, r As Integer, b As Integer
                    p = CType(FormHost.SelectedControl, Page)
                    c = FormHost.m_MultiSelectContainer
                    If c IsNot Nothing AndAlso c.m_MenuSelectedControl IsNot Nothing Then
                        ' d and b are the reference control's horizontal and vertical centres, r
                        ' and by its right and bottom edges, and Int floors the half-sizes.
                        ' Example: X 40 and width 101 give d = Int(90.5) = 90, so a control 30
                        ' wide is centred at X = Int(90 - 15) = 75.
                        d = CInt(Int(c.m_MenuSelectedControl.Position.X + c.m_MenuSelectedControl.Size.Width / 2))
                        r = c.m_MenuSelectedControl.Position.X + c.m_MenuSelectedControl.Size.Width
                        b = CInt(Int(c.m_MenuSelectedControl.Position.Y + c.m_MenuSelectedControl.Size.Height / 2))
                        Dim by As Integer = c.m_MenuSelectedControl.Position.Y + c.m_MenuSelectedControl.Size.Height
                        For i = 0 To p.ControlCount - 1
                            If p.Control(i) IsNot c.m_MenuSelectedControl Then
                                Select Case sender.Key
                                    Case "ControlAlignLeft"
                                        p.Control(i).Position = New Point(c.m_MenuSelectedControl.Position.X, p.Control(i).Position.Y)
                                    Case "ControlAlignCenter"
                                        p.Control(i).Position = New Point(CInt(Int(d - p.Control(i).Size.Width / 2)), p.Control(i).Position.Y)
                                    Case "ControlAlignRight"
                                        p.Control(i).Position = New Point(r - p.Control(i).Size.Width, p.Control(i).Position.Y)
                                    Case "ControlAlignTop"
                                        p.Control(i).Position = New Point(p.Control(i).Position.X, c.m_MenuSelectedControl.Position.Y)
                                    Case "ControlAlignMiddle"
                                        p.Control(i).Position = New Point(p.Control(i).Position.X, CInt(Int(b - p.Control(i).Size.Height / 2)))
                                    Case "ControlAlignBottom"
                                        p.Control(i).Position = New Point(p.Control(i).Position.X, by - p.Control(i).Size.Height)
                                    Case "ControlSameSize"
                                        p.Control(i).Size = c.m_MenuSelectedControl.Size
                                    Case "ControlSameHeight"
                                        p.Control(i).Size = New Size(p.Control(i).Size.Width, c.m_MenuSelectedControl.Size.Height)
                                    Case "ControlSameWidth"
                                        p.Control(i).Size = New Size(c.m_MenuSelectedControl.Size.Width, p.Control(i).Size.Height)
                                End Select
                            End If
                        Next
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unhooks the handlers added by hand before closing the edit item, so its events are no
        ''' longer forwarded, and then lets the base class dispose.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If m_CurrentEditItem IsNot Nothing Then
                RemoveHandler m_CurrentEditItem.ControlEvent, AddressOf CurrentEditItemControlEvent
                RemoveHandler m_CurrentEditItem.PropertyChanged, AddressOf CurrentEditItemPropertyChanged
                m_CurrentEditItem.Close()
                m_CurrentEditItem = Nothing
            End If
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Reassigns tab indices across the form that holds the selection. The target host comes
        ''' from the first matching selection type. With no selection, the active BW2Form's main
        ''' host is used, but only if it is in edit mode. Only chain-style hosts are processed, page
        ''' by page through each container.
        ''' </summary>
        Private Sub SetTabIndices()
            Dim f As FormHost
            Dim c As Container
            If TypeOf FormHost.SelectedControl Is ExtendedFormHost Then
                f = CType(FormHost.SelectedControl, FormHost)
            ElseIf TypeOf FormHost.SelectedControl Is Control Then
                f = CType(FormHost.SelectedControl, Control).Container.Host
            ElseIf TypeOf FormHost.SelectedControl Is ControlContainer Then
                f = CType(FormHost.SelectedControl, ControlContainer).Host
            ElseIf TypeOf FormHost.SelectedControl Is Page Then
                f = FormHost.m_MultiSelectContainer.Host
            ElseIf TypeOf Form.ActiveForm Is BW2Form Then
                f = CType(Form.ActiveForm, BW2Form).MainHost
                If Not f.Editmode Then Exit Sub
            Else
                Exit Sub
            End If
            If f.Style = FormHostStyle.Chain Then
                Dim I As Integer
                c = f.Containers.FirstContainer
                While c IsNot Nothing
                    For I = 0 To c.m_PageCount - 1
                        SetPageTabs(c.m_Pages(I), c)
                    Next
                    ' Container.GetNext with True supplies the next container, and the loop ends
                    ' when it returns Nothing.
                    c = Container.GetNext(c, True)
                End While
            End If
            ' The property refresh runs even when the host is not chain-style and nothing was
            ' changed.
            FormHost.RefreshEditProperties()
        End Sub

        ''' <summary>
        ''' Collects the page's controls in a Hashtable keyed by the control itself, which throws if
        ''' a control occurs twice. Control.SetTabs then orders them, given the container box
        ''' height.
        ''' </summary>
        Private Sub SetPageTabs(ByVal p As Page, ByVal c As ControlContainer)
            Dim I As Integer
            Dim ht As New Hashtable
            For I = 0 To p.ControlCount - 1
                ht.Add(p.Control(I), p.Control(I))
            Next
            Control.SetTabs(ht, c.Box.Size.Height)
        End Sub

        ''' <summary>
        ''' Recomputes the layout hint of every control in the selection's form, finding the host
        ''' the same way as SetTabIndices. Holding Alt when the command fires passes True to
        ''' UpdateLayoutHint for every control. Chain-style hosts are walked container by container
        ''' and page by page, other hosts through their ControlContainers. Each container's glue
        ''' lines are rebuilt and it is repainted after its controls.
        ''' </summary>
        Private Sub SetLayoutHints()
            Dim f As FormHost
            Dim c As Container
            Dim all As Boolean
            If TypeOf FormHost.SelectedControl Is ExtendedFormHost Then
                f = CType(FormHost.SelectedControl, FormHost)
            ElseIf TypeOf FormHost.SelectedControl Is Control Then
                f = CType(FormHost.SelectedControl, Control).Container.Host
            ElseIf TypeOf FormHost.SelectedControl Is ControlContainer Then
                f = CType(FormHost.SelectedControl, ControlContainer).Host
            ElseIf TypeOf FormHost.SelectedControl Is Page Then
                f = FormHost.m_MultiSelectContainer.Host
            ElseIf TypeOf Form.ActiveForm Is BW2Form Then
                f = CType(Form.ActiveForm, BW2Form).MainHost
                If Not f.Editmode Then Exit Sub
            Else
                Exit Sub
            End If
            If f.Style = FormHostStyle.Chain Then
                Dim I As Integer
                Dim p As Page
                c = f.Containers.FirstContainer
                all = ((System.Windows.Forms.Control.ModifierKeys And Keys.Alt) = Keys.Alt)
                While c IsNot Nothing
                    For I = 0 To c.m_PageCount - 1
                        p = c.m_Pages(I)
                        ' Page slots that are Nothing are skipped.
                        If p IsNot Nothing Then
                            Dim J As Integer
                            For J = 0 To p.Controls.Count - 1
                                p.Controls.Item(J).UpdateLayoutHint(all)
                            Next
                        End If
                    Next
                    c.UpdateGlueLines()
                    c.Refresh()
                    c = Container.GetNext(c, True)
                End While
            Else
                Dim calc As Boolean
                calc = ((System.Windows.Forms.Control.ModifierKeys And Keys.Alt) = Keys.Alt)
                Dim P As ControlContainer
                For Each P In f.ControlContainers
                    Dim J As Integer
                    For J = 0 To P.ControlCount - 1
                        P.Control(J).UpdateLayoutHint(calc)
                    Next
                    P.UpdateGlueLines()
                    P.Refresh()
                Next
            End If

            FormHost.RefreshEditProperties()
        End Sub

        ''' <summary>
        ''' Clears every control's layout hint with SetLayoutHintInternal(""), using the same host
        ''' resolution and traversal as SetLayoutHints, then rebuilds the glue lines and repaints
        ''' each container.
        ''' </summary>
        Private Sub ClearLayoutHints()
            Dim f As FormHost
            Dim c As Container
            Dim clear As Boolean
            If TypeOf FormHost.SelectedControl Is ExtendedFormHost Then
                f = CType(FormHost.SelectedControl, FormHost)
            ElseIf TypeOf FormHost.SelectedControl Is Control Then
                f = CType(FormHost.SelectedControl, Control).Container.Host
            ElseIf TypeOf FormHost.SelectedControl Is ControlContainer Then
                f = CType(FormHost.SelectedControl, ControlContainer).Host
            ElseIf TypeOf FormHost.SelectedControl Is Page Then
                f = FormHost.m_MultiSelectContainer.Host
            ElseIf TypeOf Form.ActiveForm Is BW2Form Then
                f = CType(Form.ActiveForm, BW2Form).MainHost
                If Not f.Editmode Then Exit Sub
            Else
                Exit Sub
            End If
            If f.Style = FormHostStyle.Chain Then
                Dim I As Integer
                Dim p As Page
                c = f.Containers.FirstContainer
                clear = ((System.Windows.Forms.Control.ModifierKeys And Keys.Alt) = Keys.Alt)
                While c IsNot Nothing
                    For I = 0 To c.m_PageCount - 1
                        p = c.m_Pages(I)
                        If p IsNot Nothing Then
                            Dim J As Integer
                            For J = 0 To p.Controls.Count - 1
                                p.Controls.Item(J).SetLayoutHintInternal("")
                            Next
                        End If
                    Next
                    c.UpdateGlueLines()
                    c.Refresh()
                    c = Container.GetNext(c, True)
                End While
            Else
                clear = ((System.Windows.Forms.Control.ModifierKeys And Keys.Alt) = Keys.Alt)
                Dim P As ControlContainer
                For Each P In f.ControlContainers
                    Dim J As Integer
                    For J = 0 To P.ControlCount - 1
                        P.Control(J).SetLayoutHintInternal("")
                    Next
                    P.UpdateGlueLines()
                    P.Refresh()
                Next
            End If

            FormHost.RefreshEditProperties()
        End Sub

        ''' <summary>
        ''' Shows the edit item for the given editable's type in the content host, and does nothing
        ''' when its edit GUID matches the one already loaded. The old item is closed and unhooked,
        ''' and a new one is created and bound to the editable under "BW2Control". It is shown, and
        ''' only then hooked, so events raised during Show are not forwarded.
        ''' </summary>
        Friend Sub SetType(ByVal c As IEditable)
            Dim NewGUID As String
            NewGUID = c.GetEditItemGUID()
            If NewGUID <> m_CurrentGUID Then
                Dim BI As BusinessItem
                BI = m_CurrentEditItem
                ' m_LoadingLayout stays True for the whole swap, including when creation fails and
                ' NoType runs.
                m_LoadingLayout = True
                m_CurrentGUID = NewGUID
                If BI IsNot Nothing Then BI.Close()
                If m_CurrentEditItem IsNot Nothing Then
                    RemoveHandler m_CurrentEditItem.ControlEvent, AddressOf CurrentEditItemControlEvent
                    RemoveHandler m_CurrentEditItem.PropertyChanged, AddressOf CurrentEditItemPropertyChanged
                End If
                ' When CreateItem returns Nothing, m_CurrentEditItem stays Nothing and NoType
                ' empties the content host.
                m_CurrentEditItem = CreateItem(c.GetEditItemGUID(), False)
                If m_CurrentEditItem IsNot Nothing Then
                    m_CurrentEditItem.SetObject("BW2Control", c)
                    m_CurrentEditItem.Show(Me.m_ContentHost)
                    AddHandler m_CurrentEditItem.ControlEvent, AddressOf CurrentEditItemControlEvent
                    AddHandler m_CurrentEditItem.PropertyChanged, AddressOf CurrentEditItemPropertyChanged
                Else
                    NoType()
                End If
                m_LoadingLayout = False
            End If
        End Sub

        ''' <summary>
        ''' Switches the content host to no style and forgets the loaded GUID, so the next SetType
        ''' call loads again even for a GUID seen before.
        ''' </summary>
        Friend Sub NoType()
            m_ContentHost.Style = FormHostStyle.None
            m_CurrentGUID = ""
        End Sub

        Friend ReadOnly Property CurrentItem() As BusinessItem
            Get
                Return m_CurrentEditItem
            End Get
        End Property

        Private Sub CurrentEditItemPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            RaiseEvent CurrentPropertyChanged(m_CurrentEditItem, sender, OldValue)
        End Sub

        ''' <summary>
        ''' Hiding the meta edit item drops the reference, so the next EditLayout click creates a
        ''' fresh item instead of closing a hidden one.
        ''' </summary>
        Private Sub m_MetaEditItem_VisibleChanged(ByVal Visible As Boolean) Handles m_MetaEditItem.VisibleChanged
            If Not Visible Then
                m_MetaEditItem = Nothing
            End If
        End Sub

        Private Sub CurrentEditItemControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            RaiseEvent CurrentControlEvent(sender, e)
        End Sub

        ''' <summary>
        ''' Adds four toolbar buttons whose keys (SaveLayout, SetTabIndices, SetLayoutHints and
        ''' ClearLayoutHints) are handled in OnMenuItemClickInternal.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            Host.ToolBar.Add("SaveLayout", "SaveLayout", "Disk", "TTTSaveLayout", False, 0)
            Host.ToolBar.Add("SetTabIndices", "SetTabIndexes", "SetTabs", "TTTSetTabIndexes", False, 0)
            Host.ToolBar.Add("SetLayoutHints", "SetLayoutHints", "alignleft", "TTTSetLayoutHints", False, 0)
            Host.ToolBar.Add("ClearLayoutHints", "ClearLayoutHints", "aligntogrid", "TTTClearLayoutHints", False, 0)
        End Sub
    End Class
End Namespace
