' Hosts a dashboard panel that draws its own title bar (caption, icon and collapse button) and can
' shrink to just that bar. DrawUpperRegion renders the bar into the off-screen m_Draw buffer, and
' OnPaint copies it to the screen. Arrange works out the bar height and the button rectangle,
' which both drawing and mouse hit-testing use. Changing Expanded resizes the host, and
' DashHostMove then shifts the sibling controls below it by the height change, using positions
' recorded on the first container resize. Display options and the expanded height travel through
' the layout stream, while the expanded flag is kept per GUID in user settings.
Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Skin


Namespace Forms

  <System.ComponentModel.DesignerCategory("HostControls")> _
	Partial Public Class DashBoardHost : Inherits FormHost

    Private m_TitleBarHeight As Integer
    ''' <summary>
    ''' Height of the title bar, set by Arrange and OnSetLayoutStream; it is 0 when the title bar is
    ''' hidden, and it is also the host's height while collapsed.
    ''' </summary>
    Private m_DrawHeight As Integer
    ''' <summary>
    ''' Collapse button area in host-local coordinates; mouse handlers test the raw x/y against it.
    ''' </summary>
    Private m_CollapseButtonRect As Rectangle
    Private m_CaptionKey As String
    Private m_CurrentCaption As String
    Private m_ShowTitleBar As Boolean = True
    Private m_ShowIcon As Boolean = True
    Private m_ShowText As Boolean = True
    Private m_ShowCollapsedButton As Boolean = True
    ''' <summary>
    ''' Height applied when expanding or entering edit mode; it is read from and written to the
    ''' layout stream.
    ''' </summary>
    Private m_CollapsedHostHeight As Integer = 300
    ''' <summary>
    ''' Off-screen buffer holding the rendered title bar; it is rebuilt by DrawUpperRegion and
    ''' blitted in OnPaint.
    ''' </summary>
    Private m_Draw As Drawing
    Private m_Hover As Boolean
    ''' <summary>
    ''' The button is drawn pressed only while the mouse is also hovering it.
    ''' </summary>
    Private m_Pressed As Boolean
    Private m_Expanded As Boolean = True
    Private m_AutoMove As Boolean = True
    ''' <summary>
    ''' True between entering and leaving edit mode; it keeps OnResize from forcing the collapsed
    ''' height during that time.
    ''' </summary>
    Private m_EnterEditMode As Boolean = False

    ''' <summary>
    ''' Maps each control name to its Point position, captured once by OnContainerResize;
    ''' DashHostMove compares these values rather than current positions, so repeated moves don't
    ''' change which controls count as below.
    ''' </summary>
    Private m_origPositions As New Hashtable

    Public Sub New(ByVal Container As ControlContainer, ByRef BusinessItem As BusinessItem)
      MyBase.New(Container, BusinessItem)
      EditItemGUID = "e8626de6-2f87-4fa6-b081-f9673e32184c"
      ' The buffer is created with the container's background colour, so the parts of the title
      ' bar the skin leaves unpainted match the surroundings.
      m_Draw = New Drawing(Me.Container.Backcolor)
      m_Draw.BackColor = Me.Container.Backcolor
    End Sub

    Protected Overrides Sub OnEnterEditmode()
      MyBase.OnEnterEditmode()
      ' Edit mode always shows the host at its full height, so a collapsed host grows here and the
      ' controls below are pushed down by the difference.
      Dim oldheight As Integer = Size.Height
      Me.Size = New System.Drawing.Size(Me.Size.Width, m_CollapsedHostHeight)
      DashHostMove(Me.Size.Height - oldheight)
      m_EnterEditMode = True
    End Sub

    Protected Overrides Sub OnLeaveEditmode()
      MyBase.OnLeaveEditmode()
      Dim oldheight As Integer = Size.Height
      ' An expanded host keeps its edited height; only a collapsed one shrinks back to the title
      ' bar, and DashHostMove then gets a negative or zero offset.
      If Expanded = False Then
        Me.Size = New System.Drawing.Size(Me.Size.Width, m_DrawHeight)
      End If
      DashHostMove(Me.Size.Height - oldheight)
      m_EnterEditMode = False
    End Sub

    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
      MyBase.OnFillEditProperties(EditItem)
      ' These property names must match the cases in OnEditPropertyChanged, so the editor's values
      ' round-trip.
      EditItem.Properties("CaptionKey").Value = CaptionKey
      EditItem.Properties("ShowTitleBar").Value = ShowTitleBar
      EditItem.Properties("ShowIcon").Value = ShowIcon
      EditItem.Properties("ShowText").Value = ShowText
      EditItem.Properties("ShowCollapsedButton").Value = ShowCollapsedButton
    End Sub

    Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
      MyBase.OnEditPropertyChanged(EditItem, Name, NewValue)
      Select Case Name
        Case "CaptionKey"
          ' NewValue arrives as Object and is converted implicitly to the property's type; going
          ' through the properties, not the fields, triggers their redraw and arrange logic.
          CaptionKey = NewValue
        Case "ShowTitleBar"
          ShowTitleBar = NewValue
        Case "ShowIcon"
          ShowIcon = NewValue
        Case "ShowText"
          ShowText = NewValue
        Case "ShowCollapsedButton"
          ShowCollapsedButton = NewValue
      End Select
    End Sub

    Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
      MyBase.OnGetLayoutStream(Writer)
      ' Stream format version 2 is an Int32 version, four Booleans, an Int32 height and a
      ' length-prefixed caption-key string; OnSetLayoutStream reads the same fields in the same
      ' order.
      Writer.Write(2)
      Writer.Write(m_ShowTitleBar)
      Writer.Write(m_ShowIcon)
      Writer.Write(m_ShowText)
      Writer.Write(m_ShowCollapsedButton)
      ' In edit mode the current height becomes the stored expanded height, so resizing in the
      ' designer is what gets persisted.
      If Container.Editmode Then
        Writer.Write(Me.Size.Height)
      Else
        Writer.Write(m_CollapsedHostHeight)
      End If
      If CaptionKey = "" Then
        Writer.Write("")
      Else
        Writer.Write(m_CaptionKey)
      End If
    End Sub

    Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
      MyBase.OnSetLayoutStream(Reader)
      ' Twelve bytes is the shortest stream that holds the version, four Booleans and the height
      ' (4+4+4); anything shorter keeps the defaults.
      If Reader.BaseStream.Length < 12 Then Exit Sub
      Dim Version As Integer = Reader.ReadInt32()
      If Version >= 1 Then
        m_ShowTitleBar = Reader.ReadBoolean()
        m_ShowIcon = Reader.ReadBoolean()
        m_ShowText = Reader.ReadBoolean()
        m_ShowCollapsedButton = Reader.ReadBoolean()
        m_CollapsedHostHeight = Reader.ReadInt32()
        Dim th As Integer = 0
        If m_ShowTitleBar Then
          ' The title bar height is recomputed here because Arrange may not have run yet when a
          ' layout is loaded.
          th = Skin.ControlSkin.GetDashBoardTitleBarHeight
        End If
        m_DrawHeight = th

        ' The saved expanded state wins over the default; for example, a host saved collapsed with
        ' a 24-pixel bar is resized to height 24 right away.
        If Me.GetParentUserSettings.KeyExists("DashHost_Expanded_" & Me.GUID) Then
          m_Expanded = Me.GetParentUserSettings.GetBoolean("DashHost_Expanded_" & Me.GUID)
          If Not m_Expanded Then
            Me.Size = New System.Drawing.Size(Me.Size.Width, m_DrawHeight)
          End If
        Else
          m_Expanded = True
        End If
      End If
      If Version >= 2 Then
        ' Version 1 streams end before the caption key, so the key is left unchanged for them.
        CaptionKey = Reader.ReadString
      End If
    End Sub

    Protected Overrides Sub OnSaveSettings()
      MyBase.OnSaveSettings()
      ' Saved under a key that includes this host's GUID, so several dashboard hosts in one
      ' container keep separate states.
      Me.GetParentUserSettings.SetValue("DashHost_Expanded_" & Me.GUID, m_Expanded)
    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()
      If Me.GetParentUserSettings.KeyExists("DashHost_Expanded_" & Me.GUID) Then
        ' This goes through the Expanded setter, so a stored collapsed state resizes the host and
        ' moves the controls below it.
        Expanded = Me.GetParentUserSettings.GetBoolean("DashHost_Expanded_" & Me.GUID)
      Else
        Expanded = True
      End If
    End Sub

    Protected Overrides Sub OnBeforeProcessVisibility()
      MyBase.OnBeforeProcessVisibility()
      If Not m_Expanded Then
        ' A collapsed host moves the controls beneath it up by the gap between the expanded and
        ' collapsed heights; for example, 24 − 300 = −276.
        DashHostMove(m_DrawHeight - m_CollapsedHostHeight)
      End If
    End Sub

    Private Function GetParentUserSettings() As IUserSetting

      ' Only this one business object type can take its settings from a parent BrowseItem; every
      ' other case falls through to the item's own UserSettings.
      If Me.Container.BusinessItem.BusinessObject.GUID = "32524489-9748-40bd-a5f6-bf53585b8cc2" Then 'Document - Spreadsheet
        'if this dashbpardhost contained in browser registered as full GUI to browse objects of the correspondent company
        'then we use separate m_LayoutUserSetting for each company
        If (TypeOf Me.Container.BusinessItem.Parent Is OblaTec.BW2Browser.BusinessObjects.BrowseItem) Then
          'browser linked to the main browse item
          Return CType(Me.Container.BusinessItem.Parent, OblaTec.BW2Browser.BusinessObjects.BrowseItem).m_LayoutUserSetting
        End If
      End If

      'setting from parents documents itemgroup setting
      Return Me.Container.BusinessItem.UserSettings

    End Function

    Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
      MyBase.OnMouseMove(x, y)
      ' Redraw happens only when the hover state actually changes, which avoids repainting on
      ' every mouse move.
      Dim myHover As Boolean = m_CollapseButtonRect.Contains(x, y)
      If Not m_Hover = myHover Then
        m_Hover = myHover
        ReDraw()
      End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
      MyBase.OnMouseDown(x, y, Buttons)
      ' Pressed is recorded for any click, but it only shows when the click lands on the button,
      ' because DrawUpperRegion also requires hover.
      m_Pressed = m_CollapseButtonRect.Contains(x, y)
      ReDraw()
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
      MyBase.OnMouseUp(x, y)
      ' The toggle happens on release over the button, and only when the button is shown.
      If m_ShowCollapsedButton AndAlso m_CollapseButtonRect.Contains(x, y) Then
        Expanded = Not Expanded
      End If
      m_Pressed = False
      ReDraw()
    End Sub

    Protected Overrides Sub OnMouseLeave()
      MyBase.OnMouseLeave()
      If m_Hover Then
        m_Hover = False
        ' This is the same as ReDraw, done inline.
        DrawUpperRegion()
        Paint()
      End If
    End Sub

    Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
      ' Arrange must run first so that m_DrawHeight and the button rectangle match the new width
      ' before the bar is redrawn.
      Me.Arrange()
      DrawUpperRegion()

      ' The old height and bar height are captured before the collapsed resize, because the scroll
      ' bar below is sized from them.
      Dim oldHeight As Integer = Me.Size.Height
      Dim oldDrawHeight As Integer = Me.m_DrawHeight

      ' The height is forced back to the bar only outside edit mode, so a collapsed host can be
      ' shown full size while being designed.
      If (m_Expanded = False AndAlso Me.Container.Editmode = False AndAlso Me.m_EnterEditMode = False) Then
        Me.Size = New System.Drawing.Size(Me.Size.Width, m_DrawHeight)
      End If

      Dim BorderSizes As Padding = Me.Skin.ControlSkin.GetDashBoardBorder
      ' The inner content area starts below the title bar and inside the skin's border on every
      ' side.
      m_Outer.Location = New System.Drawing.Point(DrawingRectangle.X + BorderSizes.Left, DrawingRectangle.Y + Me.m_DrawHeight + BorderSizes.Top)
      m_Outer.Size = New System.Drawing.Size(Me.Size.Width - BorderSizes.Horizontal, Me.Size.Height - m_DrawHeight - BorderSizes.Vertical)

      ' CInt(True) is −1 in VB, so Math.Abs turns visibility into 1 or 0; for example, old height
      ' 300, bar 24 and a visible 20-pixel status bar give a scroll bar height of 256.
      m_ScrollV.Size = New System.Drawing.Size(16, (oldHeight - oldDrawHeight - Math.Abs(CInt(m_StatusBar.Visible)) * m_StatusBar.Size.Height))
      m_ScrollV.Position = New System.Drawing.Point(Me.Size.Width - m_ScrollV.Size.Width, oldDrawHeight)

      m_Outer_Resize(m_Outer, Nothing)
      m_Inner_Resize(m_Inner, Nothing)
    End Sub

    Protected Overrides Sub OnPaint(ByVal g As System.Drawing.Graphics)
      ' Painting is skipped entirely in this case, as the inline remark explains.
      If (BusinessItem IsNot Nothing) AndAlso (Not m_AutoMove) Then Exit Sub 'changes from ui designer are made directly on the doc

      If Not m_Draw Is Nothing Then
        ' The buffer holds only the title bar, so the rest of the rectangle, below m_DrawHeight,
        ' is filled by the skin background.
        m_Draw.Blit(g, Me.DrawingRectangle.Location)
        Dim l As Rectangle = Me.DrawingRectangle
        l.Y += m_DrawHeight
        l.Height -= m_DrawHeight
        Me.Skin.ControlSkin.DrawHostBackGround(g, l, Container.Editmode)

        If Me.Container.Editmode Then
          ' In edit mode the control's name is written just under the title bar, so hosts can be
          ' told apart in the designer.
          g.DrawString(Me.Name,
              Me.Skin.ControlSkin.Font,
              System.Drawing.Brushes.Black,
              Me.DrawingRectangle.X,
              Me.DrawingRectangle.Y + m_DrawHeight)
        End If

        ' The border is drawn only on an expanded host with a title bar, so a collapsed host shows
        ' just its bar.
        If Me.m_ShowTitleBar AndAlso Me.m_Expanded Then
          Me.Skin.ControlSkin.DrawDashBoardBorder(g, l)
        End If
      End If
    End Sub

    Public Property StaticItemGuid() As String
      Get
        Return Me.m_StaticItemGUID
      End Get
      Set(ByVal value As String)
        Me.m_StaticItemGUID = value
      End Set
    End Property

    Public Overrides Property CaptionKey() As String
      Get
        Return m_CaptionKey
      End Get
      Set(ByVal value As String)
        ' Setting the same key again is ignored; an empty key clears the current caption, and
        ' otherwise the caption is looked up through the business item when one exists.
        If Not m_CaptionKey = value Then
          m_CaptionKey = value
          If m_CaptionKey = "" Then
            m_CurrentCaption = ""
          ElseIf Not BusinessItem Is Nothing Then
            CurrentCaption = BusinessItem.GetCaptionByKey(m_CaptionKey)
          End If
          ReDraw()
        End If
      End Set
    End Property

    Public Overrides Property CurrentCaption() As String
      Get
        ' With a business item, the stored caption is used only through the key lookup; otherwise
        ' the business object's caption is returned, and m_CurrentCaption matters only when there
        ' is no business item.
        If (Not BusinessItem Is Nothing) AndAlso (m_CurrentCaption = "") AndAlso (m_CaptionKey <> "") Then
          Return BusinessItem.GetCaptionByKey(m_CaptionKey)
        ElseIf Not BusinessItem Is Nothing Then
          Return BusinessItem.BusinessObject.CurrentCaption
        Else
          Return m_CurrentCaption
        End If
      End Get
      Set(ByVal Value As String)
        If Not m_CurrentCaption = Value Then
          m_CurrentCaption = Value
          ReDraw()
        End If
      End Set
    End Property

    Public ReadOnly Property PictureKey() As String
      Get
        If Not BusinessItem Is Nothing Then
          Return BusinessItem.PictureKey
        Else
          Return ""
        End If
      End Get
    End Property

    Public Property Expanded() As Boolean
      Get
        Return m_Expanded
      End Get
      Set(ByVal Value As Boolean)
        ' Assigning the current value returns early, so no events fire and nothing moves.
        If m_Expanded = Value Then Exit Property
        m_Expanded = Value
        Dim oldheight As Integer = Me.Size.Height

        If m_Expanded Then
          ' The expand or collapse event is raised before the resize and the sibling move, so
          ' listeners see the new flag but the old size.
          Dim eventarg As New ControlEventArg("DashHostExpanded", Nothing)
          Container.RaiseControlEvent(Me, eventarg)
          Me.Size = New System.Drawing.Size(Me.Size.Width, m_CollapsedHostHeight)
          Paint()

        Else

          Dim eventarg As New ControlEventArg("DashHostCollapsed", Nothing)
          Container.RaiseControlEvent(Me, eventarg)
          Me.Size = New System.Drawing.Size(Me.Size.Width, m_DrawHeight)
        End If

        ' The offset is the signed height change; for example, expanding from 24 to 300 moves the
        ' controls below down by 276.
        DashHostMove(Me.Size.Height - oldheight)

      End Set
    End Property

    Public Property ShowTitleBar() As Boolean
      Get
        Return m_ShowTitleBar
      End Get
      Set(ByVal Value As Boolean)
        If m_ShowTitleBar = Value Then Exit Property
        m_ShowTitleBar = Value
        ' Toggling the title bar changes m_DrawHeight, so Arrange must run before the redraw.
        Me.Arrange()
        ReDraw()
      End Set
    End Property

    Public Property ShowIcon() As Boolean
      Get
        Return m_ShowIcon
      End Get
      Set(ByVal Value As Boolean)
        If m_ShowIcon = Value Then Exit Property
        m_ShowIcon = Value
        ReDraw()
      End Set
    End Property

    Public Property ShowText() As Boolean
      Get
        Return m_ShowText
      End Get
      Set(ByVal Value As Boolean)
        If m_ShowText = Value Then Exit Property
        m_ShowText = Value
        ReDraw()
      End Set
    End Property

    Public Property ShowCollapsedButton() As Boolean
      Get
        Return m_ShowCollapsedButton
      End Get
      Set(ByVal Value As Boolean)
        If m_ShowCollapsedButton = Value Then Exit Property
        m_ShowCollapsedButton = Value
        ReDraw()
      End Set
    End Property

    Private Sub Arrange()
      Dim h As Integer
      ' h stays 0 when the title bar is hidden, which gives the bar zero height.
      If m_ShowTitleBar Then
        h = Skin.ControlSkin.GetDashBoardTitleBarHeight
      End If
      m_DrawHeight = h
      If m_ShowCollapsedButton Then
        ' The skin places the button within a rectangle as wide as the host and as tall as the
        ' bar, at the skin's button size.
        m_CollapseButtonRect = New Rectangle(Me.Skin.ControlSkin.CalculateDashBoardButtonPosition(
		New Rectangle(New Point, New Size(Me.Size.Width, m_DrawHeight))), Me.Skin.ControlSkin.GetDashBoardButtonSize)
      End If
    End Sub

    Private Sub DrawUpperRegion()
      If m_Draw Is Nothing Then Exit Sub
      ' The container's Graphics only serves as a reference for the off-screen session; it is
      ' disposed in Finally even if the skin throws.
      Dim g As Graphics = Me.Container.CreateGraphics
      If g Is Nothing Then Exit Sub
      Try

        m_Draw.StartSession(g, New Point, New Size(Me.Size.Width, m_DrawHeight))

        Dim t As String = ""
        Dim p As String = ""

        If Me.m_ShowText Then t = Me.GetCurrentCaption()
        If Me.m_ShowIcon Then p = Me.PictureKey

        Dim s As Skin.ControlState
        ' The state flags are OR-combined from None, so hover and pressed can be set together.
        If Me.m_Hover Then s = s Or ControlState.Hover
        If Me.m_Pressed And Me.m_Hover Then s = s Or ControlState.Pressed

        Dim a As DashBoardButtonKey = DashBoardButtonKey.Expanded
        ' In edit mode the button always shows its expanded glyph, since the host is displayed at
        ' full height there.
        If Not Expanded AndAlso Not Me.Container.Editmode Then
          a = DashBoardButtonKey.Collapsed
        End If

        If Me.m_ShowTitleBar Then
          Me.Skin.ControlSkin.DrawDashBoardTitleBar(m_Draw, New Rectangle(New Point, New Size(Me.Size.Width, m_DrawHeight)), t, p, Me.m_ShowCollapsedButton)
        End If

        If Me.m_ShowCollapsedButton Then
          Me.Skin.ControlSkin.DrawDashBoardButton(m_Draw, m_CollapseButtonRect, a, s)
        End If

        m_Draw.EndSession()
      Finally
        g.Dispose()
      End Try
    End Sub

    Private Sub ReDraw()
      DrawUpperRegion()
      Paint()
    End Sub


    ''' <summary>
    ''' Move all controls under to hosts regions after this dashhost
    ''' if they will not overlay
    ''' </summary>
    Private Sub DashHostMove(ByVal offsetY As Integer)
      ' Zero offsets and disabled auto-move do nothing, which also skips the final ArrangeHost.
      If offsetY = 0 OrElse Not m_AutoMove Then Exit Sub

      Dim leftEdge, rightEdge As Integer

      leftEdge = Me.Position.X
      rightEdge = Me.Position.X + Me.Size.Width

      ' A missing name gives Nothing, which CType turns into Point (0,0), so an unrecorded host
      ' counts as sitting at the top.
      Dim p0 As Point = CType(Me.m_origPositions(Me.Name), Point)

      For i = 0 To Me.Container.ControlCount - 1 Step 1
        Dim pc As Control = Me.Container.Control(i)
        If pc IsNot Nothing Then
          Dim p1 As Point = CType(Me.m_origPositions(pc.Name), Point)
          ' A control counts as below only by its originally recorded Y, and it must also fit
          ' horizontally within this host's left and right edges.
          If p1.Y > p0.Y Then
            'first condition - by horizontal positions
            If pc.Position.X >= leftEdge AndAlso pc.Position.X + pc.Size.Width <= rightEdge Then
              pc.Position = New Point(pc.Position.X, pc.Position.Y + offsetY)
            End If
          End If
        End If
      Next

      ' The container host re-lays out once, after all the moves.
      Me.Container.Host.ArrangeHost()
    End Sub

    Protected Overrides Sub OnContainerResize()
      MyBase.OnContainerResize()
      ' Positions are captured only on the first container resize, while the table is empty, so
      ' later moves never overwrite the reference layout.
      If Me.m_origPositions.Count = 0 Then
        For i = 0 To Me.Container.ControlCount - 1 Step 1
          Dim pc As Control = Me.Container.Control(i)
          Me.m_origPositions(pc.Name) = pc.Position
        Next
      End If
    End Sub

    Private Function GetCurrentCaption() As String
      Dim cap As String = ""
      ' The caption key itself is shown as the text when there is no business item or no caption.
      If (Me.BusinessItem Is Nothing) OrElse (Me.CurrentCaption = "") Then
        cap = Me.CaptionKey
      Else
        cap = Me.CurrentCaption
      End If
      Return cap
    End Function

    Protected Overrides Sub OnDispose()
      ' The buffer is released before the base disposal and then set to Nothing, so
      ' DrawUpperRegion and OnPaint skip drawing afterwards.
      m_Draw.Dispose()
      m_Draw = Nothing
      MyBase.OnDispose()
    End Sub

  End Class

End Namespace
