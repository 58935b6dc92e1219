' Implements a collapsible, tabbed panel for a form, holding one or more pages that each own their
' own controls and their own chain of nested child containers. Containers are linked into a tree
' through Parent, FirstChild and NextContainer. GetNext and GetPrevious walk that tree depth-first
' for keyboard navigation, and Chainarrange stacks the boxes vertically. The per-page arrays
' m_Pages, m_FirstChildren, m_PageHotKeys and m_Arranged are indexed by page number and are
' resized or reordered together, while m_PageKeys maps lowercase page keys to those indexes. The
' layout is written to and read from a versioned binary stream, and expansion state and the active
' page key are kept in user settings under the container GUID. In edit mode, tabs can be dragged
' to reorder pages, pattern frames are drawn, and edit properties are copied back and forth.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Global.Application
Imports OblaTec.BW2Global.Exceptions
Namespace Forms
    Public Class Container
        Inherits ControlContainer
        ''' <summary>
        ''' Horizontal placement of one drawn tab: its left x, its width, and the index of the page
        ''' it stands for. ValidateDraw fills these values, and BoxOnMouseDown and BoxOnMouseMove
        ''' hit-test against them.
        ''' </summary>
        Private Structure TabSizePos
            Dim Pos As Integer
            Dim Size As Integer
            Dim PageIndex As Integer
        End Structure
        ''' <summary>
        ''' One row of tabs. posY is the row's top (row height times row slot), RowIndex is the page
        ''' Row value assigned to this slot (-1 while unassigned), and IsActiveIndex marks the row
        ''' that holds the active page, which SetActiveRow moves to the last slot.
        ''' </summary>
        Private Structure TabPages
            Dim posY As Integer
            Dim RowIndex As Integer
            Dim IsActiveIndex As Boolean
            Dim TabMetrics As TabSizePos()
        End Structure
        Private m_Name As String = Nothing
        Private m_GUID As String = ""
        ''' <summary>
        ''' Next sibling in the chain: the next top-level container for a top-level one, or the next
        ''' child of the same parent page for a nested one.
        ''' </summary>
        Private m_Next As Container
        Private m_Expanded As Boolean = True
        ''' <summary>
        ''' First child of the active page only; the FirstChild setter and SetActivePage keep it
        ''' equal to m_FirstChildren(m_ActivePage).
        ''' </summary>
        Private m_FirstChild As Container
        Private m_Parent As Container
        ''' <summary>
        ''' m_Draw renders only the tab strip, which is rebuilt by ValidateDraw. m_ContainerDraw
        ''' composes the whole box, and the tab strip is blitted into it in BoxOnPaint.
        ''' </summary>
        Private m_Draw As Drawing
        Private m_ContainerDraw As Drawing
        Private m_BorderPen As System.Drawing.Pen
        ''' <summary>
        ''' Size of the whole stack made of the outermost container and all its descendants, and
        ''' this box's offset inside that stack, so that background patterns continue seamlessly
        ''' across nested boxes.
        ''' </summary>
        Private m_ContainerSize As Size
        Private m_ContainerOffset As Point
        Private m_Containers As Containers
        ''' <summary>
        ''' Per-page arrays kept in step by index: page objects, first child container of each page,
        ''' and page hotkeys. Any insert, removal or reorder must touch all of them together.
        ''' </summary>
        Friend m_Pages() As Page
        ''' <summary>
        ''' Maps the invariant-lowercase page key to its page index; used by the default PageIndex
        ''' property and by SetActivePage(String).
        ''' </summary>
        Friend m_PageKeys As Hashtable = New Hashtable
        Friend m_FirstChildren() As Container = New Container(0) {}
        ''' <summary>
        ''' True once a page's controls have been sized to the container by SetActivePage; the first
        ''' activation of a page does the sizing and also forces a Redraw.
        ''' </summary>
        Private m_Arranged() As Boolean = New Boolean(0) {}
        Friend m_PageHotKeys() As HotKey
        Friend m_PageCount As Integer = 1
        ''' <summary>
        ''' Index of the shown page. It is set to -1 just before SetActivePage is called to rebuild
        ''' or reset, so that no PageDeactivate event or leave call touches a page that has been
        ''' replaced.
        ''' </summary>
        Private m_ActivePage As Integer = 0
        ''' <summary>
        ''' Set by CheckVisibility when every page is protected; the container is then hidden and
        ''' IsAvailable returns False, so navigation and layout skip it.
        ''' </summary>
        Friend m_NoAP As Boolean
        Friend m_Protector As Protector
        Friend m_ChangingPage As Boolean
        Private m_TabMetrics(0) As TabPages
        Private m_Pgs As Pages = New Pages(Me)
        ''' <summary>
        ''' Marks a container that keyboard navigation expanded on its own; ToNextContainer and
        ''' ToPreviousContainer collapse it again when focus leaves.
        ''' </summary>
        Private m_ActivelyExpanded As Boolean
        Private m_AltPressed As Boolean
        Private m_LeftOff As Integer
        ''' <summary>
        ''' Tab-drag state for edit mode: m_MoveOffset is the cursor position inside the grabbed
        ''' tab, m_Mover the floating snapshot, m_SelectedTab and m_SelectedRow the grabbed tab,
        ''' m_DropSize the width of the drop zones, and m_DropTab with m_DropBefore the current drop
        ''' target as a page index.
        ''' </summary>
        Private m_TabMoving As Boolean
        Private m_MoveOffset As Point
        Private WithEvents m_Mover As PictureBox
        Private m_MoverPic As Bitmap
        Private m_SelectedTab As Integer = -1
        Private m_SelectedRow As Integer = -1
        Private m_RowCount As Integer = 1
        Private m_PatternBrush As Brush
        Private m_DropSize As Integer
        Private m_DropTab As Integer = -1
        Private m_DropBefore As Boolean
        ''' <summary>
        ''' True while OnSetLayoutStream runs; BoxOnResize returns early and SetHeight does not
        ''' stretch to fill the window during that time.
        ''' </summary>
        Private m_SettingLayout As Boolean
        ''' <summary>
        ''' Lets a caller add many controls without OnAdd recomputing the height after each one.
        ''' </summary>
        Private m_InhibitSetHeight As Boolean
        Private m_HotKey As HotKey = New HotKey
        ''' <summary>
        ''' Vertical shift applied to tab strip drawing, tab hit-testing and the collapsed height.
        ''' </summary>
        Private m_UpperOffset As Integer = 0
        ''' <summary>
        ''' Height of one tab row, taken from the skin in the constructor; PageRowsAreaHeight
        ''' multiplies it by m_RowCount.
        ''' </summary>
        Private m_CaptionHeight As Integer = 0
        ''' <summary>
        ''' Translation key for the text shown when collapsed; SetCaption resolves it into
        ''' m_CurrentCollapsedCaption, which is the text actually drawn.
        ''' </summary>
        Private m_CollapsedCaptionKey As String
        Friend m_CurrentCollapsedCaption As String = ""
        ''' <summary>
        ''' Pixels taken off each tab's width so that neighbouring tabs overlap: a caption 40 px
        ''' wide on 22 px rows gives a tab of 40 + 22 - 3 = 59 px.
        ''' </summary>
        Private m_OverLap As Integer = 3
        ''' <summary>
        ''' When set, no expander icon is drawn and the Expanded setter forces the container to stay
        ''' expanded.
        ''' </summary>
        Friend m_HideExpander As Boolean
        Friend m_DefaultExpanded As ExpandType = ExpandType.UserSetting
        Friend m_DefaultVisible As VisibleType = VisibleType.Always
        ''' <summary>
        ''' When set, the key of the active page is stored in user settings and restored when the
        ''' layout is loaded.
        ''' </summary>
        Private m_KeepActivePage As Boolean = False
        ''' <summary>
        ''' Default visibility rule applied in OnSetLayoutStream and CheckVisibility: Never hides
        ''' the container, OnNew shows it only for new records, OnEdit only for existing ones, and
        ''' Always shows it; CheckVisibility also shows OnNew and OnEdit containers in edit mode.
        ''' </summary>
        Friend Enum VisibleType
            Never
            OnNew
            OnEdit
            Always
        End Enum
        ''' <summary>
        ''' Default expansion rule applied in OnSetLayoutStream; UserSetting reads the saved GUID
        ''' &amp; "Expanded" value and falls back to the flag stored in the layout stream.
        ''' </summary>
        Friend Enum ExpandType
            Never
            OnNew
            OnEdit
            Always
            UserSetting
        End Enum
        ''' <summary>
        ''' Starts with a single page keyed "page1" at index 0, with a hotkey slot to match, so all
        ''' per-page arrays have length 1. SetColors runs before the Drawing objects exist, so its
        ''' null checks skip them; they are then created with the same style colors. The name is
        ''' made unique and registered with the host, and box visibility changes are forwarded to
        ''' the active page's controls.
        ''' </summary>
        Friend Sub New(ByVal Box As BW2PictureBox, ByVal Containers As Containers, ByVal Host As FormHost, ByVal App As Application)
            MyBase.New(Box, Host, App)
            m_Containers = Containers
            SetNewGUID()
            ReDim m_Pages(0)
            ReDim m_PageHotKeys(0)
            m_Pages(0) = New Page(Me)
            m_Pages(0).m_Key = "page1"
            m_PageKeys.Add("page1", 0)
            m_PageHotKeys(0) = New HotKey
            SetColors()
            m_Draw = New Drawing(Me.App.CurrentStyle.Colors.GetColor("Surface"))
            m_ContainerDraw = New Drawing(Me.App.CurrentStyle.Colors.GetColor("Container"))
            Draw3DBorder = False
            Me.Page = m_Pages(0)
            m_Name = Me.Host.GetNewName(Me.GetType)
            Me.Host.RegisterName(m_Name, Me)
            AddHandler Box.VisibleChanged, AddressOf BoxOnVisibleChanged
            If Host IsNot Nothing Then
                m_Protector = New Protector(Me, Nothing)
            End If
            m_CaptionHeight = Me.Skin.ControlSkin.ContainerCaptionHeight
        End Sub
        ''' <summary>
        ''' Disposes the previous pen and brush before creating new ones so that repeated style
        ''' changes do not pile up GDI objects, then recolors this box with the container color and
        ''' the surrounding collection box with the surface color.
        ''' </summary>
        Private Sub SetColors()
            If m_BorderPen IsNot Nothing Then m_BorderPen.Dispose()
            If m_PatternBrush IsNot Nothing Then m_PatternBrush.Dispose()
            m_BorderPen = New Pen(App.CurrentStyle.Colors.GetColor("ContainerBorder"))
            m_PatternBrush = New SolidBrush(Color.Red)
            If Box IsNot Nothing Then Box.BackColor = App.CurrentStyle.Colors.GetColor("Container")
            If m_Containers IsNot Nothing AndAlso m_Containers.Box IsNot Nothing Then m_Containers.Box.BackColor = App.CurrentStyle.Colors.GetColor("Surface")
            If m_Draw IsNot Nothing Then
                m_Draw.BaseColor = App.CurrentStyle.Colors.GetColor("Surface")
            End If
            If m_ContainerDraw IsNot Nothing Then
                m_ContainerDraw.BaseColor = App.CurrentStyle.Colors.GetColor("Container")
            End If
        End Sub
        Public Overrides Sub OnDesignStyleChanged()
            SetColors()
            Redraw()
        End Sub
        ''' <summary>
        ''' Case-insensitive lookup through the invariant lowercase key. It throws ArgumentException
        ''' for an unknown key, whereas SetActivePage(String) silently ignores one.
        ''' </summary>
        Default Public ReadOnly Property PageIndex(ByVal key As String) As Integer
            <DebuggerStepThrough()> Get
                If m_PageKeys.ContainsKey(key.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                    Return CInt(m_PageKeys(key.ToLower(System.Globalization.CultureInfo.InvariantCulture)))
                Else
                    Throw New ArgumentException("page key not found: " & key)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Scrolls so that the top of this box sits DistanceBetween below the visible top; nothing
        ''' happens when no vertical scrollbar is shown.
        ''' </summary>
        Friend Sub ToTop()
            If Host.m_ScrollV.Visible Then Host.m_ScrollV.Value = Box.Top - Containers.DistanceBetween
        End Sub
        Friend Property CollapsedCaptionKey() As String
            Get
                Return m_CollapsedCaptionKey
            End Get
            Set(ByVal Value As String)
                ' Relayout happens only when the resolved collapsed text actually changes and the
                ' container is collapsed, because the collapsed caption is drawn only in that
                ' state.
                If m_CollapsedCaptionKey <> Value Then
                    m_CollapsedCaptionKey = Value
                    Dim oldcap As String = m_CurrentCollapsedCaption
                    SetCaption()
                    If oldcap <> m_CurrentCollapsedCaption AndAlso Not Expanded Then
                        BoxOnResize()
                        Refresh()
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Resets the container to one empty page "page1" after disposing every existing page.
        ''' m_ActivePage is set to -1 before SetActivePage(0) because the old index may point past
        ''' the new one-element arrays, and the deactivate and leave steps must be skipped.
        ''' </summary>
        Public Overrides Sub Clear()
            Dim i As Integer

            MyBase.Clear()
            m_PageKeys = New Hashtable
            For i = 0 To m_PageCount - 1
                m_Pages(i).Dispose()
            Next
            ReDim m_Pages(0)
            m_Pages(0) = New Page(Me)
            m_Pages(0).m_Key = "page1"
            m_PageKeys.Add("page1", 0)
            ReDim m_FirstChildren(0)
            ReDim m_PageHotKeys(0)
            m_PageHotKeys(0) = New HotKey
            ReDim m_Arranged(0)
            m_PageCount = 1
            m_ActivePage = -1
            SetActivePage(0)
            ReDim m_TabMetrics(0)
            m_Pattern = Nothing
        End Sub
        ''' <summary>
        ''' With a single page, the request goes to the nearest ancestor that has several pages.
        ''' Otherwise the next page to the right that is visible and unprotected is activated and
        ''' focused; the search stops at the last page and does not wrap around.
        ''' </summary>
        Friend Sub ToNextTab()
            Dim i As Integer
            If m_PageCount = 1 Then
                Dim co As Container = GetUpperTabContainer()
                If co IsNot Nothing Then co.ToNextTab()
                Return
            End If
            If m_ActivePage < m_PageCount - 1 Then
                Host.ActiveControl = Nothing
                For i = m_ActivePage + 1 To m_PageCount - 1
                    If m_Pages(i).Visible AndAlso Not m_Pages(i).Protector.IsProtected Then
                        SetActivePage(i)
                        FocusFirstControl()
                        Return
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Mirror of ToNextTab: searches leftward for a visible, unprotected page, delegates to the
        ''' nearest multi-page ancestor when this container has only one page, and stops at page 0
        ''' without wrapping.
        ''' </summary>
        Friend Sub ToPreviousTab()
            Dim i As Integer
            If m_PageCount = 1 Then
                Dim co As Container = GetUpperTabContainer()
                If co IsNot Nothing Then co.ToPreviousTab()
                Return
            End If
            If m_ActivePage > 0 Then
                Host.ActiveControl = Nothing
                For i = m_ActivePage - 1 To 0 Step -1
                    If m_Pages(i).Visible AndAlso Not m_Pages(i).Protector.IsProtected Then
                        SetActivePage(i)
                        FocusFirstControl()
                        Return
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Walks up the Parent links and returns the first ancestor with more than one page, or
        ''' Nothing if none has.
        ''' </summary>
        Private Function GetUpperTabContainer() As Container
            Dim c As Container = Parent
            Dim result As Container = Nothing

            While c IsNot Nothing
                If c.m_PageCount > 1 Then
                    result = c
                    Exit While
                End If
                c = c.Parent
            End While
            Return result
        End Function
        ''' <summary>
        ''' Moves focus to the next available container in depth-first order. Walking up from the
        ''' target shows whether it lies inside this container; if it does not, this container and
        ''' its ancestors that were only keyboard-expanded are collapsed again. A collapsed target
        ''' is expanded and marked as keyboard-expanded, so leaving it later collapses it again.
        ''' </summary>
        Public Sub ToNextContainer()
            Dim c As Container
            Dim cx As Container

            c = GetNextPossible()
            If c IsNot Nothing Then
                cx = c
                While cx IsNot Nothing AndAlso cx IsNot Me
                    cx = cx.Parent
                End While
                If cx Is Nothing Then
                    cx = Me
                    While cx IsNot Nothing
                        If cx.m_ActivelyExpanded Then
                            cx.Expanded = False
                            cx.m_ActivelyExpanded = False
                        End If
                        cx = cx.Parent
                    End While
                End If
                FormHost.ActiveContainer = c
                If Not c.Expanded Then
                    c.m_ActivelyExpanded = True
                    c.Expanded = True
                Else
                    c.m_ActivelyExpanded = False
                End If
                c.Containers.Arrange()
                c.FocusFirstControl()
            End If
        End Sub
        ''' <summary>
        ''' Collapses this container if keyboard navigation expanded it. If the previous container
        ''' is collapsed, it and every ancestor are expanded and marked as keyboard-expanded, so the
        ''' target becomes reachable on screen.
        ''' </summary>
        Public Sub ToPreviousContainer()
            Dim c As Container
            Dim cx As Container

            c = GetPreviousPossible(False)
            If c IsNot Nothing Then
                If m_ActivelyExpanded Then
                    Expanded = False
                    m_ActivelyExpanded = False
                End If
                FormHost.ActiveContainer = c
                If Not c.Expanded Then
                    cx = c
                    While cx IsNot Nothing
                        cx.m_ActivelyExpanded = True
                        cx.Expanded = True
                        cx = cx.Parent
                    End While
                End If
                c.Containers.Arrange()
                c.FocusFirstControl()
            End If
        End Sub
        ''' <summary>
        ''' Picks the control with the lowest TabIndex that has TabStop and FocusEnabled set; the
        ''' strict comparison keeps the first one found when indexes tie. When no control qualifies,
        ''' the host's active control is cleared.
        ''' </summary>
        Private Sub FocusFirstControl()
            Dim i As Integer
            Dim ir As Integer = Integer.MaxValue
            Dim c As Control = Nothing
            For i = 0 To Page.ControlCount - 1
                If Page.Control(i).TabStop AndAlso Page.Control(i).TabIndex < ir AndAlso Page.Control(i).FocusEnabled Then
                    c = Page.Control(i)
                    ir = Page.Control(i).TabIndex
                End If
            Next i

            If c IsNot Nothing Then
                Host.ActiveControl = c
                FormHost.FocusControl = c
            Else
                Host.ActiveControl = Nothing
            End If
        End Sub
        Friend Sub AltPressed()
            Alt = True
        End Sub
        Friend Sub AltReleased()
            Alt = False
        End Sub
        ''' <summary>
        ''' Redraws only when the state actually changes; the tab strip adds TabState.AltPressed
        ''' while Alt is held.
        ''' </summary>
        Private Property Alt() As Boolean
            Get
                Return m_AltPressed
            End Get
            Set(ByVal Value As Boolean)
                If m_AltPressed <> Value Then
                    m_AltPressed = Value
                    Redraw()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Picks up an Alt key that was already held down when this container became active.
        ''' </summary>
        Friend Sub EnterActive()
            If BW2Form.AltPressed Then Alt = True
        End Sub
        Friend Sub LeaveActive()
            Alt = False
        End Sub
        ''' <summary>
        ''' The GUID prefixes the user-setting keys "Expanded" and "ActivePageKey", so a new GUID
        ''' detaches the container from previously saved state.
        ''' </summary>
        Friend Sub SetNewGUID()
            m_GUID = System.Guid.NewGuid.ToString
        End Sub
        Friend ReadOnly Property GUID As String
            <DebuggerStepThrough()> Get
                Return m_GUID
            End Get
        End Property
        Public ReadOnly Property Pages As Pages
            <DebuggerStepThrough()> Get
                Return m_Pgs
            End Get
        End Property
        ''' <summary>
        ''' Border widths are 10 px scaled by the skin zoom, so a zoom of 1.5 gives 15 px.
        ''' </summary>
        Public Overrides ReadOnly Property LeftBorder As Integer
            Get
                Return CInt(10 * Skin.ControlSkin.Zoom)
            End Get
        End Property
        ''' <summary>
        ''' Evaluates to 0 only for a nested container with a hidden expander and a single page
        ''' whose caption is empty, which has no tab strip; every other combination yields 10 px
        ''' scaled by zoom.
        ''' </summary>
        Public Overrides ReadOnly Property UpperBorder As Integer
            Get
                If Parent Is Nothing Then
                    If m_HideExpander Then
                        If m_PageCount = 1 Then
                            If m_Pages(0).CurrentCaption = "" Then
                                Return CInt(10 * Skin.ControlSkin.Zoom)
                            Else
                                Return CInt(10 * Skin.ControlSkin.Zoom)
                            End If
                        Else
                            Return CInt(10 * Skin.ControlSkin.Zoom)
                        End If
                    Else
                        Return CInt(10 * Skin.ControlSkin.Zoom)
                    End If
                Else
                    If m_HideExpander Then
                        If m_PageCount = 1 AndAlso m_Pages(0).CurrentCaption = "" Then
                            Return 0
                        Else
                            Return CInt(10 * Skin.ControlSkin.Zoom)
                        End If
                    Else
                        Return CInt(10 * Skin.ControlSkin.Zoom)
                    End If

                End If

            End Get
        End Property
        Public Overrides ReadOnly Property RightBorder As Integer
            Get
                Return CInt(10 * Skin.ControlSkin.Zoom)
            End Get
        End Property
        Public Overrides ReadOnly Property LowerBorder As Integer
            Get
                Return CInt(10 * Skin.ControlSkin.Zoom)
            End Get
        End Property
        ''' <summary>
        ''' Height of the tab strip: zero when there is nothing to show (single page, empty caption,
        ''' hidden expander), otherwise one caption height per row, for example 22 px times 2 rows =
        ''' 44.
        ''' </summary>
        Public Overrides ReadOnly Property PageRowsAreaHeight As Integer
            Get
                If m_PageCount = 1 AndAlso m_Pages(0).CurrentCaption = "" AndAlso m_HideExpander Then
                    Return 0
                Else
                    Return m_CaptionHeight * m_RowCount
                End If
            End Get
        End Property
        Protected Overrides Sub OnDispose()
            ' Errors are skipped so that one failing step does not stop the remaining release
            ' work, the settings save and the base disposal.
            On Error Resume Next
            If FormHost.ActiveContainer Is Me Then FormHost.ActiveContainer = Nothing
            If Box IsNot Nothing Then RemoveHandler Box.VisibleChanged, AddressOf BoxOnVisibleChanged
            m_PatternBrush.Dispose()
            m_PatternBrush = Nothing
            m_Draw.Dispose()
            m_Draw = Nothing
            If m_ContainerDraw IsNot Nothing Then m_ContainerDraw.Dispose()
            m_ContainerDraw = Nothing
            m_BorderPen.Dispose()
            m_BorderPen = Nothing
            m_Next = Nothing
            m_FirstChild = Nothing
            m_Parent = Nothing

            Dim i As Integer
            For i = 0 To m_PageCount - 1
                m_Pages(i).Dispose()
                m_Pages(i) = Nothing
                m_FirstChildren(i) = Nothing
                m_PageHotKeys(i) = Nothing
            Next

            ' Runs after the pages are released; SaveUserSettings guards its page lookup with Try,
            ' and it returns at once when m_Disposed is already set.
            SaveUserSettings()
            MyBase.OnDispose()
        End Sub
        ''' <summary>
        ''' Stores the expansion state only when the default is UserSetting and otherwise removes
        ''' it, so a stale value is not picked up after the default changes. The active page is
        ''' stored by key, not by index; when no key can be found the entry is removed.
        ''' </summary>
        Friend Sub SaveUserSettings()
            If m_Disposed OrElse UserSettings Is Nothing Then Return
            If m_DefaultExpanded = ExpandType.UserSetting Then
                UserSettings.SetValue(GUID & "Expanded", m_Expanded)
            Else
                UserSettings.RemoveValue(GUID & "Expanded")
            End If
            If m_KeepActivePage Then
                Dim key As String = ""
                Try
                    Dim pg As Page = Me.Pages.Item(m_ActivePage)
                    If pg IsNot Nothing Then
                        key = pg.Key
                    End If
                Catch
                End Try
                If String.IsNullOrEmpty(key) Then
                    UserSettings.RemoveValue(GUID & "ActivePageKey")
                Else
                    UserSettings.SetValue(GUID & "ActivePageKey", key)
                End If
            Else
                UserSettings.RemoveValue(GUID & "ActivePageKey")
            End If
        End Sub
        ''' <summary>
        ''' With a business item, the collapsed-caption key is translated. If that yields nothing
        ''' and the container has an available page, the captions of the pages are joined with ", ",
        ''' skipping protected pages outside edit mode. For example, pages "Address", protected
        ''' "Bank" and "Notes" give "Address, Notes". Without a business item, the key itself is
        ''' used as the text.
        ''' </summary>
        Public Sub SetCaption()
            If BusinessItem IsNot Nothing Then
                Dim ltext As String = m_CollapsedCaptionKey
                ltext = BusinessItem.GetCaptionByKey(ltext)
                If ltext = "" AndAlso Not m_NoAP Then
                    For i As Integer = 0 To m_PageCount - 1
                        If m_Pages(i) Is Nothing Then Continue For
                        If m_Pages(i).Protector.IsProtected Then
                            If Not Editmode Then
                                Continue For
                            End If
                        End If
                        If ltext <> "" Then ltext &= ", "
                        ltext &= m_Pages(i).CurrentCaption
                    Next
                End If
                m_CurrentCollapsedCaption = ltext
            Else
                m_CurrentCollapsedCaption = m_CollapsedCaptionKey
            End If
        End Sub
        Public Overrides Function GetEditItemGUID() As String
            Return "37bd034a-24d5-4311-880b-efb1b62fe9b4"
        End Function
        ''' <summary>
        ''' A new control goes onto the active page. The container is expanded so that the control
        ''' can be seen, and its height is recomputed unless height updates are inhibited.
        ''' </summary>
        Protected Overrides Sub OnAdd(ByVal c As Control)
            MyBase.OnAdd(c)
            c.PageIndex = m_ActivePage
            c.Refresh()
            Me.Expanded = True
            If Not m_InhibitSetHeight Then SetHeight()
        End Sub
        Public Property InhibitSetHeight() As Boolean
            Get
                Return m_InhibitSetHeight
            End Get
            Set(ByVal Value As Boolean)
                m_InhibitSetHeight = Value
            End Set
        End Property
        ''' <summary>
        ''' Only an expanded container shrinks after a control is removed; a collapsed one already
        ''' has its caption-only height.
        ''' </summary>
        Protected Overrides Sub OnRemove(ByVal c As Control)
            MyBase.OnRemove(c)
            If m_Expanded Then SetHeight()
        End Sub
        ''' <summary>
        ''' Composes the full picture in m_ContainerDraw: the page background offset relative to the
        ''' outermost container, the form background behind a top-level tab strip, the border, the
        ''' edit-mode pattern frame and labels, the tab strip, and then the controls when expanded.
        ''' The Finally block blits whatever was drawn so far to the screen even if a step throws.
        ''' </summary>
        Protected Overrides Sub BoxOnPaint(ByVal gpe As Graphics, ByVal ClipRectangle As Rectangle)
            Dim si As PatternInfo = Nothing
            m_ContainerDraw.StartSession(gpe, New Point(0, 0), Box.Size)
            Dim g As Graphics = m_ContainerDraw.GetGraphics
            Try
                m_ContainerSize = GetContainerSize()
                m_ContainerOffset.X = Box.Location.X - GetFirstContainer(Parent).Box.Location.X + ClipRectangle.X
                m_ContainerOffset.Y = Box.Location.Y - GetFirstContainer(Parent).Box.Location.Y + ClipRectangle.Y
                Skin.ControlSkin.DrawPageBackground(m_ContainerDraw, New Rectangle(New Point(0, 0), m_ContainerSize), ClipRectangle, m_ContainerOffset)
                If m_Parent Is Nothing Then
                    Dim oldcol As Color = m_ContainerDraw.BaseColor
                    m_ContainerDraw.BaseColor = App.CurrentStyle.Colors.GetColor("Surface")
                    Skin.ControlSkin.DrawFormBackground(m_ContainerDraw, Host.GetForm.ClientRectangle, New Rectangle(0, 0, Box.ClientSize.Width, PageRowsAreaHeight), CalculateOffset(Box))
                    m_ContainerDraw.BaseColor = oldcol
                End If
                ' Outside edit mode, the first child used for the border decision is the first
                ' available one, skipping protected children and children that have no page left.
                If m_Expanded OrElse m_Parent IsNot Nothing Then
                    Dim fcb As Container = m_FirstChild
                    If Not InEditmode Then
                        Do While fcb IsNot Nothing
                            If fcb.IsAvailable Then Exit Do
                            fcb = fcb.NextContainer
                        Loop
                    End If
                    Dim nb As Container = m_Next
                    ' tlc is True when this box closes its group at the bottom. That is the case
                    ' for a top-level container without an available child, or for a nested one
                    ' that is collapsed or childless and has no following sibling that could be
                    ' shown. Outside edit mode, a first child that is protected or has no page
                    ' also counts.
                    Dim tlc As Boolean = (m_Parent Is Nothing AndAlso fcb Is Nothing) OrElse (m_Parent IsNot Nothing AndAlso (fcb Is Nothing OrElse Not m_Expanded) AndAlso (nb Is Nothing OrElse (Not nb.IsAvailable AndAlso Not InEditmode)))
                    If Not InEditmode Then
                        tlc = tlc OrElse (fcb IsNot Nothing AndAlso fcb.m_Protector.IsProtected)
                        tlc = tlc OrElse (fcb IsNot Nothing AndAlso fcb.m_NoAP)
                    End If
                    Dim drawbottomline As Boolean = False
                    ' Only single-page containers ask the skin for a bottom line under the tab.
                    If m_PageCount = 1 Then drawbottomline = True
                    Skin.ControlSkin.DrawContainerBorder(m_ContainerDraw, New Rectangle(0, PageRowsAreaHeight, Box.ClientSize.Width, Box.ClientSize.Height), m_Parent Is Nothing, tlc, m_HideExpander, drawbottomline)
                End If
                ValidateDraw()
                If Editmode Then
                    si = GetParentPattern()
                    ' In edit mode, a 6 px hatched frame (bottom band, band under the caption,
                    ' left and right bands) marks pattern content: green when the pattern comes
                    ' from a source property, yellow when it is inherited from a pattern.
                    If (m_Expanded AndAlso si IsNot Nothing) OrElse PatternSourcePropertyName <> "" Then
                        Dim hb As System.Drawing.Drawing2D.HatchBrush
                        If PatternSourcePropertyName <> "" Then
                            hb = New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DarkDownwardDiagonal, Color.Green, Box.BackColor)
                        Else
                            hb = New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DarkDownwardDiagonal, Color.Yellow, Box.BackColor)
                        End If
                        Dim size As Integer = 6
                        Dim rec As Rectangle
                        rec = New Rectangle(0, Box.Size.Height - size, Box.Size.Width, size)
                        g.FillRectangle(hb, rec)
                        rec = New Rectangle(0, m_CaptionHeight, Box.Size.Width, size)
                        g.FillRectangle(hb, rec)
                        rec = New Rectangle(0, m_CaptionHeight + size, size, Box.Size.Height - m_CaptionHeight - 2 * size)
                        g.FillRectangle(hb, rec)
                        rec = New Rectangle(Box.Size.Width - size, m_CaptionHeight + size, size, Box.Size.Height - m_CaptionHeight - 2 * size)
                        g.FillRectangle(hb, rec)
                        hb.Dispose()
                    End If
                End If
                m_Draw.Blit(g, New Point(0, m_UpperOffset))
                If Editmode AndAlso si IsNot Nothing Then
                    Dim ts As Integer
                    ts = CInt(g.MeasureString(si.Code, Skin.ControlSkin.Font).Width)
                    g.DrawString(si.Code, Skin.ControlSkin.Font, m_PatternBrush, Box.ClientSize.Width - ts - 7, Box.ClientSize.Height - 15)
                End If
                ' In edit mode, the lower-left corner lists the platforms on which the container
                ' or the active page is switched off.
                If Editmode Then
                    Dim txt As String = ""
                    If Not AvailableInPlattform Then txt &= " (Cont-Cli)"
                    If Not AvailableInWeb Then txt &= " (Cont-Web)"
                    If Not Page.AvailableInPlattform Then txt &= " (Page-Cli)"
                    If Not Page.AvailableInWeb Then txt &= " (Page-Web)"
                    txt = Trim(txt)
                    If txt <> "" Then
                        Dim ts As Integer = CInt(g.MeasureString(txt, Skin.ControlSkin.Font).Width)
                        g.DrawString(txt, Skin.ControlSkin.Font, m_PatternBrush, 7, Box.ClientSize.Height - 15)
                    End If
                End If
                If m_Expanded Then MyBase.BoxOnPaint(g, ClipRectangle)
            Finally
                m_ContainerDraw.Blit(gpe, New Point(0, m_UpperOffset))
            End Try
        End Sub
        ''' <summary>
        ''' A top-level container is shown directly. A nested one is shown only when its parent is
        ''' expanded and visible and it is the first child of the parent's active page. The parent
        ''' is refreshed in both cases so its border reflects the change.
        ''' </summary>
        Private Sub ProtectedShow()

            If m_Parent Is Nothing Then
                If Box IsNot Nothing Then
                    Box.Visible = True
                    SetChildBoxVisible(True)
                End If
            Else
                If m_Parent.Expanded AndAlso m_Parent.Box.Visible AndAlso m_Parent.m_FirstChildren(m_Parent.m_ActivePage) Is Me Then
                    Box.Visible = True
                    SetChildBoxVisible(True)
                End If
                m_Parent.Refresh()
            End If
        End Sub
        ''' <summary>
        ''' Hides this box and all its descendants; errors from an already released box are
        ''' swallowed.
        ''' </summary>
        Private Sub ProtectedHide()

            If Box IsNot Nothing Then
                Try
                    Box.Visible = False
                    SetChildBoxVisible(False)
                    If m_Parent IsNot Nothing Then
                        m_Parent.Refresh()
                    End If
                Catch
                End Try
            End If
        End Sub
        ''' <summary>
        ''' f keeps the protection state from before the check, so the box is shown or hidden only
        ''' on an actual transition. The container's protection level is inherited from a parent
        ''' container; pages and controls are rechecked only while the container itself is
        ''' unprotected, and their changes decide how much relayout is needed at the end.
        ''' </summary>
        Friend Overrides Sub CheckVisibility()
            Dim f As Boolean = m_Protector.IsProtected
            'Routine 1 - dynamic visibility when among Web / Client / Both
            If Not AvailableInPlattform AndAlso Not Editmode Then
                m_Protector.m_Visible = False
            Else
                'Routine 2 - exceptions for visibility on New / Edit
                If m_DefaultVisible = VisibleType.OnNew Then
                    m_Protector.m_Visible = ControlDataProvider.IsNew OrElse Editmode
                ElseIf m_DefaultVisible = VisibleType.OnEdit Then
                    m_Protector.m_Visible = Not ControlDataProvider.IsNew OrElse Editmode
                End If
            End If
            ' A nested container is never more permissive than its parent; a top-level one starts
            ' from ReadWrite.
            Dim plvl As RoleProtector.ProtectionLevel = RoleProtector.ProtectionLevel.ReadWrite
            If TypeOf (m_Parent) Is Container Then
                plvl = m_Parent.m_Protector.ProtectionLevel
            End If
            m_Protector.CheckProtected(plvl)
            If m_Protector.IsProtected Then
                If Not f Then ProtectedHide()
            Else
                If f Then ProtectedShow()
            End If

            Dim rearrangecontainers As Boolean
            Dim arrangecontainerheight As Boolean
            If Not m_Protector.IsProtected Then
                For i = 0 To m_PageCount - 1
                    Dim fpage As Boolean = m_Pages(i).Protector.IsProtected
                    m_Pages(i).CheckVisibility()
                    m_Pages(i).Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
                    If fpage <> m_Pages(i).Protector.IsProtected Then rearrangecontainers = True
                    For j = 0 To m_Pages(i).ControlCount - 1
                        Dim fct As Boolean = m_Pages(i).Control(j).m_Protector.IsProtected
                        m_Pages(i).Control(j).CheckProtection()
                        If fct <> m_Pages(i).Control(j).m_Protector.IsProtected Then arrangecontainerheight = True
                    Next
                Next
            End If
            ' Moves off a protected active page. Outside edit mode the search runs forward first
            ' and then backward. For example, with pages 0 to 3, active page 1 and pages 1 and 2
            ' protected, page 3 is chosen; with 1, 2 and 3 protected, page 0 is chosen. If no page
            ' is left, m_NoAP is set and the whole container is hidden.
            If Page.Protector.IsProtected OrElse m_NoAP Then
                Dim pg As Integer = m_ActivePage
                If Not InEditmode Then
                    Do While pg <= m_PageCount - 1
                        If Not m_Pages(pg).Protector.IsProtected Then Exit Do
                        pg += 1
                    Loop
                End If
                If pg > m_PageCount - 1 Then
                    pg = m_ActivePage
                    Do While pg >= 0
                        If Not m_Pages(pg).Protector.IsProtected Then Exit Do
                        pg = pg - 1
                    Loop
                    If pg < 0 Then
                        m_NoAP = True
                        ProtectedHide()
                    Else
                        If m_NoAP Then
                            m_NoAP = False
                            ProtectedShow()
                        End If
                        SetActivePage(pg)
                    End If
                Else
                    If m_NoAP Then
                        m_NoAP = False
                        ProtectedShow()
                    End If
                    SetActivePage(pg)
                End If
            End If
            ' Expanded containers relayout according to what changed; collapsed ones only
            ' re-resolve their caption and relayout if that text changed.
            If m_Expanded Then
                If arrangecontainerheight Then SetHeight()
                If rearrangecontainers Then BoxOnResize()
                If rearrangecontainers OrElse arrangecontainerheight Then Refresh()
            Else
                Dim str As String = m_CurrentCollapsedCaption
                SetCaption()
                If str <> m_CurrentCollapsedCaption Then
                    BoxOnResize()
                    Refresh()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Depth-first successor. It steps into the first child when there is one, the container is
        ''' expanded (or CheckExpanded is False) and it is available (or in edit mode). Otherwise it
        ''' takes the next sibling. At the end of a sibling chain it jumps to the next sibling of
        ''' the outermost ancestor. It returns Nothing after the last container.
        ''' </summary>
        Friend Shared Function GetNext(ByVal c As Container, Optional ByVal CheckExpanded As Boolean = True) As Container
            If c.FirstChild IsNot Nothing AndAlso (c.Expanded OrElse Not CheckExpanded) AndAlso ((Not c.m_Protector.IsProtected AndAlso Not c.m_NoAP) OrElse c.InEditmode) Then Return c.FirstChild
            If c.NextContainer Is Nothing Then
                If c.Parent IsNot Nothing Then
                    Dim p As Container = c.Parent
                    Do While p.Parent IsNot Nothing
                        p = p.Parent
                    Loop
                    If p.NextContainer IsNot Nothing Then
                        Return p.NextContainer
                    End If
                End If
            Else
                Return c.NextContainer
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Finds the predecessor by walking GetNext from the first container until the step lands
        ''' on c, so each call costs a scan of the list. The result is Nothing when c is the first
        ''' container or cannot be reached.
        ''' </summary>
        Friend Shared Function GetPrevious(ByVal c As Container, Optional ByVal CheckExpanded As Boolean = True) As Container
            Dim p As Container = c.Containers.FirstContainer
            Do While p IsNot Nothing AndAlso GetNext(p, CheckExpanded) IsNot c
                p = GetNext(p, CheckExpanded)
            Loop
            Return p
        End Function
        ''' <summary>
        ''' After the flag changes, protection is recomputed, the box is shown only if unprotected
        ''' and some page is available, control visibility is reapplied and every container is
        ''' rearranged.
        ''' </summary>
        Public Property Visible() As Boolean
            <DebuggerStepThrough()> Get
                Return m_Protector.m_Visible
            End Get
            Set(ByVal Value As Boolean)
                If m_Protector.m_Visible <> Value Then
                    m_Protector.m_Visible = Value
                    m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
                    Box.Visible = Not m_Protector.IsProtected AndAlso Not m_NoAP
                    ProcessVisibility()
                    m_Containers.Arrange()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns the outermost ancestor reached from the given container; when that container is
        ''' Nothing (this container is top-level), Me is returned.
        ''' </summary>
        Private Function GetFirstContainer(ByVal parent As Container) As Container
            Dim c As Container = parent
            Do While c IsNot Nothing
                If c.m_Parent Is Nothing Then Return c
                c = c.Parent
            Loop
            Return Me
        End Function
        ''' <summary>
        ''' Height of the outermost container plus the height of every container in the collection
        ''' that has it as outermost ancestor, at that container's width. For example, a top box of
        ''' 120 px with descendants of 80 and 60 px gives 260. The scan ends when the collection's
        ''' Item returns Nothing.
        ''' </summary>
        Friend Function GetContainerSize() As Size
            Dim s As Integer
            Dim fc As Container = GetFirstContainer(Parent)
            s = fc.Box.Height
            Dim cx As Container = m_Containers.Item(0)
            Dim i As Integer = 1
            While cx IsNot Nothing
                Dim fcx As Container = GetFirstContainer(cx)
                If fc.Equals(fcx) AndAlso Not fc.Equals(cx) Then s += cx.Box.Height
                cx = m_Containers.Item(i)
                i += 1
            End While
            Return New Size(fc.Box.Width, s)
        End Function
        ''' <summary>
        ''' Sums locations up the parent chain but skips the outermost control, which has no parent,
        ''' so the result is the box position within the form's client area.
        ''' </summary>
        Friend Function CalculateOffset(ByVal pb As PictureBox) As Point
            Dim x As Integer = pb.Location.X
            Dim y As Integer = pb.Location.Y
            Dim c As System.Windows.Forms.Control = pb.Parent
            Do While c IsNot Nothing
                If c.Parent IsNot Nothing Then
                    x += c.Location.X
                    y += c.Location.Y
                End If
                c = c.Parent
            Loop
            Return New Point(x, y)
        End Function
        ''' <summary>
        ''' Like GetNext, but skips containers that are protected or have no page, except in edit
        ''' mode where every container can be reached.
        ''' </summary>
        Friend Function GetNextPossible() As Container
            Dim c As Container
            c = GetNext(Me)
            Do While c IsNot Nothing AndAlso Not c.IsAvailable AndAlso Not c.InEditmode
                c = GetNext(c)
            Loop
            Return c
        End Function
        Friend Function GetPreviousPossible(ByVal CheckExpanded As Boolean) As Container
            Dim c As Container
            c = GetPrevious(Me, CheckExpanded)
            Do While c IsNot Nothing AndAlso Not c.IsAvailable AndAlso Not c.InEditmode
                c = GetPrevious(c, CheckExpanded)
            Loop
            Return c
        End Function
        ''' <summary>
        ''' A container takes part in navigation and layout only if it is unprotected and still has
        ''' at least one unprotected page.
        ''' </summary>
        Friend Function IsAvailable() As Boolean
            If m_Protector.IsProtected Then Return False
            If m_NoAP Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Fits this box to the collection width minus both side borders, then places the next
        ''' available container right below it and recurses. A top-level successor gets a
        ''' DistanceBetween gap, a nested one none: a box at Top 100 with Height 200 and a gap of 8
        ''' puts a top-level next box at 308. The last container sets the collection height to its
        ''' bottom plus LowerBorder.
        ''' </summary>
        Friend Sub Chainarrange()
            Dim c As Container
            If Box Is Nothing Then Return
            If Box.Width <> m_Containers.Box.ClientSize.Width - 2 * m_Containers.SideBorder Then Box.Width = m_Containers.Box.ClientSize.Width - 2 * m_Containers.SideBorder
            If Box.Left <> m_Containers.SideBorder Then Box.Left = m_Containers.SideBorder
            c = GetNextPossible()
            If c Is Nothing Then
                m_Containers.Box.Height = Box.Top + Box.Height + m_Containers.LowerBorder
                Return
            End If
            If c.Parent Is Nothing Then
                c.Position = New Point(m_Containers.SideBorder, Box.Top + Box.Height + m_Containers.DistanceBetween)
            Else
                c.Position = New Point(m_Containers.SideBorder, Box.Top + Box.Height)
            End If
            c.Chainarrange()
        End Sub
        Public Sub ProcessVisibility()
            Dim i As Integer
            For i = 0 To ControlCount - 1
                Control(i).ProcessVisibility()
            Next
        End Sub
        ''' <summary>
        ''' Format version 24. The field order here must match what OnSetLayoutStream reads. After
        ''' the header, a flag chooses between inline pages (each page's layout, its hotkey, a child
        ''' count and every child's stream in chain order) and a pattern reference (pattern GUID,
        ''' source property, source pattern name and SQL replace pairs). Inline content is written
        ''' when there is no pattern or while the pattern itself is being saved.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByVal Writer As System.IO.BinaryWriter)
            Dim i As Integer
            Writer.Write(24) ' VERSION
            Writer.Write(m_Name)
            If m_GUID IsNot Nothing Then
                Writer.Write(m_GUID)
            Else
                Writer.Write("")
            End If
            Writer.Write(m_HideExpander)
            Writer.Write(CType(m_DefaultExpanded, Byte))
            Writer.Write(CType(m_DefaultVisible, Byte))
            Writer.Write(m_Expanded)
            If m_CollapsedCaptionKey IsNot Nothing Then
                Writer.Write(m_CollapsedCaptionKey)
            Else
                Writer.Write("")
            End If
            m_Protector.WriteToStream(Writer)
            m_HotKey.WriteToStream(Writer)
            ' Read back as a byte compared against zero.
            Writer.Write(CByte(m_KeepActivePage))
            Writer.Write(m_AvailablePlattform)
            Writer.Write(m_AvailableWeb)
            If (Pattern Is Nothing AndAlso PatternSourcePropertyName = "") OrElse m_PatternSaving Then
                Writer.Write(False)
                Writer.Write(m_PageCount)
                For i = 0 To m_PageCount - 1
                    Dim cx As Container
                    Dim c As Integer
                    m_Pages(i).GetLayoutStream(Writer, Me)
                    m_PageHotKeys(i).WriteToStream(Writer)
                    cx = m_FirstChildren(i)
                    c = 0
                    Do While cx IsNot Nothing
                        c += 1
                        cx = cx.NextContainer
                    Loop
                    Writer.Write(c)
                    If c > 0 Then
                        cx = m_FirstChildren(i)
                        Do While cx IsNot Nothing
                            cx.GetLayoutStream(Writer)
                            cx = cx.NextContainer
                        Loop
                    End If
                Next
            Else
                Writer.Write(True)
                If Pattern IsNot Nothing Then
                    Writer.Write(Pattern.GUID)
                Else
                    Writer.Write("")
                End If
                If PatternSourcePropertyName IsNot Nothing Then
                    Writer.Write(PatternSourcePropertyName)
                Else
                    Writer.Write("")
                End If
                If m_PatternSourcePatternName IsNot Nothing Then
                    Writer.Write(m_PatternSourcePatternName)
                Else
                    Writer.Write("")
                End If
                Writer.Write(m_SQLReplace.Length)
                For i = 0 To m_SQLReplace.GetUpperBound(0)
                    Writer.Write(m_SQLReplace(i).FromVal)
                    Writer.Write(m_SQLReplace(i).ToVal)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Reloads the pattern when it changes, except while this container is writing it out.
        ''' </summary>
        Protected Overrides Sub m_Pattern_Changed()
            If Not m_PatternSaving Then
                LoadPattern(m_Pattern.GUID)
            End If
        End Sub
        ''' <summary>
        ''' Uses the nearest pattern on this container or an ancestor, and falls back to the host's
        ''' pattern.
        ''' </summary>
        Public Overrides ReadOnly Property PatternGUID As String
            Get
                Dim li As PatternInfo = GetParentPattern()
                If li IsNot Nothing Then Return li.GUID
                Return Host.PatternGUID
            End Get
        End Property
        ''' <summary>
        ''' When no dynamic pattern resolves, the content is emptied and the container is hidden
        ''' through the inner visibility flag.
        ''' </summary>
        Protected Overrides Sub NoDynamicPattern()
            Clear()
            InnerVisible = False
        End Sub
        ''' <summary>
        ''' Visibility flag held in the protector apart from m_Visible; CheckProtected combines
        ''' them, and the box follows the result.
        ''' </summary>
        Private Property InnerVisible() As Boolean
            Get
                Return m_Protector.m_InnerVisible
            End Get
            Set(ByVal Value As Boolean)
                If m_Protector.m_InnerVisible <> Value Then
                    m_Protector.m_InnerVisible = Value
                    m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
                    If Box IsNot Nothing Then Box.Visible = Not m_Protector.IsProtected AndAlso Not m_NoAP
                    m_Containers.Arrange()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Hides the container when the pattern does not exist; pattern types other than the two
        ''' container types are ignored. A hierarchical pattern replaces the whole layout, pages and
        ''' children included. A single-container pattern reads only this container, and in edit
        ''' mode existing extra pages and children are removed first. m_LoadingPattern tells
        ''' OnSetLayoutStream that the stream comes from a pattern. Errors are traced, and the
        ''' loading flag is reset.
        ''' </summary>
        Protected Overrides Sub OnLoadPattern(ByVal GUID As String)
            Try
                If ControlDataProvider?.Portal Is Nothing OrElse Not ControlDataProvider.Portal.PatternInfos.Exists(GUID) Then
                    InnerVisible = False
                    Return
                End If
                Dim li As PatternInfo = ControlDataProvider.Portal.PatternInfos(GUID)
                If li.m_Type <> PatternInfo.PatternType.HierarchalContainer AndAlso li.m_Type <> PatternInfo.PatternType.SingleContainer Then Return
                m_Pattern = li
                m_LoadingPattern = True
                Dim ms As New System.IO.MemoryStream(m_Pattern.LoadLayout())
                Dim br As New System.IO.BinaryReader(ms)
                If li.m_Type = PatternInfo.PatternType.HierarchalContainer Then
                    SetLayoutStream(br)
                ElseIf li.m_Type = PatternInfo.PatternType.SingleContainer Then
                    If Editmode Then
                        ' Removes from the highest index down so that removals do not shift pages
                        ' still to be removed; RemovePage keeps the last remaining page, so page 0
                        ' survives.
                        For i = m_PageCount - 1 To 1 Step -1
                            RemovePage(i)
                        Next
                        If m_FirstChild IsNot Nothing Then
                            Dim ct As Container = m_FirstChild
                            Do While ct IsNot Nothing
                                m_Containers.Remove(ct)
                                ct = ct.NextContainer
                            Loop
                            m_FirstChild = Nothing
                        End If
                    End If
                    SetLayoutStream(br)
                    ' Controls from the pattern all belong to page 0 and get the move and resize
                    ' handlers that keep the height in step.
                    For i = 0 To Page.ControlCount - 1
                        Page.Control(i).PageIndex = 0
                        AddHandler Page.Control(i).Move, AddressOf OnControlMove
                        AddHandler Page.Control(i).Resize, AddressOf OnControlResize
                    Next
                End If
                br.Close()
                ms.Close()
                m_LoadingPattern = False
                If Editmode AndAlso m_Expanded Then SetHeight()
                If Host.SettingLayout = False Then
                    Refresh()
                    RefreshChildren()
                End If
            Catch ex As Exception
                m_LoadingPattern = False
                If Host IsNot Nothing AndAlso Host.BusinessItem IsNot Nothing Then
                    Host.BusinessItem.Portal.m_Trace.BW2Trace(ex, Me)
                End If
            End Try
        End Sub
        Friend ReadOnly Property HotKey() As HotKey
            Get
                Return m_HotKey
            End Get
        End Property
        ''' <summary>
        ''' Acts only on a visible container and only if focus is not already inside it: expands it,
        ''' focuses its first control and scrolls it to the top.
        ''' </summary>
        Friend Sub HotKeyPressed()
            If Visible Then
                If Host.ActiveControl Is Nothing OrElse Host.ActiveControl.Container IsNot Me Then
                    Expanded = True
                    FocusFirstControl()
                    ToTop()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Acts only when expanded and visible, and skips the work when this container already has
        ''' focus on the requested page.
        ''' </summary>
        Friend Sub PageHotKeyPressed(ByVal Index As Integer)
            If Expanded AndAlso Visible Then
                If Host.ActiveControl Is Nothing OrElse Host.ActiveControl.Container IsNot Me OrElse m_ActivePage <> Index Then
                    ToTop()
                    SetActivePage(Index)
                    FocusFirstControl()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes XML export. A pattern-backed container is exported only as a reference to its
        ''' pattern. Otherwise a Container element carries only attributes that differ from the
        ''' defaults, marks nested containers as FrameContainer, and contains every page.
        ''' </summary>
        Public Overrides Sub ExportLayout(tw As System.Xml.XmlTextWriter, Context As BusinessObjects.ExportContext)

            If Context Is Nothing Then Exit Sub
            If (m_Pattern IsNot Nothing AndAlso Not m_PatternSaving) Then
                tw.WriteStartElement("BW2Pattern")
                tw.WriteAttributeString("PatternGuid", m_Pattern.GUID)
                tw.WriteEndElement()
                Exit Sub
            End If

            tw.WriteStartElement("Container")


            tw.WriteAttributeString("Key", Name)
            If Not Me.AvailableInPlattform Then
                tw.WriteAttributeString("AvailableInSmartClient", "0")
            End If
            If Not Me.AvailableInWeb Then
                tw.WriteAttributeString("AvailableInWeb", "0")
            End If
            If Me.Visible = False Then
                tw.WriteAttributeString("Visible", "0")
            End If

            If Me.Parent IsNot Nothing Then
                tw.WriteAttributeString("Class", "FrameContainer")
            End If

            If m_DefaultVisible <> VisibleType.Always Then
                tw.WriteAttributeString("DefaultVisibility", CStr(m_DefaultVisible))
            End If

            If m_Protector IsNot Nothing Then m_Protector.ExportLayout(tw, Context)

            If CollapsedCaptionKey <> "" Then
                tw.WriteAttributeString("CaptionKey", CollapsedCaptionKey)
            End If

            For i = 0 To Me.Pages.Count - 1
                Me.Pages(i).ExportLayout(tw, Context, True)
            Next

            tw.WriteEndElement()
        End Sub
        ''' <summary>
        ''' Reads the stream written by OnGetLayoutStream, accepting older versions by testing the
        ''' version number before each field. The header is applied when the version is at least 23
        ''' or the stream is not a pattern; for older pattern streams the same fields are read and
        ''' discarded, so the container keeps its own name and settings. The content ends either in
        ''' a pattern reference or in inline pages with nested child containers.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByVal Reader As System.IO.BinaryReader)
            Dim i As Integer
            Dim v As Integer
            Dim d As String
            Dim b As Boolean
            Dim c As Boolean

            m_SettingLayout = True
            Dim rue As Boolean = True
            v = Reader.ReadInt32() 'Version
            If v >= 23 OrElse Not m_LoadingPattern Then
                If v > 3 Then
                    d = Reader.ReadString()
                    If Host IsNot Nothing Then
                        ' Keeps asking the host for a fresh generated name until Rename succeeds,
                        ' so the loop ends with a registered name.
                        Do While Not b
                            Try
                                Host.Rename(m_Name, d)
                                b = True
                            Catch
                                d = Host.GetNewName(Me.GetType)
                            End Try
                        Loop
                    End If
                    m_Name = d
                    If v > 10 Then m_GUID = Reader.ReadString()
                    If v > 4 Then
                        m_HideExpander = Reader.ReadBoolean()
                        If v > 5 Then
                            ' Default expansion format by version: above 14 two bytes (expansion
                            ' and visibility), 10 to 14 an Int16 with visibility Always, 6 to 9 a
                            ' Boolean mapped to Always or Never.
                            If v > 9 Then
                                If v > 14 Then
                                    m_DefaultExpanded = CType(Reader.ReadByte, ExpandType)
                                    m_DefaultVisible = CType(Reader.ReadByte, VisibleType)
                                Else
                                    m_DefaultExpanded = CType(Reader.ReadInt16(), ExpandType)
                                    m_DefaultVisible = VisibleType.Always
                                End If
                            Else
                                If Reader.ReadBoolean() Then
                                    m_DefaultExpanded = ExpandType.Always
                                Else
                                    m_DefaultExpanded = ExpandType.Never
                                End If
                                m_DefaultVisible = VisibleType.Always
                            End If
                        End If
                        ' rue is the stored expansion flag, used when the default is UserSetting
                        ' and no saved value exists; streams older than 22 count as expanded.
                        If v >= 22 Then
                            rue = Reader.ReadBoolean()
                        End If
                    End If
                End If
                ' Streams older than 18 carry 100 caption strings that are read only to advance
                ' past them.
                If v < 18 Then
                    Dim MyCaptions(99) As String
                    For i = 0 To 99
                        MyCaptions(i) = Reader.ReadString()
                    Next
                Else
                    m_CollapsedCaptionKey = Reader.ReadString()
                End If
                If v > 8 Then
                    m_Protector.ReadFromStream(Reader)
                    If v > 18 Then m_HotKey.ReadFromStream(Reader)
                    If v > 20 Then m_KeepActivePage = (Reader.ReadByte() <> 0)
                ElseIf (v > 7) Then
                    Dim lc As Integer = Reader.ReadInt32() - 1
                    For i = 0 To lc
                        Dim lx As Int64 = Reader.ReadInt64
                    Next i
                End If

                ' Applies the default visibility at load time; unlike CheckVisibility, edit mode
                ' does not override OnNew or OnEdit here.
                Select Case m_DefaultVisible
                    Case VisibleType.Never
                        m_Protector.m_Visible = False
                    Case VisibleType.OnNew
                        m_Protector.m_Visible = ControlDataProvider.IsNew
                    Case VisibleType.OnEdit
                        m_Protector.m_Visible = Not ControlDataProvider.IsNew
                    Case Else
                        m_Protector.m_Visible = True
                End Select
                m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)

                ' A nested container is shown only when its parent box is visible and expanded.
                If Parent IsNot Nothing Then c = Parent.Box.Visible AndAlso Parent.Expanded
                If Not m_Protector.IsProtected AndAlso (Parent Is Nothing OrElse c) Then
                    ProtectedShow()
                Else
                    ProtectedHide()
                End If
                Select Case m_DefaultExpanded
                    Case ExpandType.Never
                        m_Expanded = False
                    Case ExpandType.OnNew
                        m_Expanded = ControlDataProvider.IsNew
                    Case ExpandType.OnEdit
                        m_Expanded = Not ControlDataProvider.IsNew
                    Case ExpandType.Always
                        m_Expanded = True
                    Case Else
                        If UserSettings IsNot Nothing AndAlso UserSettings.KeyExists(GUID & "Expanded") Then
                            m_Expanded = UserSettings.GetBoolean(GUID & "Expanded")
                        Else
                            m_Expanded = rue
                        End If
                End Select

                ' A collapsed box is just the caption plus upper offset, and for a nested one the
                ' skin's bottom padding: 22 + 0 + 4 = 26 px for a 22 px caption and 4 px padding.
                If m_Expanded = False Then
                    Dim measure As ControlMeasurement
                    Dim y As Integer
                    If Parent IsNot Nothing Then
                        measure = Skin.ControlSkin.GetContainerMeasurement()
                        y = measure.Padding.Bottom
                    End If
                    Box.Size = New Size(Box.Size.Width, m_CaptionHeight + m_UpperOffset + y)
                End If

            Else
                If v < 17 Then
                    If v > 3 Then
                        d = Reader.ReadString()
                        If v > 10 Then Reader.ReadString()
                        If v > 4 Then
                            Reader.ReadBoolean()
                            If v > 5 Then
                                If v > 9 Then
                                    If v > 14 Then
                                        Reader.ReadByte()
                                        Reader.ReadByte()
                                    Else
                                        Reader.ReadInt16()
                                    End If
                                Else
                                    Reader.ReadBoolean()
                                End If
                            End If
                        End If
                    End If

                    For i = 0 To 99
                        Reader.ReadString()
                    Next
                    If v > 8 Then
                        Dim p As New Protector(Me, Nothing)
                        p.ReadFromStream(Reader)
                    ElseIf (v > 7) Then
                        Dim lc As Integer = Reader.ReadInt32() - 1
                        For i = 0 To lc
                            Dim lx As Int64 = Reader.ReadInt64
                        Next i
                    End If
                End If
            End If

            If v >= 24 Then
                m_AvailablePlattform = Reader.ReadBoolean
                m_AvailableWeb = Reader.ReadBoolean
            End If

            ' Pattern reference: a dynamic pattern selected through a source property takes
            ' priority; otherwise the pattern is loaded by its GUID.
            If Reader.ReadBoolean() = True Then 'IsPattern
                Dim g As String = Reader.ReadString()
                If v > 11 Then
                    PatternSourcePropertyName = Reader.ReadString
                    m_PatternSourcePatternName = Reader.ReadString()
                End If
                If v > 12 Then
                    Dim rc As Integer = Reader.ReadInt32()
                    ReDim m_SQLReplace(rc - 1)
                    For i = 0 To rc - 1
                        m_SQLReplace(i).FromVal = Reader.ReadString()
                        m_SQLReplace(i).ToVal = Reader.ReadString()
                    Next
                End If
                If PatternSourcePropertyName <> "" Then
                    LoadDynamicPattern()
                    If Pattern Is Nothing Then m_SettingLayout = False
                Else
                    LoadPattern(g)
                End If
            Else
                Dim cnt As Integer
                Dim j As Integer
                Dim cp As Container
                Dim lastcp As Container
                ' Inline pages: all per-page arrays are rebuilt to the stored page count. Blank
                ' keys get a generated one, and a case-insensitive duplicate gets "(2)" appended,
                ' so a second "Main" becomes "Main(2)".
                m_PageCount = Reader.ReadInt32()
                m_PageKeys = New Hashtable
                ReDim m_Pages(m_PageCount - 1)
                ReDim m_PageHotKeys(m_PageCount - 1)
                ReDim m_FirstChildren(m_PageCount - 1)
                ReDim m_Arranged(m_PageCount - 1)
                For i = 0 To m_PageCount - 1
                    m_Pages(i) = New Page(Me)
                    m_Pages(i).SetLayoutStream(Reader, Me)
                    m_PageHotKeys(i) = New HotKey
                    If v > 19 Then m_PageHotKeys(i).ReadFromStream(Reader)
                    If m_Pages(i).m_Key = "" Then m_Pages(i).m_Key = GetNewPageKey()
                    Try
                        m_PageKeys.Add(m_Pages(i).m_Key.ToLower(System.Globalization.CultureInfo.InvariantCulture), i)
                    Catch
                        m_Pages(i).m_Key = m_Pages(i).m_Key & "(2)"
                        m_PageKeys.Add(m_Pages(i).m_Key.ToLower(System.Globalization.CultureInfo.InvariantCulture), i)
                    End Try
                    For j = 0 To m_Pages(i).ControlCount - 1
                        m_Pages(i).Control(j).PageIndex = i
                        AddHandler m_Pages(i).Control(j).Move, AddressOf OnControlMove
                        AddHandler m_Pages(i).Control(j).Resize, AddressOf OnControlResize
                    Next j
                    cnt = Reader.ReadInt32
                    lastcp = Nothing
                    ' Children are created through the collection, linked through NextContainer in
                    ' stream order, and given their parent before their own stream is read,
                    ' because their loading checks whether the parent box is visible and expanded.
                    ' Children of pages other than the first start hidden.
                    For j = 1 To cnt
                        cp = m_Containers.AddContainer()
                        If i <> 0 Then cp.Box.Visible = False
                        If lastcp Is Nothing Then
                            m_FirstChildren(i) = cp
                            ' Overwritten by each page that has children; the SetActivePage calls
                            ' below reset it from m_FirstChildren.
                            m_FirstChild = cp
                        Else
                            lastcp.NextContainer = cp
                        End If
                        cp.Parent = Me
                        cp.SetLayoutStream(Reader)
                        lastcp = cp
                    Next
                Next i

                ' Row count and tab metrics are sized before the first activation because drawing
                ' and hit-testing use them.
                SetMaxRow()
                ReDim m_TabMetrics(m_RowCount - 1)
                For i = 0 To m_RowCount - 1
                    ReDim m_TabMetrics(i).TabMetrics(m_PageCount - 1)
                Next
                m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
                ' First activation runs while m_SettingLayout is still True; -1 keeps it from
                ' deactivating a page of the previous layout, and errors are ignored.
                m_ActivePage = -1
                Try
                    SetActivePage(0)
                Catch
                    'Ignore Error
                End Try
                If m_Expanded Then
                    SetHeight()
                Else
                    Dim child As Container = m_FirstChild
                    Do While child IsNot Nothing
                        child.Box.Visible = False
                        child.SetChildBoxVisible(False)
                        child = child.NextContainer
                    Loop
                End If
                ' Activated again once the layout flag is cleared, so SetHeight and BoxOnResize
                ' now take effect. The saved page key is used only if that page exists, is visible
                ' and is unprotected; an older integer "ActivePage" entry is also honored.
                m_SettingLayout = False
                m_ActivePage = -1
                Try
                    If m_KeepActivePage AndAlso UserSettings IsNot Nothing AndAlso UserSettings.KeyExists(GUID & "ActivePageKey") Then
                        Dim keyoldactive As String = UserSettings.GetString(GUID & "ActivePageKey")
                        If Me.Pages.Exists(keyoldactive) AndAlso Me.Pages.Item(keyoldactive).Visible AndAlso Not Me.Pages.Item(keyoldactive).Protector.IsProtected Then
                            SetActivePage(Me.PageIndex(keyoldactive))
                        Else
                            SetActivePage(0)
                        End If
                    ElseIf m_KeepActivePage AndAlso UserSettings IsNot Nothing AndAlso UserSettings.KeyExists(GUID & "ActivePage") Then
                        SetActivePage(UserSettings.GetInteger(GUID & "ActivePage"))
                    Else
                        SetActivePage(0)
                    End If
                Catch
                    'Ignore Error
                End Try

                ' May move the active page away from a protected one and hide the container when
                ' no page is left.
                CheckVisibility()
            End If
            SetCaption()
            BoxOnResize()
        End Sub


        ''' <summary>
        ''' Security tables are applied to the container's roles or to the active page's roles.
        ''' </summary>
        Friend Sub SetSecurityTable(ByVal tb As Tools.Table)
            m_Protector.m_Roles.SetTable(tb)
        End Sub
        Friend Sub SetActivePageSecurityTable(ByVal tb As Tools.Table)
            m_Pages(m_ActivePage).Protector.m_Roles.SetTable(tb)
        End Sub
        ''' <summary>
        ''' Copies container settings and the active page's settings into the edit item. The
        ''' ActivePage entries always describe whichever page is active, and SetActivePage refreshes
        ''' them when this container is selected.
        ''' </summary>
        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
            EditItem.Properties.Item("HideExpander").Value = m_HideExpander
            EditItem.Properties.Item("DefaultExpanded").Value = m_DefaultExpanded
            EditItem.Properties.Item("DefaultVisible").Value = m_DefaultVisible
            EditItem.Properties.Item("CollapsedCaptionKey").Value = m_CollapsedCaptionKey
            EditItem.Properties.Item("ActivePageCaptionKey").Value = m_Pages(m_ActivePage).CaptionKey
            EditItem.Properties.Item("ActivePageDefaultVisible").Value = m_Pages(m_ActivePage).m_DefaultVisible
            EditItem.Properties.Item("Name").Value = m_Name
            EditItem.Properties.Item("Row").Value = m_Pages(m_ActivePage).Row
            EditItem.Properties.Item("Tag1").Value = m_Tags(0)
            EditItem.Properties.Item("Tag2").Value = m_Tags(1)
            EditItem.Properties.Item("Tag3").Value = m_Tags(2)
            EditItem.Properties.Item("PatternSourcePropertyName").Value = PatternSourcePropertyName
            EditItem.Properties.Item("PatternSourcePatternName").Value = m_PatternSourcePatternName
            EditItem.Properties.Item("SQLReplace").Value = SQLReplaceString
            CType(EditItem, OblaTec.BW2Browser.Controls.Design.EditContainerItem).SetSecurityTable(m_Protector.m_Roles.GetTable)
            EditItem.Properties.Item("SecurityEnabled").Value = m_Protector.m_Roles.Active
            EditItem.Properties.Item("HotKey").Value = m_HotKey.GetString
            EditItem.Properties.Item("KeepActivePage").Value = m_KeepActivePage
            EditItem.Properties.Item("ContainerGUID").ManagedValue = m_GUID
            EditItem.Properties.Item("ActivePageHotKey").Value = m_PageHotKeys(m_ActivePage).GetString
            CType(EditItem, OblaTec.BW2Browser.Controls.Design.EditContainerItem).SetActivePageSecurityTable(m_Pages(m_ActivePage).Protector.m_Roles.GetTable)
            EditItem.Properties.Item("ActivePageSecurityEnabled").Value = m_Pages(m_ActivePage).Protector.m_Roles.Active
            EditItem.Properties.Item("ActivePageKey").Value = m_Pages(m_ActivePage).m_Key
            EditItem.Properties.Item("ActivePageAvailablePlattform").Value = m_Pages(m_ActivePage).AvailableInPlattform
            EditItem.Properties.Item("ActivePageAvailableWeb").Value = m_Pages(m_ActivePage).AvailableInWeb
            EditItem.Properties.Item("ActivePageRegistryKey").Value = m_Pages(m_ActivePage).m_RegistryKey
            EditItem.Properties.Item("ActivePageGUID").ManagedValue = m_Pages(m_ActivePage).GUID

        End Sub
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
            ' "Tag1" to "Tag3" map to m_Tags indexes 0 to 2 by the number after "Tag"; for example
            ' "Tag2" writes m_Tags(1).
            If Name.StartsWith("Tag") Then m_Tags(CInt(Name.Substring(3)) - 1) = CType(NewValue, String)
            Select Case Name
                Case "Name"
                    Me.Name = CStr(NewValue)
                    ' Writes back the name the host actually accepted, which may differ from the
                    ' requested one.
                    EditItem.Properties.Item("Name").Value = m_Name
                Case "HideExpander"
                    ' Expands first, since a container with a hidden expander cannot be collapsed
                    ' by the user.
                    Expanded = True
                    m_HideExpander = CBool(NewValue)
                    BoxOnResize()
                    Refresh()
                Case "DefaultExpanded"
                    m_DefaultExpanded = CType(NewValue, ExpandType)
                Case "DefaultVisible"
                    m_DefaultVisible = CType(NewValue, VisibleType)
                Case "CollapsedCaptionKey"
                    CollapsedCaptionKey = CStr(NewValue)
                Case "SecurityEnabled"
                    m_Protector.m_Roles.Active = CBool(NewValue)
                Case "HotKey"
                    m_HotKey.SetString(CStr(NewValue))
                    EditItem.Properties.Item("HotKey").Value = m_HotKey.GetString
                Case "ActivePageHotKey"
                    m_PageHotKeys(m_ActivePage).SetString(CStr(NewValue))
                    EditItem.Properties.Item("ActivePageHotKey").Value = m_PageHotKeys(m_ActivePage).GetString
                Case "ActivePageSecurityEnabled"
                    m_Pages(m_ActivePage).Protector.m_Roles.Active = CBool(NewValue)
                Case "ActivePageCaptionKey"
                    Dim cap As String = m_Pages(m_ActivePage).CurrentCaption
                    m_Pages(m_ActivePage).CaptionKey = CStr(NewValue)
                    If cap <> m_Pages(m_ActivePage).CurrentCaption AndAlso Expanded Then
                        BoxOnResize() : Refresh()
                    End If
                ' An empty key is rejected. A different key that already exists (ignoring case) is
                ' rejected and the old value is restored. A change only in letter case of the
                ' current key is accepted directly.
                Case "ActivePageKey"
                    If CStr(NewValue) = "" Then
                        BusinessItem.ShowInformation(Of IInteractive)("KeyEmpty", "Prime", True, Nothing)
                        EditItem.Properties.Item("ActivePageKey").Value = m_Pages(m_ActivePage).m_Key
                    ElseIf m_Pages(m_ActivePage).m_Key = "" OrElse Not String.Equals(m_Pages(m_ActivePage).m_Key, CStr(NewValue), StringComparison.InvariantCultureIgnoreCase) Then
                        If m_PageKeys.ContainsKey(CStr(NewValue).ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                            BusinessItem.ShowInformation(Of IInteractive)("KeyExists", "Prime", True, Nothing)
                            EditItem.Properties.Item("ActivePageKey").Value = m_Pages(m_ActivePage).m_Key
                        Else
                            m_Pages(m_ActivePage).Key = CStr(NewValue)
                        End If
                    Else
                        m_Pages(m_ActivePage).Key = CStr(NewValue)
                    End If
                Case "ActivePageDefaultVisible"
                    m_Pages(m_ActivePage).m_DefaultVisible = CType(NewValue, VisibleType)
                Case "PatternSourcePropertyName"
                    PatternSourcePropertyName = CStr(NewValue)
                    LoadDynamicPattern()
                Case "PatternSourcePatternName"
                    m_PatternSourcePatternName = CStr(NewValue)
                    LoadDynamicPattern()
                Case "SQLReplace"
                    SQLReplaceString = CStr(NewValue)
                Case "KeepActivePage"
                    m_KeepActivePage = CBool(NewValue)
                Case "ActivePageAvailablePlattform"
                    m_Pages(m_ActivePage).m_AvailablePlattform = CBool(NewValue)
                    Redraw()
                Case "ActivePageAvailableWeb"
                    m_Pages(m_ActivePage).m_AvailableWeb = CBool(NewValue)
                    Redraw()
                Case "ActivePageRegistryKey"
                    m_Pages(m_ActivePage).m_RegistryKey = CStr(NewValue)
                    Redraw()
                ' Changing a page's row can change the number of rows, so the row count is
                ' recomputed before redrawing.
                Case "Row"
                    m_Pages(m_ActivePage).Row = CType(NewValue, Integer)
                    SetMaxRow()
                    Redraw()
            End Select
        End Sub
        ''' <summary>
        ''' The add-page and remove-page buttons of the edit item act on this container.
        ''' </summary>
        Protected Overrides Sub OnEditControlEvent(ByRef EditItem As BusinessObjects.BusinessItem, ByVal sender As Control, ByVal e As ControlEventArg)
            Select Case e.Name
                Case "Click"
                    If sender.Name = "ButtonAddPage" Then
                        AddPage()
                    ElseIf sender.Name = "ButtonRemovePage" Then
                        RemovePage()
                    End If
            End Select
        End Sub
        Protected Overrides Sub ShowPopUpEditmode(ByVal Bar As Tools.MenuBar)
            If TypeOf FormHost.SelectedControl Is Container Then
                Bar.AddSeparator()
                Bar.Add(Host.EditItem.Menus.Item("Container"))
                Bar.Add(Host.EditItem.Menus.Item("Page"))
            End If
            MyBase.ShowPopUpEditmode(Bar)
        End Sub
        ''' <summary>
        ''' Entering edit mode shows the box if it is top-level, or if its parent is expanded and
        ''' visible and this container is anywhere in the parent's active-page chain. Leaving edit
        ''' mode hides it again when it is protected or has no page, and recomputes the height of a
        ''' visible expanded box.
        ''' </summary>
        Public Overrides Property Editmode() As Boolean
            Get
                Return MyBase.Editmode
            End Get
            Set(ByVal Value As Boolean)
                MyBase.Editmode = Value
                Dim cc As Container = Nothing
                SetCaption()
                If Value Then
                    If Parent IsNot Nothing Then
                        cc = Parent.m_FirstChildren(Parent.m_ActivePage)
                        Do While cc IsNot Nothing AndAlso cc IsNot Me
                            cc = cc.NextContainer
                        Loop
                    End If
                    If Parent Is Nothing OrElse (Parent.Expanded AndAlso cc Is Me AndAlso Parent.Box.Visible) Then Box.Visible = True
                Else
                    If m_Protector.IsProtected OrElse m_NoAP Then
                        If Box Is Nothing Then Return
                        Box.Visible = False
                    End If
                    If m_Expanded AndAlso Box IsNot Nothing AndAlso Box.Visible Then SetHeight()
                End If
                BoxOnResize()
                Refresh()
            End Set
        End Property
        ''' <summary>
        ''' When the second page is added, the key table is rebuilt from the current page. A new
        ''' page with a generated key is then appended to all per-page arrays and activated; with
        ''' page1 and page2 present, the new page is page3.
        ''' </summary>
        Public Sub AddPage()
            If m_PageCount = 1 Then
                m_PageKeys = New Hashtable
                m_Pages(0) = Page
                m_PageKeys.Add(m_Pages(0).m_Key.ToLower(System.Globalization.CultureInfo.InvariantCulture), 0)
            End If
            m_PageCount += 1
            ReDim Preserve m_Pages(m_PageCount - 1)
            ReDim Preserve m_FirstChildren(m_PageCount - 1)
            ReDim Preserve m_Arranged(m_PageCount - 1)
            ReDim Preserve m_PageHotKeys(m_PageCount - 1)
            m_Pages(m_PageCount - 1) = New Page(Me)
            m_Pages(m_PageCount - 1).m_Key = GetNewPageKey()
            m_PageKeys.Add(m_Pages(m_PageCount - 1).m_Key, m_PageCount - 1)
            m_PageHotKeys(m_PageCount - 1) = New HotKey
            SetActivePage(m_PageCount - 1)
        End Sub
        ''' <summary>
        ''' Returns "page" followed by the smallest number from 1 upward that is not used, so with
        ''' page1 and page3 present it returns page2.
        ''' </summary>
        Private Function GetNewPageKey() As String
            Dim i As Integer = 1
            Dim s As String = "page"
            Do While m_PageKeys.ContainsKey(s & i)
                i += 1
            Loop
            Return s & i
        End Function
        ''' <summary>
        ''' The last remaining page cannot be removed; without an index, the active page is removed.
        ''' Its child containers are removed from the collection, the arrays are compacted, and
        ''' controls on later pages get renumbered page indexes. The active index is kept but
        ''' clamped, so removing page 2 of 3 while it is active makes page 1 active.
        ''' </summary>
        Friend Sub RemovePage(Optional ByVal PageIndex As Integer = -1)
            If m_PageCount = 1 Then Return
            If PageIndex < 0 Then PageIndex = m_ActivePage
            Dim f As Container = m_FirstChildren(PageIndex)
            Do While f IsNot Nothing
                m_Containers.Remove(f)
                f = f.NextContainer
            Loop
            m_Pages(PageIndex).Dispose()
            Dim i As Integer
            Dim j As Integer
            m_PageCount = m_PageCount - 1
            Dim np As Page()
            ReDim np(m_PageCount - 1)
            Dim nc As Container()
            ReDim nc(m_PageCount - 1)
            Dim nk As HotKey()
            ReDim nk(m_PageCount - 1)

            For i = 0 To m_PageCount
                If i <> PageIndex Then
                    np(j) = m_Pages(i)
                    nc(j) = m_FirstChildren(i)
                    nk(j) = m_PageHotKeys(i)
                    For k = 0 To np(j).ControlCount - 1
                        np(j).Control(k).PageIndex = j
                    Next k
                    j += 1
                Else
                    m_PageKeys.Remove(m_Pages(i).m_Key)
                End If
            Next
            m_Pages = np
            m_FirstChildren = nc
            m_PageHotKeys = nk
            i = m_ActivePage
            m_ActivePage = -1
            If i > m_PageCount - 1 Then i = m_PageCount - 1
            SetActivePage(i)
        End Sub
        ''' <summary>
        ''' Recomputes the height only when expanded, since a collapsed box keeps its caption
        ''' height.
        ''' </summary>
        Friend Sub SetHeightExternal()
            If m_Expanded Then SetHeight()
        End Sub
        ''' <summary>
        ''' Next top-level container that is available, expanded and auto-sizing. SetHeight
        ''' stretches only a container that has no such successor, so only the last of them fills
        ''' the window.
        ''' </summary>
        Private Function GetNextExpandedRoot() As Container
            Dim rc As Container
            rc = GetNext(Me)
            Do While rc IsNot Nothing AndAlso (Not rc.IsAvailable OrElse Not rc.Expanded OrElse rc.Parent IsNot Nothing OrElse Not rc.IsAutoSizing) AndAlso Not rc.InEditmode
                rc = GetNext(rc)
            Loop
            Return rc
        End Function
        ''' <summary>
        ''' A container auto-sizes when a visible control on its active page is anchored to the
        ''' bottom; never in edit mode.
        ''' </summary>
        Private Function IsAutoSizing() As Boolean
            Dim i As Integer
            If Editmode Then Return False
            If m_ActivePage >= 0 AndAlso m_ActivePage < m_PageCount AndAlso m_Pages(m_ActivePage) IsNot Nothing Then
                With m_Pages(m_ActivePage)
                    For i = 0 To .ControlCount - 1
                        If .Control(i).Visible AndAlso .Control(i).Anchor.Bottom Then Return True
                    Next
                End With
            End If
            Return False
        End Function
        ''' <summary>
        ''' Content height starts at the caption; without children it adds the upper border and the
        ''' tab rows. Each shown control then raises it to its Y plus its height plus the tab rows,
        ''' using the designed size outside edit mode. For example, caption 22, control at Y 100
        ''' with height 50 and tab rows 22 give 172, plus a lower border of 10 = 182. A stretching
        ''' container instead takes the larger of that value and s3. The box is resized and the
        ''' following containers rearranged only when the height changes.
        ''' </summary>
        Protected Sub SetHeight()
            Dim i As Integer
            Dim s As Boolean = (Not m_SettingLayout AndAlso Parent Is Nothing AndAlso IsAutoSizing AndAlso GetNextExpandedRoot() Is Nothing)
            Dim ls As Integer
            Dim ps As Integer
            Dim ch As Integer
            Dim thgt As Size = Host.ClientSize
            Dim s3 As Integer = 0
            ' s3 is the space left for this container: host client height minus its top and lower
            ' border, minus every direct child and every later top-level container with its direct
            ' children. Collapsed ones count as caption plus gap.
            If s Then
                s3 = thgt.Height - Position.Y - LowerBorder
                Dim f As Container = Me
                Dim c As Container = FirstChild
                ' GetNext continues past this subtree, but only direct children of this container
                ' are subtracted.
                Do While c IsNot Nothing
                    If c.IsAvailable AndAlso c.Parent Is f Then
                        If c.Expanded Then
                            s3 -= (c.Box.Height + Containers.DistanceBetween)
                        Else
                            s3 -= (m_CaptionHeight + Containers.DistanceBetween)
                        End If
                    End If
                    c = GetNext(c)
                Loop
                f = GetNextContainer()
                Do While f IsNot Nothing
                    If f.Parent Is Nothing AndAlso f.IsAvailable Then
                        If f.Expanded Then
                            s3 -= (f.Box.Height + Containers.DistanceBetween)
                            c = f.FirstChild
                            Do While c IsNot Nothing
                                If c.IsAvailable AndAlso c.Parent Is f Then
                                    If c.Expanded Then
                                        s3 -= (c.Box.Height + Containers.DistanceBetween)
                                    Else
                                        s3 -= (m_CaptionHeight + Containers.DistanceBetween)
                                    End If
                                End If
                                c = GetNext(c)
                            Loop
                        Else
                            s3 -= (m_CaptionHeight + Containers.DistanceBetween)
                        End If
                    End If

                    f = f.GetNextContainer()
                Loop
            End If
            ls = m_CaptionHeight
            ch = ls
            If FirstChild Is Nothing Then ls += UpperBorder + PageRowsAreaHeight
            Dim an As Integer = 0
            If (m_ActivePage >= 0 AndAlso m_ActivePage < m_PageCount AndAlso m_Pages(m_ActivePage) IsNot Nothing) Then
                With m_Pages(m_ActivePage)
                    For i = 0 To .ControlCount - 1
                        If .Control(i).Visible OrElse Editmode Then
                            Dim cs As Integer
                            If Not Editmode Then
                                cs = .Control(i).OriginalSize.Height + PageRowsAreaHeight
                            Else
                                cs = .Control(i).Size.Height + PageRowsAreaHeight
                            End If
                            ls = Math.Max(.Control(i).Position.Y + cs, ls)
                            an += 1
                        End If
                    Next
                End With
            End If
            If an = 0 Then
                ls = Math.Max(ls, ch)
            End If
            ps = Math.Max(ls + LowerBorder, s3)
            If (Not Box Is Nothing) Then
                If ps <> Box.Size.Height Then
                    Dim heightoffset As Integer = 0
                    Box.Size = New Size(Box.Size.Width - heightoffset, ps)
                    Me.Chainarrange()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Counts distinct Row values among pages that would be shown (unprotected, or all pages in
        ''' edit mode), with a minimum of one: rows 0, 0, 1, 3 give 3 tab rows.
        ''' </summary>
        Private Sub SetMaxRow()
            Dim rowdic As New Generic.Dictionary(Of Integer, Boolean)

            For i = 0 To m_PageCount - 1
                If m_Pages(i) IsNot Nothing Then
                    If m_Pages(i).Protector.IsProtected AndAlso Not InEditmode Then Continue For
                    If Not rowdic.ContainsKey(m_Pages(i).Row) Then
                        rowdic(m_Pages(i).Row) = True
                    End If
                End If
            Next
            m_RowCount = Math.Max(1, rowdic.Keys.Count)
        End Sub
        ''' <summary>
        ''' Outside edit mode, moves the row holding the active page to the last slot, next to the
        ''' content, and keeps the other rows in order: rows A, B (active), C become A, C, B.
        ''' </summary>
        Private Sub SetActiveRow()
            Dim Index As Integer = 0
            Dim ir As Integer = -1
            Dim mtab(m_TabMetrics.GetUpperBound(0)) As TabPages

            If Not InEditmode Then
                For i = 0 To m_TabMetrics.GetUpperBound(0)
                    If Not m_TabMetrics(i).IsActiveIndex Then
                        mtab(Index) = m_TabMetrics(i)
                        Index += 1
                    Else
                        ir = i
                    End If
                Next
                mtab(m_TabMetrics.GetUpperBound(0)) = m_TabMetrics(ir)
                m_TabMetrics = mtab
            End If
        End Sub
        ''' <summary>
        ''' Returns this container's pattern, or the nearest ancestor's, or Nothing.
        ''' </summary>
        Friend Function GetParentPattern() As PatternInfo
            Dim pt As PatternInfo = Nothing
            If Pattern IsNot Nothing Then
                pt = Pattern
            Else
                If Parent IsNot Nothing Then
                    Dim pa As Container = Parent
                    Do While pa IsNot Nothing AndAlso pa.Pattern Is Nothing
                        pa = pa.Parent
                    Loop
                    If pa IsNot Nothing Then
                        pt = pa.Pattern
                    End If
                End If
            End If
            Return pt
        End Function
        Public Sub Repaint()
            BoxOnResize()
            Refresh()
        End Sub
        ''' <summary>
        ''' Skipped while the layout is loading. Controls on the inactive pages are resized too, and
        ''' errors (for example with no portal connection) are traced rather than thrown. Afterwards
        ''' the boxes are invalidated and the tab strip is marked for rebuilding on the next paint.
        ''' </summary>
        Protected Overrides Sub BoxOnResize()
            If m_SettingLayout Then Return
            Dim f As Integer
            Dim cnt As Integer
            Try
                For f = 0 To m_PageCount - 1
                    If f = m_ActivePage Then Continue For
                    If m_Pages(f) Is Nothing Then Continue For
                    For cnt = 0 To m_Pages(f).ControlCount - 1
                        If m_Pages(f).Control(cnt) IsNot Nothing Then
                            m_Pages(f).Control(cnt).ContainerResize()
                        End If
                    Next
                Next
            Catch ex As Exception
                If ControlDataProvider IsNot Nothing Then ControlDataProvider.Portal.Trace.BW2Trace(ex, Me)
                'Unable to initialize controls properly, portal is maybe disconnected.
            End Try
            MyBase.BoxOnResize()
            If Box IsNot Nothing Then
                Box.Invalidate()
                m_Containers.Box.Invalidate()
                m_InvalidDraw = True
            End If
        End Sub
        ''' <summary>
        ''' Set by BoxOnResize; ValidateDraw rebuilds the tab strip and tab metrics only when it is
        ''' True.
        ''' </summary>
        Private m_InvalidDraw As Boolean
        ''' <summary>
        ''' Rebuilds m_Draw and m_TabMetrics from the current pages. An expanded single page gets
        ''' one tab. Expanded multiple pages are distributed into rows, measured and placed left to
        ''' right. A collapsed container shows either all page tabs or one tab with the collapsed
        ''' caption, depending on the skin. The expander icon is drawn last.
        ''' </summary>
        Private Sub ValidateDraw()
            Dim i As Integer = 0
            Dim ts As TabState
            Dim hgt As Integer
            Dim g As Graphics
            Dim b0 As Boolean
            Dim ox As Integer
            Dim gx As ControlMeasurement
            If m_InvalidDraw Then
                m_InvalidDraw = False
                hgt = m_CaptionHeight
                g = CreateGraphics()
                If g IsNot Nothing Then
                    m_Draw.StartSession(g, New Point(0, m_UpperOffset), New Size(Box.ClientSize.Width, PageRowsAreaHeight + 3))
                    If Alt Then ts = ts Or TabState.AltPressed
                    If m_Expanded Then ts = ts Or TabState.Expanded
                    If m_HideExpander Then ts = ts Or TabState.NoIcon
                    b0 = False
                    If m_Parent IsNot Nothing Then b0 = True
                    If m_Expanded Then
                        gx = Skin.ControlSkin.GetContainerMeasurement()
                        ox = gx.Padding.Left
                        ReDim m_TabMetrics(m_RowCount - 1)
                        For i = 0 To m_RowCount - 1
                            ReDim m_TabMetrics(i).TabMetrics(m_Pages.Length - 1)
                        Next
                        If m_PageCount = 1 Then
                            If m_ActivePage < 0 Then m_ActivePage = 0
                            ' Tabs start right of the expander icon at 19 px scaled by zoom plus
                            ' the left padding, for example 19 + 4 = 23 at zoom 1.
                            If Not m_HideExpander Then m_TabMetrics(0).TabMetrics(0).Pos = CInt(19 * Skin.ControlSkin.Zoom) + ox
                            If m_Pages(m_ActivePage).CurrentCaption = "" AndAlso m_HideExpander Then
                                ts = ts Or TabState.HideExpander
                                hgt = 0
                            End If
                            Dim siz As SizeF = m_Draw.GetGraphics().MeasureString(m_Pages(m_ActivePage).CurrentCaption, Skin.ControlSkin.ActiveFont)
                            Dim width As Integer = 0
                            ' With the OnlyOneOther style, the single tab spans the whole width;
                            ' with AllTheSame, it is sized to its caption like multi-page tabs.
                            If (Skin.ControlSkin.GetPageStyle And PageStyle.OnlyOneOther) = PageStyle.OnlyOneOther Then
                                m_TabMetrics(0).TabMetrics(0).Size = CInt(siz.Width) + m_TabMetrics(0).TabMetrics(0).Pos
                                width = Box.ClientSize.Width - 1
                            ElseIf (Skin.ControlSkin.GetPageStyle And PageStyle.AllTheSame) = PageStyle.AllTheSame Then
                                m_TabMetrics(0).TabMetrics(0).Size = CInt(siz.Width) + hgt - m_OverLap
                                width = m_TabMetrics(0).TabMetrics(0).Size
                            End If
                            Skin.ControlSkin.DrawTab(m_Draw, New Rectangle(m_TabMetrics(0).TabMetrics(0).Pos, 0, width, m_CaptionHeight), New Rectangle(New Point(0, 0), New Size(Box.ClientSize.Width, hgt)), m_Pages(m_ActivePage).CurrentCaption, 0, m_ActivePage, m_PageCount, 1, 1, True, b0, ts, m_ContainerSize, m_ContainerOffset, 0)
                        ElseIf m_PageCount > 1 Then
                            Dim iPage As Integer
                            Dim r As Integer
                            Dim p As Integer
                            Dim pActive As Integer
                            m_DropSize = hgt - m_OverLap
                            ' Each page goes into the first row slot that is still unassigned or
                            ' already holds its Row value, so slots follow the order in which rows
                            ' first appear. Row values 1, 0, 1 put pages 0 and 2 into slot 0 and
                            ' page 1 into slot 1. Indexes counts the tabs placed per slot.
                            Dim Indexes(m_TabMetrics.GetUpperBound(0)) As Integer
                            For i = 0 To Indexes.GetUpperBound(0)
                                m_TabMetrics(i).RowIndex = -1
                                m_TabMetrics(i).IsActiveIndex = False
                            Next
                            For iPage = 0 To m_PageCount - 1
                                If m_Pages(iPage) Is Nothing Then Continue For
                                r = m_Pages(iPage).Row
                                For i = 0 To m_TabMetrics.GetUpperBound(0)
                                    If m_Pages(iPage) IsNot Nothing Then
                                        If Not m_Pages(iPage).Protector.IsProtected OrElse InEditmode Then
                                            If m_TabMetrics(i).RowIndex <> -1 AndAlso m_TabMetrics(i).RowIndex <> r Then Continue For
                                            If iPage = m_ActivePage Then
                                                pActive = Indexes(i)
                                                m_TabMetrics(i).IsActiveIndex = True
                                            End If
                                            m_TabMetrics(i).RowIndex = r
                                            m_TabMetrics(i).TabMetrics(Indexes(i)).PageIndex = iPage
                                            Indexes(i) += 1
                                            Exit For
                                        End If
                                    End If
                                    If m_Pages(iPage) IsNot Nothing AndAlso (m_Pages(iPage).Protector.IsProtected OrElse Not InEditmode) AndAlso iPage = m_ActivePage Then
                                        pActive = 0
                                        m_TabMetrics(0).IsActiveIndex = True
                                    End If
                                Next i
                            Next iPage
                            ' Trims each row's tab array to the number of tabs actually placed.
                            For i = 0 To m_TabMetrics.GetUpperBound(0)
                                ReDim Preserve m_TabMetrics(i).TabMetrics(Indexes(i) - 1)
                            Next
                            SetActiveRow()
                            ' Within a row, each tab's width is its caption width plus row height
                            ' minus overlap (an empty caption counts as 6), and the next tab
                            ' starts at Pos + Size. For example Pos 23, caption 40, height 22
                            ' gives Size 59, and the next tab at 82.
                            For r = 0 To m_TabMetrics.GetUpperBound(0)
                                m_TabMetrics(r).TabMetrics(0).Pos = 0
                                If m_TabMoving AndAlso r = m_SelectedRow Then
                                    ts = ts Or TabState.TabMoving
                                    If m_DropTab = m_TabMetrics(m_SelectedRow).TabMetrics(0).PageIndex AndAlso m_DropBefore Then ts = ts Or TabState.DropBefore
                                Else
                                    ts = (ts And (Not TabState.TabMoving)) And (Not TabState.DropBefore)
                                End If
                                If Not m_HideExpander Then
                                    m_TabMetrics(r).TabMetrics(0).Pos = CInt(19 * Skin.ControlSkin.Zoom) + ox
                                End If
                                m_TabMetrics(r).posY = hgt * r
                                For p = 0 To m_TabMetrics(r).TabMetrics.GetUpperBound(0)
                                    Dim dr As Boolean = False
                                    Dim drt As TabState = 0
                                    ' During a drag on this row, the tab before the drop point
                                    ' gets the DropAfter marker; with DropBefore set, that is the
                                    ' tab before the drop target.
                                    If r = m_SelectedRow Then
                                        If m_DropBefore Then
                                            If p < m_TabMetrics(r).TabMetrics.GetUpperBound(0) Then
                                                dr = m_TabMetrics(r).TabMetrics(p + 1).PageIndex = m_DropTab
                                            End If
                                        Else
                                            dr = m_TabMetrics(r).TabMetrics(p).PageIndex = m_DropTab
                                        End If
                                        If m_TabMoving AndAlso m_SelectedRow = r Then
                                            drt = drt Or TabState.TabMoving
                                            If dr Then drt = drt Or TabState.DropAfter
                                        End If
                                    End If
                                    Dim siz As SizeF = m_Draw.GetGraphics().MeasureString(m_Pages(m_TabMetrics(r).TabMetrics(p).PageIndex).CurrentCaption, Skin.ControlSkin.ActiveFont)
                                    If siz.Width = 0 Then
                                        siz.Width = 6
                                    End If
                                    m_TabMetrics(r).TabMetrics(p).Size = CInt(siz.Width) + hgt - m_OverLap
                                    Dim nextx As Integer = 0
                                    ' The right edge of the last tab in the previous row is passed
                                    ' to the skin.
                                    If r > 0 Then
                                        Dim pz As Integer = m_TabMetrics(r - 1).TabMetrics.GetUpperBound(0)
                                        nextx = m_TabMetrics(r - 1).TabMetrics(pz).Pos + m_TabMetrics(r - 1).TabMetrics(pz).Size
                                    End If
                                    Skin.ControlSkin.DrawTab(m_Draw, New Rectangle(m_TabMetrics(r).TabMetrics(p).Pos, m_TabMetrics(r).posY, m_TabMetrics(r).TabMetrics(p).Size, m_TabMetrics(r).posY + hgt), New Rectangle(New Point(0, 0), New Size(Box.ClientSize.Width, m_TabMetrics(r).posY + hgt)), m_Pages(m_TabMetrics(r).TabMetrics(p).PageIndex).CurrentCaption, p, pActive, r,
                                        m_TabMetrics(r).TabMetrics.GetUpperBound(0), m_RowCount - 1, False, m_Parent IsNot Nothing, ts Or drt, m_ContainerSize, m_ContainerOffset, nextx)
                                    If p < m_TabMetrics(r).TabMetrics.GetUpperBound(0) Then
                                        m_TabMetrics(r).TabMetrics(p + 1).Pos = m_TabMetrics(r).TabMetrics(p).Pos + m_TabMetrics(r).TabMetrics(p).Size
                                    End If
                                Next p
                            Next r
                        End If
                        ' The expander icon is drawn on the last tab row, the one next to the
                        ' content.
                        If Not Me.m_HideExpander Then
                            Dim siz As Size
                            Try
                                If Skin.ControlSkin.HasImage("ContainerExpanded") Then
                                    siz = Skin.ControlSkin.GetImage("ContainerExpanded").Size
                                End If
                                Skin.ControlSkin.DrawImage(m_Draw, New Rectangle(ox, hgt * (m_RowCount - 1), siz.Width, hgt), "ContainerExpanded", 0, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                            Catch
                            End Try
                        End If
                    Else
                        gx = Skin.ControlSkin.GetContainerMeasurement()
                        Dim oy As Integer = gx.Padding.Left
                        ' When the skin shows all pages while collapsed, every shown page gets a
                        ' tab side by side; otherwise one tab shows the collapsed caption, falling
                        ' back to the page caption when there is a single page.
                        If (Skin.ControlSkin.GetPageStyle And PageStyle.AllSeparatedWhenCollapsed) = PageStyle.AllSeparatedWhenCollapsed Then
                            ReDim Preserve m_TabMetrics(0)
                            ReDim Preserve m_TabMetrics(0).TabMetrics(m_PageCount - 1)
                            If m_PageCount = 1 Then
                                m_TabMetrics(0).TabMetrics(0).Pos = CInt(19 * Skin.ControlSkin.Zoom) + oy
                                Dim siz As SizeF = m_Draw.GetGraphics().MeasureString(m_Pages(m_ActivePage).CurrentCaption, Skin.ControlSkin.ActiveFont)
                                m_TabMetrics(0).TabMetrics(0).Size = CInt(siz.Width) + m_CaptionHeight - m_OverLap
                                Skin.ControlSkin.DrawTab(m_Draw, New Rectangle(m_TabMetrics(0).TabMetrics(0).Pos, 0, m_TabMetrics(0).TabMetrics(0).Size, hgt), New Rectangle(New Point(0, 0), New Size(Box.ClientSize.Width, hgt)), m_Pages(0).CurrentCaption, 0, 0, 0, m_PageCount, 1, False, b0, ts, m_ContainerSize, m_ContainerOffset, 0)
                            Else
                                Dim cnt As Integer = 0
                                m_TabMetrics(0).TabMetrics(cnt).Pos = CInt(19 * Skin.ControlSkin.Zoom) + oy
                                For p = 0 To m_PageCount - 1
                                    If m_Pages(p) Is Nothing Then Continue For
                                    If m_Pages(p).Protector.IsProtected AndAlso Not InEditmode Then Continue For
                                    If cnt > 0 Then
                                        m_TabMetrics(0).TabMetrics(cnt).Pos = m_TabMetrics(0).TabMetrics(cnt - 1).Pos + m_TabMetrics(0).TabMetrics(cnt - 1).Size
                                    End If
                                    m_TabMetrics(0).TabMetrics(cnt).PageIndex = p
                                    Dim siz As SizeF = m_Draw.GetGraphics().MeasureString(m_Pages(p).CurrentCaption, Skin.ControlSkin.ActiveFont)
                                    If siz.Width = 0 Then siz.Width = 6
                                    m_TabMetrics(0).TabMetrics(cnt).Size = CInt(siz.Width) + hgt - m_OverLap
                                    cnt += 1
                                Next p
                                ReDim Preserve m_TabMetrics(0).TabMetrics(cnt - 1)
                                For p = 0 To m_TabMetrics(0).TabMetrics.GetUpperBound(0)
                                    Skin.ControlSkin.DrawTab(m_Draw, New Rectangle(m_TabMetrics(0).TabMetrics(p).Pos, 0, m_TabMetrics(0).TabMetrics(p).Size, hgt), New Rectangle(New Point(0, 0), New Size(Box.ClientSize.Width, hgt)), m_Pages(m_TabMetrics(0).TabMetrics(p).PageIndex).CurrentCaption, p, 0, 0, m_TabMetrics(0).TabMetrics.GetUpperBound(0) + 1, 1, False, b0, ts, m_ContainerSize, m_ContainerOffset, 0)

                                Next
                            End If
                        Else
                            ReDim Preserve m_TabMetrics(0)
                            ReDim Preserve m_TabMetrics(0).TabMetrics(0)
                            m_TabMetrics(0).TabMetrics(0).Pos = CInt(19 * Skin.ControlSkin.Zoom) + oy
                            m_TabMetrics(0).TabMetrics(0).PageIndex = 0
                            Dim mypage As String = m_CurrentCollapsedCaption
                            If mypage = "" AndAlso m_PageCount = 1 Then
                                mypage = m_Pages(m_ActivePage).CurrentCaption
                            End If
                            m_TabMetrics(0).TabMetrics(0).Size = CInt(m_Draw.GetGraphics().MeasureString(mypage, Skin.ControlSkin.Font).Width)
                            If mypage <> "" Then Skin.ControlSkin.DrawTab(m_Draw, New Rectangle(m_TabMetrics(0).TabMetrics(0).Pos, 0, m_TabMetrics(0).TabMetrics(0).Pos + m_TabMetrics(0).TabMetrics(0).Size, hgt), New Rectangle(New Point(0, 0), New Size(Box.ClientSize.Width, hgt)), mypage, 0, 0, m_PageCount, 1, 1, False, b0, ts, m_ContainerSize, m_ContainerOffset, 0)
                        End If
                        Try
                            Dim siz As Size
                            If Skin.ControlSkin.HasImage("ContainerCollapsed") Then
                                siz = Skin.ControlSkin.GetImage("ContainerCollapsed").Size
                            End If
                            Skin.ControlSkin.DrawImage(m_Draw, New Rectangle(oy, 0, siz.Width, hgt), "ContainerCollapsed", 0, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                        Catch
                        End Try
                    End If
                    m_Draw.EndSession()
                    g.Dispose()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Makes this container active and handles clicks only inside the tab strip band. A click
        ''' on a collapsed or single-page strip, right of the padding and left of the last tab's
        ''' end, toggles expansion. With the separated-when-collapsed style and x of 16 or more, it
        ''' can then also select a page. A click between the padding and x 16 toggles the expander.
        ''' </summary>
        Protected Overrides Sub BoxOnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Button As System.Windows.Forms.MouseButtons)
            Dim i As Integer
            Dim k As Integer
            FormHost.ActiveContainer = Me
            If y > m_UpperOffset AndAlso y < m_UpperOffset + PageRowsAreaHeight Then
                Dim measurement As ControlMeasurement = Skin.ControlSkin.GetContainerMeasurement()
                Dim y2 As Integer = measurement.Padding.Left
                If m_Expanded = False OrElse m_PageCount = 1 Then
                    If (Me.m_HideExpander = False) AndAlso (x > (1 + y2)) Then
                        If ((Me.m_TabMetrics(0).TabMetrics.Length = 0) OrElse (x < (Me.m_TabMetrics(0).TabMetrics(Me.m_TabMetrics(0).TabMetrics.GetUpperBound(0)).Pos + Me.m_TabMetrics(0).TabMetrics(Me.m_TabMetrics(0).TabMetrics.GetUpperBound(0)).Size))) Then
                            Me.Expanded = Not Me.m_Expanded
                            Me.BoxOnResize()
                            If (Skin.ControlSkin.GetPageStyle And PageStyle.AllSeparatedWhenCollapsed) = 0 OrElse x < 16 Then Return
                        End If
                    End If
                End If
                If (x > (1 + y2)) AndAlso (x < 16) AndAlso (Not Me.m_HideExpander) Then
                    Me.Expanded = Not Me.m_Expanded
                    Me.BoxOnResize()
                    Return
                End If
                ' Hit-tests row by caption-height bands and tab by its Pos to Pos + Size (both
                ' edges excluded), then activates the hit page. In edit mode, with the mouse held
                ' on an expanded container, dragging of that tab starts.
                If (Me.m_PageCount > 1) Then
                    Dim lastRow As Integer = Me.m_TabMetrics.GetUpperBound(0)
                    For i = 0 To lastRow
                        Dim lastTab As Integer = Me.m_TabMetrics(i).TabMetrics.GetUpperBound(0)
                        For k = 0 To lastTab
                            Dim pos As Integer = Me.m_TabMetrics(i).TabMetrics(k).Pos
                            If (((x > pos) AndAlso (x < (pos + Me.m_TabMetrics(i).TabMetrics(k).Size))) AndAlso ((y > (Me.m_CaptionHeight * i)) AndAlso (y < (Me.m_CaptionHeight * (i + 1))))) Then
                                If (Me.m_ActivePage <> Me.m_TabMetrics(i).TabMetrics(k).PageIndex) Then
                                    Me.SetActivePage(Me.m_TabMetrics(i).TabMetrics(k).PageIndex)
                                End If
                                If (Me.Editmode AndAlso (ControlContainer.m_MouseDown AndAlso Me.m_Expanded)) Then
                                    Me.m_SelectFrameEnabled = False
                                    Dim offset As Point = New Point((x - Me.m_TabMetrics(i).TabMetrics(k).Pos), (y - Me.m_UpperOffset))
                                    Me.m_MoveOffset = offset
                                    Me.m_TabMoving = True
                                    Me.m_SelectedTab = k
                                    Me.m_SelectedRow = i
                                    Me.StartMoving()
                                End If
                                Return
                            End If
                        Next
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the floating tab inside the box horizontally and pinned to its row. It finds the
        ''' drop target: left of the first tab means before it; within 2 × m_DropSize of a tab's
        ''' right edge means after that tab; within m_DropSize of its left edge means after the
        ''' previous tab (or before the first); past the end means after the last. With Pos 23, Size
        ''' 59 and drop size 19, x in (44, 82] drops after this tab. The strip is redrawn only when
        ''' the target changes.
        ''' </summary>
        Protected Overrides Sub BoxOnMouseMove(ByVal x As Integer, ByVal y As Integer)
            If m_TabMoving Then
                Dim mp As Point = New Point(x - m_MoveOffset.X, y - m_MoveOffset.Y)
                If mp.X < 0 Then mp.X = 0
                If mp.X + m_Mover.Size.Width > Box.ClientSize.Width Then mp.X = Box.ClientSize.Width - m_Mover.Size.Width
                mp.Y = m_UpperOffset + m_TabMetrics(m_SelectedRow).posY + 3
                m_Mover.Location = mp
                Dim mh As Point
                Dim y2 As Integer
                Dim de As Integer = m_DropTab
                Dim db As Boolean = m_DropBefore
                m_DropTab = -1
                m_DropBefore = False
                mh = New Point(x, mp.Y)
                If mh.X < m_TabMetrics(m_SelectedRow).TabMetrics(0).Pos Then
                    m_DropBefore = True
                    m_DropTab = m_TabMetrics(m_SelectedRow).TabMetrics(0).PageIndex
                Else
                    m_DropTab = -1
                    m_DropBefore = False
                    Dim rt As Integer = 0
                    For y2 = 0 To m_TabMetrics(m_SelectedRow).TabMetrics.GetUpperBound(0)
                        If mh.X > (m_TabMetrics(m_SelectedRow).TabMetrics(y2).Pos + m_TabMetrics(m_SelectedRow).TabMetrics(y2).Size) - (2 * m_DropSize) AndAlso mh.X <= (m_TabMetrics(m_SelectedRow).TabMetrics(y2).Pos + m_TabMetrics(m_SelectedRow).TabMetrics(y2).Size) Then
                            m_DropTab = m_TabMetrics(m_SelectedRow).TabMetrics(y2).PageIndex
                            m_DropBefore = False
                            Exit For
                        ElseIf mh.X > m_TabMetrics(m_SelectedRow).TabMetrics(y2).Pos AndAlso mh.X < m_TabMetrics(m_SelectedRow).TabMetrics(y2).Pos + m_DropSize Then
                            If y2 > 0 Then
                                m_DropTab = m_TabMetrics(m_SelectedRow).TabMetrics(y2 - 1).PageIndex
                                m_DropBefore = False
                            Else
                                m_DropTab = m_TabMetrics(m_SelectedRow).TabMetrics(0).PageIndex
                                m_DropBefore = True
                            End If
                            Exit For
                        End If
                        rt = m_TabMetrics(m_SelectedRow).TabMetrics(y2).Pos + m_TabMetrics(m_SelectedRow).TabMetrics(y2).Size
                    Next
                    If m_DropTab = -1 AndAlso mh.X > rt - m_DropSize Then
                        m_DropTab = m_TabMetrics(m_SelectedRow).TabMetrics(m_TabMetrics(m_SelectedRow).TabMetrics.GetUpperBound(0)).PageIndex
                    End If
                End If
                If db <> m_DropBefore OrElse de <> m_DropTab Then
                    BoxOnResize()
                    Refresh()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Creates the floating box over the grabbed tab and copies that tab's image out of the tab
        ''' strip bitmap. The upper-right triangle is filled with the container color and a border
        ''' is drawn, so the snapshot stands alone.
        ''' </summary>
        Private Sub StartMoving()
            Dim gr As Graphics
            m_Mover = New BW2PictureBox
            m_Mover.Location = New Point(m_TabMetrics(m_SelectedRow).TabMetrics(m_SelectedTab).Pos, m_TabMetrics(m_SelectedRow).posY + 1)
            m_Mover.Size = New Size(m_TabMetrics(m_SelectedRow).TabMetrics(m_SelectedTab).Size, m_CaptionHeight - 3)
            Box.Controls.Add(m_Mover)
            m_MoverPic = m_Draw.GetBitmap().Clone(New Rectangle(m_Mover.Location.X, m_Mover.Location.Y - m_UpperOffset, m_Mover.Size.Width, m_Mover.Size.Height), System.Drawing.Imaging.PixelFormat.Undefined)
            gr = Graphics.FromImage(m_MoverPic)
            Dim gp As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath(New Point() _
                { _
                    New Point(m_Mover.Width - m_Mover.Height + m_OverLap, 0), _
                    New Point(m_Mover.Width, 0), _
                    New Point(m_Mover.Width, m_Mover.Height) _
                }, _
                New Byte() {CType(0, Byte), CType(1, Byte), CType(1, Byte)})
            Dim sb As Brush = New SolidBrush(App.CurrentStyle.Colors.GetColor("Container"))
            gr.FillPath(sb, gp)
            gr.DrawRectangle(m_BorderPen, m_Mover.ClientRectangle)
            sb.Dispose()
            gp.Dispose()
            gr.Dispose()
        End Sub
        Private Sub m_Mover_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles m_Mover.Paint
            Try
                e.Graphics.DrawImage(m_MoverPic, New Point(0, 0))
            Catch
            End Try

        End Sub
        ''' <summary>
        ''' Removes the floating tab. Dropping a tab onto itself does nothing. Otherwise the
        ''' per-page arrays are rebuilt with the dragged page moved before or after the target, the
        ''' moved page becomes active at its new index, and control page indexes are renumbered.
        ''' Dragging A after C in A, B, C, D gives B, C, A, D with page 2 active.
        ''' </summary>
        Private Sub EndTabMoving()
            Box.Controls.Remove(m_Mover)
            m_Mover.Dispose()
            m_Mover = Nothing
            m_MoverPic.Dispose()
            m_MoverPic = Nothing
            Dim iDrag As Integer = m_TabMetrics(m_SelectedRow).TabMetrics(m_SelectedTab).PageIndex
            If m_DropTab = iDrag Then m_DropTab = -1
            If m_DropTab > -1 Then
                Dim p As Page()
                Dim c As Container()
                Dim h As HotKey()
                ReDim p(m_Pages.GetUpperBound(0) + 1)
                ReDim c(m_Pages.GetUpperBound(0) + 1)
                ReDim h(m_Pages.GetUpperBound(0) + 1)
                Dim i As Integer
                Dim j As Integer
                Dim cnt As Integer = 0
                For i = 0 To m_PageCount - 1
                    If i <> iDrag Then
                        If i = m_DropTab Then
                            If m_DropBefore Then
                                p(cnt) = m_Pages(iDrag)
                                c(cnt) = m_FirstChildren(iDrag)
                                h(cnt) = m_PageHotKeys(iDrag)
                                m_ActivePage = cnt
                                cnt = cnt + 1
                                p(cnt) = m_Pages(i)
                                c(cnt) = m_FirstChildren(i)
                                h(cnt) = m_PageHotKeys(i)
                            Else
                                p(cnt) = m_Pages(i)
                                c(cnt) = m_FirstChildren(i)
                                h(cnt) = m_PageHotKeys(i)
                                cnt = cnt + 1
                                p(cnt) = m_Pages(iDrag)
                                c(cnt) = m_FirstChildren(iDrag)
                                h(cnt) = m_PageHotKeys(iDrag)
                                m_ActivePage = cnt
                            End If
                            cnt = cnt + 1
                        Else
                            p(cnt) = m_Pages(i)
                            c(cnt) = m_FirstChildren(i)
                            h(cnt) = m_PageHotKeys(i)
                            cnt = cnt + 1
                        End If
                    End If
                Next
                m_Pages = p
                m_FirstChildren = c
                m_PageHotKeys = h
                For i = 0 To m_PageCount - 1
                    If m_Pages.GetValue(i) IsNot Nothing Then

                        For j = 0 To CType(m_Pages.GetValue(i), Page).ControlCount - 1
                            CType(m_Pages.GetValue(i), Page).Control(j).PageIndex = i
                        Next
                    End If
                Next
            End If
            m_SelectedTab = -1
            m_SelectedRow = -1
            m_DropTab = -1
            BoxOnResize()
            Refresh()
        End Sub
        ''' <summary>
        ''' Leaving the box ends the drag exactly like releasing the mouse.
        ''' </summary>
        Protected Overrides Sub BoxOnMouseLeave()
            If m_TabMoving Then EndTabMoving() : m_TabMoving = False
        End Sub
        Protected Overrides Sub BoxOnMouseUp(ByVal x As Integer, ByVal y As Integer)
            If m_TabMoving Then EndTabMoving() : m_TabMoving = False
        End Sub
        ''' <summary>
        ''' Unknown keys are ignored; lookup is case-insensitive.
        ''' </summary>
        Public Sub SetActivePage(ByVal key As String)
            If Not m_PageKeys.ContainsKey(key.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then Return
            SetActivePage(CInt(m_PageKeys(key.ToLower(System.Globalization.CultureInfo.InvariantCulture))))
        End Sub
        ''' <summary>
        ''' Out-of-range indexes are ignored; choosing the current page again still runs the whole
        ''' sequence. Order: raise PageDeactivate, hide child boxes, let old controls leave, raise
        ''' PageBeforeActivate, switch Page, recompute the height, size controls on first use, apply
        ''' protection and enter, show the new page's children, rearrange and redraw, process
        ''' visibility, and raise PageActivate.
        ''' </summary>
        Friend Sub SetActivePage(ByVal NewActivePage As Integer)
            Dim i As Integer
            If (NewActivePage < 0) OrElse (NewActivePage > (Me.m_PageCount - 1)) Then
                Return
            End If
            If (Me.m_ActivePage >= 0) Then
                Dim evt As ControlEventArg = New ControlEventArg("PageDeactivate", Nothing)
                evt.Argument("Page") = Me.m_Pages(Me.m_ActivePage)
                MyBase.RaiseControlEvent(MyBase.Host, evt)
            End If
            Me.m_ChangingPage = True
            Me.SetChildBoxVisible(False)
            Dim m_ReallyOldActive As Integer = m_ActivePage
            m_ActivePage = NewActivePage
            If m_ReallyOldActive >= 0 Then
                Dim lastLeave As Integer = (Me.m_Pages(m_ReallyOldActive).ControlCount - 1)
                For i = 0 To lastLeave
                    Me.m_Pages(m_ReallyOldActive).Control(i).ContainerLeavePage()
                Next
            End If
            If (Me.m_ActivePage >= 0) Then
                Dim e As ControlEventArg = New ControlEventArg("PageBeforeActivate", Nothing)
                e.Argument("Page") = Me.m_Pages(Me.m_ActivePage)
                MyBase.RaiseControlEvent(MyBase.Host, e)
            End If
            'set the new AP
            'AP is set before the InnerVisible is set in Page.Add!
            'AP is set first for events triggered upon showing controls.
            Me.Page = Me.m_Pages(Me.m_ActivePage)

            If Me.m_Expanded Then Me.SetHeight()

            ' Remembered before the controls are sized so that a page shown for the first time
            ' also gets a full Redraw at the end.
            Dim arranged As Boolean = m_Arranged(m_ActivePage)
            Dim lastEnter As Integer = (Me.m_Pages(Me.m_ActivePage).ControlCount - 1)
            For i = 0 To lastEnter
                'activate protection and enter procedures of all controls
                'arrange control on pages new to this container
                If Not m_Arranged(m_ActivePage) Then
                    m_Pages(m_ActivePage).Control(i).ContainerResize()
                End If

                Me.m_Pages(Me.m_ActivePage).Control(i).m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
                Me.m_Pages(Me.m_ActivePage).Control(i).ContainerEnterPage()
            Next

            m_Arranged(m_ActivePage) = True
            ' The child chain shown below this container changes with the page, so the following
            ' containers are rearranged afterwards.
            m_FirstChild = m_FirstChildren(m_ActivePage)
            If Me.m_Expanded Then
                Me.SetChildBoxVisible(True)
            End If
            Me.Chainarrange()
            Me.m_ChangingPage = False
            Me.BoxOnResize()
            Refresh()
            Dim lastShow As Integer = (Me.m_Pages(Me.m_ActivePage).ControlCount - 1)
            For i = 0 To lastShow
                Me.m_Pages(Me.m_ActivePage).Control(i).ProcessVisibility()
            Next
            If (Me.m_ActivePage >= 0) Then
                Dim evt3 As ControlEventArg = New ControlEventArg("PageActivate", Nothing)
                evt3.Argument("Page") = Me.m_Pages(Me.m_ActivePage)
                MyBase.RaiseControlEvent(MyBase.Host, evt3)
            End If
            If (MyBase.Editmode AndAlso (FormHost.SelectedControl Is Me)) Then
                FormHost.RefreshEditProperties()
            End If
            If Not arranged Then
                Redraw()
            End If
        End Sub
        ''' <summary>
        ''' Only controls placed directly on this container, not inside another control, change its
        ''' height.
        ''' </summary>
        Protected Overrides Sub OnControlMove(ByVal sender As Control, ByRef Position As Point, ByRef Size As Size)
            If m_Expanded AndAlso sender.Container Is Me AndAlso sender.Parent Is Nothing Then SetHeight()
        End Sub
        Protected Overrides Sub OnControlResize(ByVal sender As Control, ByRef Position As Point, ByRef Size As Size)
            If m_Expanded AndAlso sender.Container Is Me AndAlso sender.Parent Is Nothing Then SetHeight()
        End Sub
        ''' <summary>
        ''' Returns this container if it has a pattern, otherwise the nearest ancestor with one, or
        ''' Nothing.
        ''' </summary>
        Private Function GetPatternContainer() As Container
            Dim c As Container = Nothing

            If Pattern Is Nothing Then
                If Parent IsNot Nothing Then
                    c = Parent
                    Do While c IsNot Nothing AndAlso c.Pattern Is Nothing
                        c = c.Parent
                    Loop
                End If
            Else
                c = Me
            End If
            Return c
        End Function
        ''' <summary>
        ''' Refreshes all descendants recursively, but only while this container is visible.
        ''' </summary>
        Friend Sub RefreshChildren()
            If m_FirstChild IsNot Nothing AndAlso Me.Visible Then
                Dim c As Container = m_FirstChild
                Do While c IsNot Nothing
                    c.Refresh()
                    c.RefreshChildren()
                    c = c.NextContainer
                Loop
            End If
        End Sub
        Public Sub RepaintAll()
            Dim i As Integer
            If (m_FirstChild IsNot Nothing) Then
                With MyBase.Page.Controls
                    For i = 0 To .Count - 1
                        .Item(i).Refresh()
                    Next
                End With
                If Visible Then
                    Dim c As Container
                    c = m_FirstChild
                    Do While c IsNot Nothing
                        c.RepaintAll()
                        c.Refresh()
                        c = c.NextContainer
                    Loop
                End If
            End If

        End Sub
        ''' <summary>
        ''' Detaches the pattern from the container that owns it, which may be an ancestor, and
        ''' repaints it and this container's children.
        ''' </summary>
        Protected Overrides Sub OnDetachPattern()
            Dim c As Container = GetPatternContainer()
            If c IsNot Nothing AndAlso c.Pattern IsNot Nothing Then
                c.m_Pattern = Nothing
                c.Refresh()
                RefreshChildren()
            End If
        End Sub
        ''' <summary>
        ''' For a single-container pattern, only this container's stream is saved into the owning
        ''' pattern. For a hierarchical one, the whole owning container is written. m_PatternSaving
        ''' makes OnGetLayoutStream write inline content instead of a pattern reference.
        ''' </summary>
        Protected Overrides Sub OnSavePattern()
            Dim c As Container = GetPatternContainer()

            If c.Pattern.m_Type = PatternInfo.PatternType.SingleContainer Then
                Dim ms As New System.IO.MemoryStream
                Dim br As System.IO.BinaryWriter
                br = New System.IO.BinaryWriter(ms)
                m_PatternSaving = True
                GetLayoutStream(br)
                c.SavePattern(ms.ToArray)
                br.Close()
                ms.Close()
                m_PatternSaving = False
            Else
                If c IsNot Nothing AndAlso c.Pattern IsNot Nothing Then
                    SaveThisPattern(c)
                End If
            End If
        End Sub
        Private Sub SaveThisPattern(ByVal c As Container)
            Dim ms As New System.IO.MemoryStream
            Dim br As System.IO.BinaryWriter
            br = New System.IO.BinaryWriter(ms)
            m_PatternSaving = True
            c.GetLayoutStream(br)
            c.SavePattern(ms.ToArray)
            br.Close()
            ms.Close()
            m_PatternSaving = False
        End Sub
        ''' <summary>
        ''' Host.Rename returns the name actually assigned, which is stored instead of the requested
        ''' one.
        ''' </summary>
        Public Property Name() As String
            <DebuggerStepThrough()> Get
                Return m_Name
            End Get
            Set(ByVal Value As String)
                If m_Name <> Value AndAlso Host IsNot Nothing Then
                    m_Name = Host.Rename(m_Name, Value)
                End If
            End Set
        End Property
        Public ReadOnly Property UpperOffset() As Integer
            Get
                Return m_UpperOffset
            End Get
        End Property
        Public Function GetNextContainer() As Container

            Return m_Next

        End Function
        Friend Property NextContainer() As Container
            Get
                Return m_Next
            End Get
            Set(ByVal Value As Container)
                m_Next = Value
            End Set
        End Property
        Friend ReadOnly Property ActivePage() As Integer
            Get
                Return m_ActivePage
            End Get
        End Property

        ''' <summary>
        ''' Copies expansion and active page before the base class copies the rest.
        ''' </summary>
        Protected Overrides Sub OnCopyFrom(ByVal c As ControlContainer)
            If TypeOf c Is Container Then
                Expanded = DirectCast(c, Container).Expanded
                SetActivePage(DirectCast(c, Container).ActivePage)
            End If
            MyBase.OnCopyFrom(c)
        End Sub
        ''' <summary>
        ''' A hidden expander forces the container to stay expanded. Expanding shows the children,
        ''' sets the height, notifies the active page's controls, and scrolls so that the next
        ''' container's caption (or this box's bottom, if none follows) fits in the view. Collapsing
        ''' shrinks the box to caption height, hides the children and rearranges the followers.
        ''' </summary>
        Public Property Expanded() As Boolean
            Get
                Return m_Expanded
            End Get
            Set(ByVal Value As Boolean)
                Dim wasExpanded As Boolean
                Dim c As Container
                wasExpanded = m_Expanded
                If m_HideExpander Then Value = True
                m_Expanded = Value
                If wasExpanded <> m_Expanded Then
                    If m_Expanded Then
                        SetChildBoxVisible(True)
                        SetHeight()
                        Dim j As Integer
                        For j = 0 To m_Pages(m_ActivePage).ControlCount - 1
                            m_Pages(m_ActivePage).Control(j).ContainerExpand()
                        Next
                        Containers.RecomputeHeights()
                        c = GetNextPossible()
                        If c Is Nothing Then
                            If Box.Location.Y + Box.Size.Height + m_Containers.Box.Location.Y > Host.m_Outer.Size.Height Then
                                Host.m_ScrollV.Value += Box.Location.Y + Box.Size.Height + m_Containers.Box.Location.Y - Host.m_Outer.Size.Height + m_Containers.LowerBorder
                            End If
                        Else
                            ' Scrolls by the overhang: a next container at y 700 with a 22 px
                            ' caption in a 600 px view adds 122 to the scroll value.
                            If c.Box.Location.Y + m_CaptionHeight + m_Containers.Box.Location.Y > Host.m_Outer.Size.Height Then
                                Host.m_ScrollV.Value += (c.Box.Location.Y + m_CaptionHeight + m_Containers.Box.Location.Y) - Host.m_Outer.Size.Height
                            End If
                        End If
                    Else
                        Dim i2 As Integer = If(Parent IsNot Nothing, Skin.ControlSkin.GetContainerMeasurement().Padding.Bottom, 0)
                        Box.Size = New Size(Box.Size.Width, m_CaptionHeight + m_UpperOffset + i2)
                        SetChildBoxVisible(False)
                        Chainarrange()
                        Dim j As Integer
                        For j = 0 To m_Pages(m_ActivePage).ControlCount - 1
                            m_Pages(m_ActivePage).Control(j).ContainerCollapse()
                        Next
                    End If
                    Host.CalcScrollVertical()
                End If

            End Set
        End Property
        ''' <summary>
        ''' Box visibility changes are passed on to the active page's controls only; errors are
        ''' swallowed.
        ''' </summary>
        Protected Sub BoxOnVisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim i As Integer
            Try
                If Box Is Nothing Then Return
                If Box.Visible Then
                    For i = 0 To Page.ControlCount - 1
                        Page.Control(i).ContainerShow()
                    Next
                Else
                    For i = 0 To Page.ControlCount - 1
                        Page.Control(i).ContainerHide()
                    Next
                End If
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Recurses through the child chain. Hiding reaches every child. Showing skips children
        ''' that are protected or have no page, except in edit mode, and children are shown only
        ''' while this container is expanded.
        ''' </summary>
        Friend Sub SetChildBoxVisible(ByVal Value As Boolean)
            If m_FirstChild IsNot Nothing Then
                Dim fc As Container = m_FirstChild
                Do While fc IsNot Nothing
                    If (Not (Value) OrElse Not (fc.m_Protector.IsProtected)) AndAlso (Not (Value) OrElse Not (fc.m_NoAP)) OrElse InEditmode Then
                        fc.Box.Visible = Value AndAlso Expanded
                        fc.SetChildBoxVisible(Value AndAlso Expanded)
                    End If
                    fc = fc.NextContainer
                Loop
            End If
        End Sub

        Friend ReadOnly Property Containers() As Containers
            Get
                Return m_Containers
            End Get
        End Property
        ''' <summary>
        ''' Keeps the active page's slot in m_FirstChildren equal to the value set, provided the
        ''' active index lies inside the array.
        ''' </summary>
        Friend Property FirstChild() As Container
            Get
                Return m_FirstChild
            End Get
            Set(ByVal Value As Container)
                m_FirstChild = Value
                If (m_FirstChildren IsNot Nothing) AndAlso (m_ActivePage < m_FirstChildren.Length) Then
                    m_FirstChildren(m_ActivePage) = Value
                End If
            End Set
        End Property
        Friend Property Parent() As Container
            Get
                Return m_Parent
            End Get
            Set(ByVal Value As Container)

                m_Parent = Value
            End Set
        End Property
        ''' <summary>
        ''' Nothing when there is no data provider, so callers check it before reading or writing
        ''' settings.
        ''' </summary>
        Private ReadOnly Property UserSettings As IUserSetting
            Get
                If Me Is Nothing Then Return Nothing
                Return ControlDataProvider?.UserSettings
            End Get
        End Property

        ''' <summary>
        ''' Makes this top-level container the first child of the container before it in the
        ''' top-level chain and takes it out of that chain; the earlier children follow it. For
        ''' top-level A (child X), B, C: B.ToChild gives A with children B, X and top chain A, C.
        ''' </summary>
        Friend Sub ToChild()
            Dim c As Container = m_Containers.FirstContainer()
            Dim tc As Container = Nothing
            Do While c.NextContainer IsNot Me
                c = c.NextContainer
            Loop
            If c.FirstChild IsNot Nothing Then
                tc = c.FirstChild
                c.FirstChild = Me
            End If
            c.NextContainer = NextContainer
            NextContainer = tc
            c.FirstChild = Me
            Parent = c
            c.BoxOnResize()
            c.Refresh()
            BoxOnResize()
            Refresh()
            c.Chainarrange()
        End Sub
        ''' <summary>
        ''' Removes this container from its parent's child chain and reinserts it right after its
        ''' outermost ancestor in the top-level chain. For A with children B, X: X.ToParent gives A
        ''' with child B and top chain A, X, C. Every touched container is repainted and the chain
        ''' is rearranged from that ancestor.
        ''' </summary>
        Friend Sub ToParent()
            Dim f As Container = Nothing
            If m_Parent Is Nothing Then Return
            If m_Parent.FirstChild Is Me Then
                m_Parent.FirstChild = NextContainer
            Else
                f = m_Parent.FirstChild
                Do While f.NextContainer IsNot Me
                    f = f.NextContainer
                Loop
                f.NextContainer = NextContainer
            End If
            Dim c As Container
            Dim rc As Container
            c = m_Parent
            rc = m_Parent
            Do While c.Parent IsNot Nothing
                c = c.Parent
            Loop
            NextContainer = c.NextContainer
            c.NextContainer = Me
            m_Parent = Nothing
            rc.BoxOnResize()
            rc.Refresh()
            c.BoxOnResize()
            c.Refresh()
            BoxOnResize()
            Refresh()
            If f IsNot Nothing Then f.Refresh()
            c.Chainarrange()
        End Sub
        ''' <summary>
        ''' Shows the container again once a dynamic pattern has loaded; NoDynamicPattern hides it
        ''' when none does.
        ''' </summary>
        Protected Overrides Sub OnLoadDynamicPattern()
            MyBase.OnLoadDynamicPattern()
            If Pattern IsNot Nothing Then InnerVisible = True
        End Sub
        ''' <summary>
        ''' Re-resolves page captions whose key matches the changed translation (ignoring case), and
        ''' performs a single caption update and relayout if any page or the collapsed caption uses
        ''' that key.
        ''' </summary>
        Protected Overrides Sub OnPortalTranslationChanged(ID As Long, Key As String)
            Dim i As Integer
            Dim b As Boolean = False
            For i = 0 To m_PageCount - 1
                If m_Pages(i) IsNot Nothing AndAlso m_Pages(i).CaptionKey <> "" AndAlso String.Equals(m_Pages(i).CaptionKey, Key, StringComparison.InvariantCultureIgnoreCase) Then m_Pages(i).SetCaption() : b = True
            Next
            If m_CollapsedCaptionKey <> "" AndAlso String.Equals(m_CollapsedCaptionKey, Key, StringComparison.InvariantCultureIgnoreCase) Then b = True
            If b Then SetCaption() : BoxOnResize() : Refresh()
        End Sub

    End Class
End Namespace
