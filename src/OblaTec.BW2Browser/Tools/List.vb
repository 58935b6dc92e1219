' Implements a scrollable list control that draws a column of rows from a ListItems collection and
' lets the user select, check, add, remove and reorder them with the mouse, the keyboard or an
' optional toolbar. It works either standalone or inside a DropDownContainer. In the drop-down
' case there is no toolbar, the height shrinks to fit the content, and selection is committed only
' by a click or Return. Each OnRefresh rebuilds m_ItemPositions, a table that maps screen
' rectangles to item indexes. Mouse hit-testing, hover tracking and keyboard scrolling all read
' that table, so they reflect the last drawn frame. The vertical scrollbar's Value is the index of
' the first drawn item, and its visibility and range are recalculated whenever the item count or
' the size changes.
Namespace Tools
<System.ComponentModel.DesignerCategory("StandardControls")> Public Class List
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements IPopUpControl
    Implements OblaTec.BW2Browser.Forms.IScrollable

#Region "Variables"

    ''' <summary>
    ''' Created only when the container is not a DropDownContainer, so every use checks it for
    ''' Nothing first.
    ''' </summary>
    Private WithEvents m_TB As Controls.ToolBar
    '---------------------------------------------
    Private WithEvents m_ScrollV As Controls.ScrollBar
    '---------------------------------------------
    Private WithEvents m_Items As ListItems
    ''' <summary>
    ''' Kept alongside the base class's container so that Clone can build a sibling on the same
    ''' container.
    ''' </summary>
    Private m_Container As Forms.ControlContainer = Nothing
    ''' <summary>
    ''' Index into m_Items of the row under the mouse pointer, or -1 when the pointer is over no
    ''' row; only enabled rows get the hover state.
    ''' </summary>
    Private m_MouseOverIndex As Int32 = -1
    ''' <summary>
    ''' Last pointer position over a row; CalcMouseOverIndex reuses it after scrolling moves rows
    ''' under a pointer that has not moved.
    ''' </summary>
    Private m_MouseOverPos As Drawing.Point
    '---------------------------------------------
    Private m_SelectedIndex As Int32 = -1
    '---------------------------------------------
    Private Structure ItemPos
        ''' <summary>
        ''' Index into m_Items, not into the visible rows.
        ''' </summary>
        Dim ItemIndex As Int32
        ''' <summary>
        ''' Screen area of the row; separators get a short rectangle offset two pixels down.
        ''' </summary>
        Dim Rect As Drawing.Rectangle
    End Structure
    ''' <summary>
    ''' Hit-test table for the rows drawn by the last OnRefresh; entry 0 is the first visible row,
    ''' and the array is trimmed to exactly the rows drawn.
    ''' </summary>
    Private m_ItemPositions() As ItemPos = {}
    '---------------------------------------------
    Private m_PicTrueKey As String
    '---------------------------------------------
    Private m_PicFalseKey As String
    '---------------------------------------------
    Public Enum ListBorderStyle
        ''' <summary>
        ''' No frame is drawn.
        ''' </summary>
        BorderNone = 0
        ''' <summary>
        ''' Default; OnRefresh draws it only outside a DropDownContainer.
        ''' </summary>
        Border3D = 1
    End Enum
    Private m_BorderStyle As ListBorderStyle = ListBorderStyle.Border3D
    '---------------------------------------------
    Friend Enum DrawingStyle
        ''' <summary>
        ''' Centred picture per row with no caption; the Style setter gives it a 16 pixel row
        ''' height.
        ''' </summary>
        ImageList = 1
        ''' <summary>
        ''' Caption with optional picture and comment text; the Style setter gives it an 18 pixel
        ''' row height.
        ''' </summary>
        IconAndTextList = 2
    End Enum
    Private m_DrawingStyle As DrawingStyle = List.DrawingStyle.IconAndTextList
    '---------------------------------------------
    Private m_ShowAddRemove As Boolean = True
    '---------------------------------------------
    Private m_ShowUpDown As Boolean = True
    '---------------------------------------------
    Private m_RowHeight As Int32 = 18
    '---------------------------------------------
    Private m_ColWidth As Int32
    '---------------------------------------------
    Private m_RowsPerCol As Int32
    '---------------------------------------------
    Private m_LeftBorder As Int32 = 1
    ''' <summary>
    ''' Border widths in pixels that inset the rows from the control edge; the upper and lower
    ''' values also count in the height and scroll calculations.
    ''' </summary>
    Private m_UpperBorder As Int32 = 3
    Private m_RightBorder As Int32 = 1
    Private m_LowerBorder As Int32 = 1
    ''' <summary>
    ''' Left padding used only by CalcColWidth.
    ''' </summary>
    Private m_DistHorizontal As Int32 = 4
    ''' <summary>
    ''' Height of a separator row; the row advance is this plus 2, so each separator takes 4 pixels
    ''' by default.
    ''' </summary>
    Private m_SeparatorSize As Int32 = 2
    '_______________________________________________
    Private m_SuppressPicture As Boolean = False
#End Region

#Region "Init/Dispose"
    ''' <summary>
    ''' Exposes the toolbar, which is Nothing when the list sits in a DropDownContainer.
    ''' </summary>
    Public ReadOnly Property ToolBar() As Controls.ToolBar
        Get
            Return m_TB
        End Get
    End Property
    '_______________________________________________
    Private Event PopUpClick As IPopUpControl.OnPopUpClickEventHandler Implements IPopUpControl.OnPopUpClick
    '_______________________________________________
    Public Event RowDoubleClick(Key As Object)
    ''' <summary>
    ''' Raised with the key of the row under the pointer, after the normal selection handling for
    ''' that click.
    ''' </summary>
    Public Event RowRightClick(Key As Object)
    '_______________________________________________
    Public Event BeforeRemoveItem(Item As ListItem, ByRef cancel As Boolean)
    ''' <summary>
    ''' Raised after the collection has removed the item and the new selection has been drawn.
    ''' </summary>
    Public Event AfterRemoveItem(Item As ListItem)
    '_______________________________________________
    Public Event OnAddItem(ByRef Item As ListItem)
    '_______________________________________________
    Public Event OnMovedUp(Item As ListItem)
    '_______________________________________________
    Public Event OnMovedDown(Item As ListItem)
    '_______________________________________________

    Sub New(Container As Forms.ControlContainer)
        ' The scrollbar is always created, because nearly every method reads m_ScrollV.Visible
        ' without a null check; the toolbar exists only outside drop-downs and starts hidden.
        MyBase.New(Container)
        m_Container = Container
        Me.EditItemGUID = "5c95acf5-680b-48b0-af3f-8e66fc4c99ab"
        m_ScrollV = Application.Controls.CreateInstance("ScrollBar", Me)
        If Not TypeOf Container Is DropDownContainer Then
            m_TB = Application.Controls.CreateInstance("ToolBar", Me)
            m_TB.BorderStyle = Controls.ToolBarBorderStyle.Frame
            m_TB.Visible = False
        End If

        Try
            ' The check-mark icons for multi-select rows are used only if the data provider has
            ' them; otherwise the keys stay Nothing, and any error from the provider is swallowed.
            If Container.ControlDataProvider.IconExists("True") Then m_PicTrueKey = "True"
            If Container.ControlDataProvider.IconExists("False") Then m_PicFalseKey = "False"
        Catch : End Try

        If TypeOf Container Is DropDownContainer Then HandleTab = False

        ' m_Items must exist before ConfigureToolbar, because CheckTBEnabledItems iterates it.
        m_Items = New ListItems(False)
        ConfigureToolbar()
    End Sub
    Protected Overrides Sub OnDispose()
        ' Ignores errors so the base class dispose still runs.
        On Error Resume Next
        m_Items = Nothing
        m_Container = Nothing
        MyBase.OnDispose()
    End Sub
#End Region

#Region "Clone"
    ''' <summary>
    ''' Builds a new List on the same container; its constructor creates its own scrollbar and
    ''' toolbar, and then the items (through ListItems.Clone), the cached row rectangles and all
    ''' layout settings are copied over.
    ''' </summary>
    Public Function Clone() As List
        Dim listCopy As New List(m_Container)
        With listCopy
            .m_Items = m_Items.Clone
            .m_ItemPositions = m_ItemPositions.Clone
            .m_PicTrueKey = m_PicTrueKey
            .m_PicFalseKey = m_PicFalseKey
            .m_BorderStyle = m_BorderStyle
            .m_DrawingStyle = m_DrawingStyle
            .m_ShowAddRemove = m_ShowAddRemove
            .m_ShowUpDown = m_ShowUpDown
            .m_RowHeight = m_RowHeight
            .m_ColWidth = m_ColWidth
            .m_RowsPerCol = m_RowsPerCol
            .m_LeftBorder = m_LeftBorder
            .m_UpperBorder = m_UpperBorder
            .m_RightBorder = m_RightBorder
            .m_LowerBorder = m_LowerBorder
            .m_DistHorizontal = m_DistHorizontal
            .m_SeparatorSize = m_SeparatorSize
            .m_SuppressPicture = m_SuppressPicture
        End With
        Return listCopy
    End Function
#End Region

#Region "Drawing & Behavior"
    Protected Overrides Sub OnAppear(FirstTime As Boolean)
        ' When a single-select drop-down opens with a scrollbar, scrolls so the selected item is
        ' the first visible row.
        If TypeOf Me.Container Is DropDownContainer AndAlso m_Items.Type <> ListItems.ListItemsType.MultiSelect Then
            If m_ScrollV.Visible = True Then
                For i As Integer = 0 To m_Items.Count - 1
                    If m_Items(i) Is m_Items.SelectedItem Then
                        m_ScrollV.Value = i
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub
    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
        ' Publishes the three toolbar settings to the property editor; OnEditPropertyChanged
        ' writes edits back under the same property names.
        EditItem.Properties("ToolBarVisible").Value = Me.ToolBarVisible
        EditItem.Properties("ShowAddRemove").Value = Me.ShowAddRemove
        EditItem.Properties("ShowUpDown").Value = Me.ShowUpDown
    End Sub
    Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, Name As String, NewValue As Object)
        Select Case Name
            ' NewValue is converted to Boolean implicitly when assigned, and the setters rebuild
            ' or relayout only on an actual change.
            Case "ToolBarVisible" : Me.ToolBarVisible = NewValue
            Case "ShowAddRemove" : Me.ShowAddRemove = NewValue
            Case "ShowUpDown" : Me.ShowUpDown = NewValue
        End Select
    End Sub
    Protected Overrides Sub OnResize(ByRef Position As Drawing.Point, ByRef Size As Drawing.Size)
        Dim vOffset As Int32 = 0

        ' A visible toolbar takes the top 30 pixels and pushes the scrollbar down by its height; a
        ' hidden toolbar is parked just above the control at a negative Y so it cannot be hit.
        If m_TB IsNot Nothing Then
            If m_TB.Visible = True Then
                m_TB.Position = New Drawing.Point
                m_TB.Size = New Drawing.Size(Me.Size.Width, 30)
                vOffset += m_TB.Size.Height
            Else
                m_TB.Size = New Drawing.Size(Me.Size.Width, 30)
                m_TB.Position = New Drawing.Point(0, -m_TB.Size.Height)
            End If
        End If
        Dim SeparatorCount As Int32 = GetSeparatorCount()
        If TypeOf Me.Container Is DropDownContainer Then
            ' In a drop-down, Size is ByRef, so this shrinks the caller's height to the content
            ' height. Example: 5 items including 1 separator, row 18, separator 2 gives 4*18 + 1*4
            ' + 3 + 1 = 80, so a requested 200 becomes 80; a smaller request is left as is.
            If (m_Items.Count - SeparatorCount) * m_RowHeight + SeparatorCount * (m_SeparatorSize + 2) + m_UpperBorder + m_LowerBorder < Size.Height Then Size.Height = (m_Items.Count - SeparatorCount) * m_RowHeight + SeparatorCount * (m_SeparatorSize + 2) + m_UpperBorder + m_LowerBorder
        End If

        ' The scrollbar hugs the right edge and fills the height below the toolbar.
        m_ScrollV.Size = New Drawing.Size(Me.Skin.ControlSkin.ScrollBarSize, Me.Size.Height - vOffset)
        m_ScrollV.Position = New Drawing.Point(Me.Size.Width - m_ScrollV.Size.Width, vOffset)

        ' Recomputes scrollbar visibility and range for the new size.
        m_Items_CountChanged()
    End Sub
    Protected Overrides Sub OnMove(ByRef Position As Drawing.Point, ByRef Size As Drawing.Size)
        ' Moves go through the same full layout pass as resizes.
        OnResize(Position, Size)
    End Sub
    '________________________________________________
    Private Function GetSeparatorCount() As Int32
        ' Counted on every call by a full scan; separators are shorter than rows, so layout and
        ' scroll maths keep them apart from normal rows.
        Dim SeparatorCount As Int32 = 0
        For i As Int32 = 0 To m_Items.Count - 1
            If m_Items(i).Separator Then
                SeparatorCount += 1
            End If
        Next
        Return SeparatorCount
    End Function
    '________________________________________________
    Protected Overrides Sub OnRefresh(Draw As Forms.Drawing)
        ' One state value is carried from row to row; each flag is explicitly set or cleared per
        ' row so nothing leaks from the row before.
        Dim State As Skin.ControlState = 0

        'Hintergrund
        Me.Skin.ControlSkin.DrawListBoxBackground(Draw, New Drawing.Rectangle(Nothing, Me.Size))

        'Elements
        If m_Items.Count > 0 Then
            ' Rows start two pixels in; drawing begins below the toolbar when it is shown.
            Dim x As Int32 = 2
            Dim y As Int32 = 0
            If m_TB IsNot Nothing Then
                If m_TB.Visible = True Then y += m_TB.Size.Height
            End If
            ' Text starts after the left border, plus 16 pixels in multi-select mode to leave room
            ' for the check image.
            Dim iconwidth As Int32 = m_LeftBorder + 1
            If m_Items.Type = ListItems.ListItemsType.MultiSelect Then iconwidth += 16
            Dim cy As Int32 = m_UpperBorder + y
            Dim cyindex As Int32 = 0
            ' The scrollbar value is the index of the first item to draw.
            Dim ctr As Int32 = m_ScrollV.Value
            Dim SeparatorCount As Int32 = GetSeparatorCount()
            Dim keyedSeparator As Int32 = 2
            Dim sepDim As Int32 = 2
            ' Upper bound is the number of rows that fit plus the separator count, as slack for
            ' the shorter separator rows. Example: height 100, borders 3 and 1, row 18 gives
            ' CInt(96/18) = 5, plus 1 separator = 6. The loop trims it at the end.
            ReDim m_ItemPositions((CInt((Me.Size.Height - m_UpperBorder - m_LowerBorder) / m_RowHeight) + SeparatorCount))
            ' A row whose top lies at or above the bottom border is still drawn, so the last row
            ' may be clipped.
            Do Until cy > Me.Size.Height - m_LowerBorder
                m_ItemPositions(cyindex).ItemIndex = ctr
                If Not m_Items(ctr).Separator Then
                    ' Negating the Boolean turns VB's True (-1) into 1 and False into 0, so the
                    ' scrollbar width is subtracted only while it is shown.
                    m_ItemPositions(cyindex).Rect = New Drawing.Rectangle(x, cy, Me.Size.Width - x - m_RightBorder - (-(m_ScrollV.Visible)) * m_ScrollV.Size.Width, m_RowHeight)
                Else
                    m_ItemPositions(cyindex).Rect = New Drawing.Rectangle(x, cy + keyedSeparator, Me.Size.Width - x - m_RightBorder - (-(m_ScrollV.Visible)) * m_ScrollV.Size.Width, m_SeparatorSize)
                End If
                If Not m_Items(ctr).Separator Then
                    If Not m_Items(ctr).Enabled Then
                        State = State Or OblaTec.BW2Browser.Skin.ControlState.Disabled
                    Else
                        State = State And (Not OblaTec.BW2Browser.Skin.ControlState.Disabled)
                    End If
                    If m_DrawingStyle = DrawingStyle.IconAndTextList Then
                        If ctr = m_MouseOverIndex AndAlso m_Items(ctr).Enabled Then
                            State = State Or OblaTec.BW2Browser.Skin.ControlState.Hover
                        Else
                            State = State And (Not OblaTec.BW2Browser.Skin.ControlState.Hover)
                        End If
                        ' The Enabled skin flag marks the selected row here; ImageList style never
                        ' sets it.
                        If ctr = m_SelectedIndex Then
                            State = State Or OblaTec.BW2Browser.Skin.ControlState.Enabled
                        Else
                            State = State And (Not OblaTec.BW2Browser.Skin.ControlState.Enabled)
                        End If
                    End If
                    If m_DrawingStyle = DrawingStyle.ImageList Then
                        If ctr = m_MouseOverIndex AndAlso m_Items(ctr).Enabled Then
                            State = State Or OblaTec.BW2Browser.Skin.ControlState.Hover
                        Else
                            State = State And (Not OblaTec.BW2Browser.Skin.ControlState.Hover)
                        End If
                    End If
                    ' The row background is inset one pixel from the row top and is one pixel
                    ' shorter than the row.
                    Me.Skin.ControlSkin.DrawListBoxElement(Draw, New Drawing.Rectangle(m_LeftBorder, cy + 1, Me.Size.Width - m_LeftBorder - m_RightBorder - (-(m_ScrollV.Visible)) * m_ScrollV.Size.Width, m_RowHeight - 1), State)
                    If m_Items.Type = ListItems.ListItemsType.MultiSelect Then
                        If m_Items(ctr).Selected Then
                            ' Draws the checked or unchecked image at the left edge in
                            ' multi-select mode; the keys may be Nothing if the provider lacked
                            ' the icons.
                            Me.Skin.ControlSkin.DrawImage(Draw, New Drawing.Rectangle(1, cy, Me.Size.Width, m_RowHeight), m_PicTrueKey, State, New Skin.IconInfo(OblaTec.BW2Browser.Skin.IconAlignment.Left, OblaTec.BW2Browser.Skin.IconAlignment.Center))
                        Else
                            Me.Skin.ControlSkin.DrawImage(Draw, New Drawing.Rectangle(1, cy, Me.Size.Width, m_RowHeight), m_PicFalseKey, State, New Skin.IconInfo(OblaTec.BW2Browser.Skin.IconAlignment.Left, OblaTec.BW2Browser.Skin.IconAlignment.Center))
                        End If
                    End If

                    Dim iName As String = ""
                    ' m_SuppressPicture is set by CheckTBEnabledItems when no item has a picture,
                    ' which skips the lookups for the whole list.
                    If Not m_SuppressPicture Then
                        If m_Items(ctr).PictureID IsNot Nothing AndAlso m_Items(ctr).PictureID <> "" Then
                            Try
                                iName = m_Items(ctr).PictureID
                                If m_DrawingStyle = DrawingStyle.ImageList Then
                                    Me.Skin.ControlSkin.DrawImage(Draw, New Drawing.Rectangle(0, cy, Me.Size.Width, m_RowHeight), iName, State, New Skin.IconInfo(OblaTec.BW2Browser.Skin.IconAlignment.Center, OblaTec.BW2Browser.Skin.IconAlignment.Center))
                                End If
                            Catch : End Try
                        End If
                    End If
                    If m_DrawingStyle = DrawingStyle.IconAndTextList Then
                        Dim iconWidth2 As Int32
                        ' Stays 0 when there is no image name, so the text area has no icon gap.
                        If Me.Skin.ControlSkin.HasImage(iName) Then iconWidth2 = Me.Skin.ControlSkin.GetImage(iName).Size.Width
                        Dim textRightBorder = Me.Size.Width

                        ' Comparing a string with Nothing in VB treats Nothing as empty, so an
                        ' empty comment counts as none. With a comment, the caption area width is
                        ' cut to icon plus measured caption, so the comment can follow it.
                        ' Example: iconwidth 2, icon 16, caption 50 gives a width of 70.
                        If m_Items(ctr).Comment <> Nothing AndAlso m_Items(ctr).CurrentCaption IsNot Nothing Then
                            textRightBorder = iconwidth + iconWidth2 + CInt(Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics(), m_Items.Item(ctr).CurrentCaption, New Skin.TextRenderInfo(OblaTec.BW2Browser.Skin.CaptionState.Comment)).Width) + 2
                        ElseIf m_Items(ctr).Comment <> Nothing Then
                            textRightBorder = iconwidth + iconWidth2 + 2
                        End If

                        ' The third rectangle argument is a width; without a comment the caption
                        ' may use the full control width and is trimmed with an ellipsis.
                        Me.Skin.ControlSkin.DrawTextAndImage(Draw, New Drawing.Rectangle(iconwidth, cy, textRightBorder, m_RowHeight), State, m_Items(ctr).CurrentCaption, iName, New Skin.TextRenderInfo(OblaTec.BW2Browser.Skin.TextAlignment.Left, OblaTec.BW2Browser.Skin.TextAlignment.Center, Drawing.StringTrimming.EllipsisCharacter), Nothing)

                        ' The comment starts 5 pixels before the end of the caption area, at 65 in
                        ' the example above, and runs to the control edge.
                        Dim commentedTextleftPosition As Int32 = textRightBorder - 5
                        If m_Items(ctr).Comment <> Nothing Then Me.Skin.ControlSkin.DrawText(Draw, New Drawing.Rectangle(commentedTextleftPosition, cy, Me.Size.Width, m_RowHeight), m_Items(ctr).Comment, State, New Skin.TextRenderInfo(OblaTec.BW2Browser.Skin.TextAlignment.Left, OblaTec.BW2Browser.Skin.TextAlignment.Center, OblaTec.BW2Browser.Skin.CaptionState.Comment, Drawing.StringTrimming.EllipsisCharacter))
                    End If
                Else
                    Me.Skin.ControlSkin.DrawMenuSeparator(Draw, m_ItemPositions(cyindex).Rect.X, m_ItemPositions(cyindex).Rect.Y, m_ItemPositions(cyindex).Rect.Width)
                End If
                ' Normal rows advance by the row height; separators advance by m_SeparatorSize
                ' plus 2.
                If Not m_Items(ctr).Separator Then
                    cy += m_RowHeight
                Else
                    cy += (m_SeparatorSize + sepDim)
                End If
                ctr += 1
                cyindex += 1
                If ctr > m_Items.Count - 1 Then Exit Do
            Loop
            ' Shrinks the table to the rows actually drawn, so hit-testing never sees unused zero
            ' rectangles.
            ReDim Preserve m_ItemPositions(cyindex - 1)
        End If

        'Border
        If m_BorderStyle = ListBorderStyle.Border3D AndAlso Not TypeOf Me.Container Is DropDownContainer Then
            Me.Skin.ControlSkin.DrawBorder(Draw, New Drawing.Rectangle(Nothing, Me.Size), 0, OblaTec.BW2Browser.Skin.BorderStyle.Border3D)
        End If
    End Sub
    Protected Overrides Sub OnGetLayoutStream(ByRef writer As System.IO.BinaryWriter)
        ' Layout format version 4, then toolbar visibility, ShowAddRemove and ShowUpDown as one
        ' byte each; OnSetLayoutStream reads them in the same order.
        writer.Write(4)
        If m_TB IsNot Nothing Then
            writer.Write(CByte(m_TB.Visible))
        Else
            writer.Write(CByte(0))
        End If
        writer.Write(CByte(m_ShowAddRemove))
        writer.Write(CByte(m_ShowUpDown))
    End Sub
    Protected Overrides Sub OnSetLayoutStream(ByRef reader As System.IO.BinaryReader)
        Dim Version As Int32 = reader.ReadInt32
        ' Streams older than version 4 carry no fields, so the current settings stay; the toolbar
        ' is rebuilt either way.
        If Version > 3 Then
            ' Any nonzero byte converts to True.
            Dim visible As Boolean = reader.ReadByte
            If m_TB IsNot Nothing Then m_TB.Visible = visible
            m_ShowAddRemove = reader.ReadByte
            m_ShowUpDown = reader.ReadByte
        End If
        ConfigureToolbar()
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property abf() As ListItems
        Get
            Return m_Items
        End Get
    End Property
    '________________________________________________
    Friend Property Style() As DrawingStyle
        Get
            ' Setting the style also sets the row height; no relayout is triggered here.
            Return m_DrawingStyle
        End Get
        Set(value As DrawingStyle)
            m_DrawingStyle = value
            Select Case m_DrawingStyle
                Case DrawingStyle.ImageList : m_RowHeight = 16
                Case DrawingStyle.IconAndTextList : m_RowHeight = 18
            End Select

        End Set
    End Property
    '________________________________________________
    Public Property ToolBarVisible() As Boolean
        Get
            ' Returns False when there is no toolbar.
            If m_TB IsNot Nothing Then Return m_TB.Visible
        End Get
        Set(value As Boolean)
            If m_TB IsNot Nothing AndAlso m_TB.Visible <> value Then
                m_TB.Visible = value
                ' Toolbar visibility changes the space available for rows, so layout and scroll
                ' range are recomputed before redrawing.
                OnResize(Me.Position, Me.Size)
                Me.Refresh()
            End If
        End Set
    End Property
    '________________________________________________
    Public Property ShowAddRemove() As Boolean
        Get
            Return m_ShowAddRemove
        End Get
        Set(value As Boolean)
            ' Only a real change rebuilds the toolbar buttons.
            If m_ShowAddRemove <> value Then
                m_ShowAddRemove = value
                ConfigureToolbar()
            End If
        End Set
    End Property
    '________________________________________________
    Public Property ShowUpDown() As Boolean
        Get
            Return m_ShowUpDown
        End Get
        Set(value As Boolean)
            If m_ShowUpDown <> value Then
                m_ShowUpDown = value
                ConfigureToolbar()
            End If
        End Set
    End Property
#End Region

#Region "Control Mouse & Key Support"
    ''' <summary>
    ''' Runs the left-click logic first so the row under the pointer becomes selected, then reports
    ''' the double click. RowDoubleClick is raised only for single-select lists that have a selected
    ''' item.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(x As Integer, y As Integer)
        OnMouseDown(x, y, Windows.Forms.MouseButtons.Left)
        Me.Container.RaiseControlEvent(Me, New Forms.ControlEventArg("RowDoubleClick", Nothing))
        If m_Items IsNot Nothing Then
            If m_Items.Type <> ListItems.ListItemsType.MultiSelect Then
                If m_Items.SelectedItem IsNot Nothing Then RaiseEvent RowDoubleClick(m_Items.SelectedItem.Key)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hit-tests against the rows of the last paint. Clicks on disabled rows or outside any row do
    ''' nothing, and only the first matching row is handled.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(x As Int32, y As Int32, Buttons As Windows.Forms.MouseButtons)
        'show ListItem that was clicked
        If m_Items.Count > 0 Then
            Dim i As Int32
            For i = 0 To m_ItemPositions.GetUpperBound(0)
                If m_ItemPositions(i).Rect.Contains(x, y) Then
                    If m_Items(m_ItemPositions(i).ItemIndex).Enabled = True Then
                        Dim WasDifferent As Boolean = ((Not (m_SelectedIndex = m_ItemPositions(i).ItemIndex)))
                        m_SelectedIndex = m_ItemPositions(i).ItemIndex
                        Dim item As ListItem = m_Items(m_ItemPositions(i).ItemIndex)
                        If m_Items.Type = ListItems.ListItemsType.MultiSelect Then
                            ' In multi-select mode a click within 16 pixels of the row's left edge
                            ' toggles the check; a click elsewhere only reports a row change,
                            ' without changing the check.
                            If x - m_ItemPositions(i).Rect.Left < 16 Then
                                item.Selected = Not item.Selected
                                RaiseRowSelect(item)
                            ElseIf WasDifferent Then
                                RaiseRowSelect(item)
                            End If
                        Else
                            ' In single-select mode every click selects the row and reports its
                            ' key to the pop-up host, even when the row was already selected.
                            item.Selected = True
                            RaiseRowSelect(item)
                            RaiseEvent PopUpClick(item.Key)
                        End If

                        If Buttons = Windows.Forms.MouseButtons.Right Then
                            RaiseEvent RowRightClick(item.Key)
                        End If

                        Exit Sub
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Ignores the area over a visible scrollbar. The hover index changes only when the pointer is
    ''' over a row, and the control redraws only when that index actually changes.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(x As Int32, y As Int32)
        Dim currentindex As Int32 = m_MouseOverIndex
        m_MouseOverIndex = -1
        If m_ScrollV Is Nothing OrElse Not m_ScrollV.Visible OrElse x < Me.Size.Width - m_ScrollV.Size.Width Then
            Dim i As Int32
            For i = 0 To m_ItemPositions.GetUpperBound(0)
                If m_ItemPositions(i).Rect.Contains(x, y) Then
                    m_MouseOverPos = New Drawing.Point(x, y)
                    m_MouseOverIndex = m_ItemPositions(i).ItemIndex
                End If
            Next
        End If
        If currentindex <> m_MouseOverIndex Then Me.Refresh()
    End Sub
    Protected Overrides Sub OnMouseLeave()
        ' Clears the hover highlight once when the pointer leaves.
        If m_MouseOverIndex > -1 Then
            m_MouseOverIndex = -1
            Me.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Keyboard navigation skips disabled items. When the scrollbar is visible, the navigation keys
    ''' also adjust the scroll value heuristically, and all of them finish through SelectListItem.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(KeyCode As Int32, ControlPressed As Boolean, ShiftPressed As Boolean, AltPressed As Boolean)
        Select Case KeyCode
            Case Windows.Forms.Keys.Up
                'find prev Item that is enabled
                Dim newindex As Int32 = -1
                Dim straightMove As Int32 = 0
                ' Walks upward to the nearest enabled item; straightMove counts the steps,
                ' including disabled items skipped. If none is found, the selection stays where it
                ' is.
                For x As Int32 = m_SelectedIndex - 1 To 0 Step -1
                    straightMove += 1
                    If m_Items(x).Enabled AndAlso x >= 0 Then
                        newindex = x
                        Exit For
                    End If
                Next
                If newindex = -1 Then newindex = m_SelectedIndex
                If m_ScrollV.Visible Then
                    ' Takes the row just below the target. GetRectFromItemIndex returns an empty
                    ' rectangle with Top 0 for rows not on screen, so the test below also fires
                    ' when that row is scrolled out.
                    Dim outerBorderEntry As Rectangle = GetRectFromItemIndex(m_SelectedIndex - straightMove + 1)
                    If outerBorderEntry.Top < m_RowHeight OrElse outerBorderEntry.Top < m_SeparatorSize Then
                        If straightMove = 1 Then
                            m_ScrollV.Value -= 1
                        Else
                            ' CInt rounds halves to even. With straightMove 2, CInt(1)-1 = 0, so
                            ' the list scrolls 2 when the target is item 1 or its neighbour is off
                            ' screen, and 1 otherwise. With straightMove 4 it scrolls CInt(2)-1 =
                            ' 1.
                            If CInt(straightMove / 2) - 1 = 0 AndAlso (newindex = 1 OrElse outerBorderEntry.Top = 0) Then
                                m_ScrollV.Value -= (CInt(straightMove / 2) + 1)
                            ElseIf CInt(straightMove / 2) - 1 = 0 Then
                                m_ScrollV.Value -= (CInt(straightMove / 2))
                            Else
                                m_ScrollV.Value -= (CInt(straightMove / 2) - 1)
                            End If
                        End If
                    End If
                End If
                SelectListItem(newindex)
                Exit Sub
            Case Windows.Forms.Keys.Down
                'find next Item that is enabled
                Dim newindex As Int32 = -1
                Dim straightMove As Int32 = 0
                ' Walks downward to the next enabled item, counting steps as for Up.
                For x As Int32 = m_SelectedIndex + 1 To m_Items.Count - 1
                    straightMove += 1
                    If m_Items(x).Enabled Then
                        newindex = x
                        Exit For
                    End If
                Next
                If newindex = -1 Then newindex = m_SelectedIndex
                If m_ScrollV.Visible Then
                    Dim outerBorderEntry As Rectangle = GetRectFromItemIndex(m_SelectedIndex + straightMove - 1)
                    ' Rows and separators differ in rectangle height. A separator before the
                    ' target removes one row of travel, and a separator at the top of the view
                    ' adds one.
                    If outerBorderEntry.Height = m_SeparatorSize Then
                        straightMove -= 1
                    End If
                    If m_ItemPositions(0).Rect.Height = m_SeparatorSize Then
                        straightMove += 1
                    End If

                    ' Scrolls when the row above the target sits within one row of the bottom or
                    ' is off screen (empty rectangle, Bottom 0).
                    If outerBorderEntry.Bottom > Me.Size.Height - m_RowHeight OrElse outerBorderEntry.Bottom = 0 Then
                        If straightMove = 1 Then
                            m_ScrollV.Value += 1
                        Else
                            If outerBorderEntry.Bottom = 0 Then
                                m_ScrollV.Value += (CInt(straightMove / 2))
                            Else
                                If outerBorderEntry.Bottom > Me.Size.Height Then
                                    m_ScrollV.Value += (CInt(straightMove / 2) + 1)
                                Else
                                    m_ScrollV.Value += (CInt(straightMove / 2))
                                End If
                            End If
                        End If
                    End If
                End If
                SelectListItem(newindex)
            Case Windows.Forms.Keys.Escape
                ' Escape in a drop-down reports Nothing to the pop-up host; outside drop-downs it
                ' is ignored.
                If TypeOf Me.Container Is DropDownContainer Then RaiseEvent PopUpClick(Nothing)
            Case Windows.Forms.Keys.Return
                If TypeOf Me.Container Is DropDownContainer Then
                    ' Return commits the keyboard-highlighted item, which in a drop-down
                    ' SelectListItem only highlights.
                    If m_SelectedIndex >= 0 AndAlso m_SelectedIndex < m_Items.Count Then
                        m_Items(m_SelectedIndex).Selected = True
                        RaiseRowSelect(m_Items(m_SelectedIndex))
                        RaiseEvent PopUpClick(m_Items(m_SelectedIndex).Key)
                    End If
                End If
            Case Windows.Forms.Keys.Tab
                If TypeOf Me.Container Is DropDownContainer Then CType(Me.Container, DropDownContainer).m_DropDown.RaiseTabPressed()
            Case Windows.Forms.Keys.Space
                If m_Items.Type = ListItems.ListItemsType.MultiSelect Then
                    If m_SelectedIndex >= 0 AndAlso m_SelectedIndex < m_Items.Count Then
                        ' Space toggles the check of the highlighted item in multi-select mode.
                        m_Items(m_SelectedIndex).Selected = (Not m_Items(m_SelectedIndex).Selected)
                        RaiseRowSelect(m_Items(m_SelectedIndex))
                    End If
                End If
            Case Windows.Forms.Keys.PageUp
                Dim quasiZero As Int32 = 0
                ' Page size is the number of whole rows that fit, less one, never below 0.
                ' Example: height 100, row 18 gives 5 - 1 = 4, so from index 10 the target is 6.
                Dim visibleItems As Int32 = Math.Max(quasiZero, Me.Size.Height \ m_RowHeight - 1)
                Dim yPosition As Int32 = m_SelectedIndex - visibleItems
                Dim listItemState As Boolean = True

                If yPosition < 0 Then yPosition = 0
                ' At index 0 a disabled target is replaced by the first enabled item within one
                ' page forward. Elsewhere the search goes further up, growing the page size so the
                ' target and the scroll amount stay in step.
                If Not m_Items(yPosition).Enabled Then
                    If yPosition = 0 AndAlso Not m_Items(yPosition).Enabled Then
                        Dim ctr As Int32 = 0
                        For x As Int32 = 1 To visibleItems
                            ctr += 1
                            If m_Items(x).Enabled Then
                                yPosition = ctr
                                Exit For
                            End If
                        Next
                    Else
                        For x As Int32 = yPosition - 1 To 0 Step -1
                            visibleItems += 1
                            If m_Items(x).Enabled = True Then
                                yPosition = m_SelectedIndex - visibleItems
                                Exit For
                            End If
                        Next
                    End If
                End If
                If m_ScrollV.Visible = True Then
                    If listItemState = True Then
                        m_ScrollV.Value -= visibleItems
                    End If
                End If
                SelectListItem(yPosition)
            Case Windows.Forms.Keys.PageDown
                Dim separatorCount As Int32 = GetSeparatorCount()
                ' Same page size as PageUp but never below 1; the target is clamped to the last
                ' item.
                Dim visibleItems As Int32 = Math.Max(1, Me.Size.Height \ m_RowHeight - 1)
                Dim yPosition As Int32 = m_SelectedIndex + visibleItems

                If yPosition >= m_Items.Count Then yPosition = m_Items.Count - 1
                If Not m_Items(yPosition).Enabled Then
                    ' When the clamped target is the last item and disabled, the search goes back
                    ' towards the current selection; otherwise it goes forward, growing the page
                    ' size.
                    If yPosition = m_Items.Count - 1 Then
                        Dim ctr As Int32 = 0
                        For x As Int32 = m_Items.Count - 2 To m_SelectedIndex Step -1
                            ctr += 1
                            If m_Items(x).Enabled Then
                                yPosition = x
                                Exit For
                            End If
                        Next
                    Else
                        For x As Int32 = yPosition + 1 To m_Items.Count - 1
                            visibleItems += 1
                            If m_Items(x).Enabled = True Then
                                yPosition = m_SelectedIndex + visibleItems
                                Exit For
                            End If
                        Next
                    End If
                End If
                If m_ScrollV.Visible = True Then m_ScrollV.Value += visibleItems
                SelectListItem(yPosition)
            Case Windows.Forms.Keys.Home
                ' Home scrolls to the top even on an empty list, then selects the first enabled
                ' item.
                If m_ScrollV.Visible Then m_ScrollV.Value = m_ScrollV.Min
                If m_Items.Count = 0 Then Exit Sub
                Dim yPosition As Int32 = 0
                If Not m_Items(yPosition).Enabled Then
                    For x As Int32 = 1 To m_Items.Count - 1
                        If m_Items(x).Enabled = True Then
                            yPosition = x
                            Exit For
                        End If
                    Next
                End If
                SelectListItem(yPosition)
            Case Windows.Forms.Keys.End
                ' End scrolls to the bottom, then selects the last enabled item.
                If m_ScrollV.Visible Then m_ScrollV.Value = m_ScrollV.Max
                If m_Items.Count = 0 Then Exit Sub
                Dim yPosition As Int32 = m_Items.Count - 1
                If Not m_Items(yPosition).Enabled Then
                    For x As Int32 = m_Items.Count - 1 To 0 Step -1
                        If m_Items(x).Enabled Then
                            yPosition = x
                            Exit For
                        End If
                    Next
                End If
                SelectListItem(yPosition)

            Case Else
                ' Type-to-find handles digit keys, letter keys and the numeric keypad range from
                ' NumPad0 to Divide.
                Dim number As Boolean = KeyCode >= Windows.Forms.Keys.D0 AndAlso KeyCode <= Windows.Forms.Keys.D9
                Dim ch As Boolean = KeyCode >= Windows.Forms.Keys.A AndAlso KeyCode <= Windows.Forms.Keys.Z
                Dim pad As Boolean = KeyCode >= Windows.Forms.Keys.NumPad0 AndAlso KeyCode <= Windows.Forms.Keys.Divide
                If number OrElse ch OrElse pad Then
                    ' The key name is the search prefix: "D5" becomes "5", "NumPad5" becomes "5",
                    ' and letters keep their single-character names.
                    Dim letter As String = CType(KeyCode, Windows.Forms.Keys).ToString()
                    If number Then letter = Replace(letter, "D", "", , , CompareMethod.Text)
                    If pad Then letter = Replace(letter, "NumPad", "", , , CompareMethod.Text)

                    Dim firstOccurenceOfTheLetter As Boolean = False
                    Dim basePosition As Int32 = m_SelectedIndex
                    If basePosition < 0 Then basePosition = -1

                    ' Searches forward from the item after the highlight for a caption that starts
                    ' with the prefix, ignoring case, and scrolls it into view before selecting
                    ' it.
                    For index As Int32 = basePosition + 1 To m_Items.Count - 1
                        If m_Items(index).m_CurrentCaption.StartsWith(letter, StringComparison.InvariantCultureIgnoreCase) Then
                            firstOccurenceOfTheLetter = True
                            ScrollToSelection(index)
                            SelectListItem(index)
                            Exit For
                        End If
                    Next

                    ' With no match below, the search restarts at the top. It is skipped when the
                    ' highlight is at index 0 or none, because the first pass already began at
                    ' item 0 or 1.
                    If firstOccurenceOfTheLetter = False AndAlso basePosition > 0 Then
                        'begin search from top, loop reached threshold
                        For index As Int32 = 0 To m_Items.Count - 1
                            If m_Items(index).m_CurrentCaption.StartsWith(letter, StringComparison.InvariantCultureIgnoreCase) Then
                                ScrollToSelection(index)
                                SelectListItem(index)
                                Exit Sub
                            End If
                        Next
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Looks the item index up among the rows drawn last; returns an empty rectangle when the item
    ''' is not on screen, which callers test for.
    ''' </summary>
    Private Function GetRectFromItemIndex(Index As Int32) As Rectangle
        Dim outerBorderEntry As Rectangle

        For i As Int32 = 0 To m_ItemPositions.GetUpperBound(0)
            If m_ItemPositions(i).ItemIndex = Index Then
                outerBorderEntry = m_ItemPositions(i).Rect
                Exit For
            End If
        Next
        Return outerBorderEntry
    End Function
    Private Sub SelectListItem(Index As Int32)
        ' Ignores -1 and disabled items.
        If Not Index = -1 AndAlso m_Items(Index).Enabled Then
            m_SelectedIndex = Index
            Me.Refresh()
            ' Rows may have shifted under a stationary pointer, so the hover index is recomputed
            ' from the last pointer position.
            If m_ScrollV.Visible Then CalcMouseOverIndex()
            ' Outside a drop-down, moving the highlight also selects the item (single-select only)
            ' and raises RowSelect. In a drop-down only the highlight moves until Return or a
            ' click.
            If Not TypeOf Me.Container Is OblaTec.BW2Browser.Tools.DropDownContainer Then
                If m_Items.Type <> ListItems.ListItemsType.MultiSelect Then m_Items(m_SelectedIndex).Selected = True
                RaiseRowSelect(m_Items(m_SelectedIndex))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Scrolls only when the item is off screen, by the distance to the nearest visible edge.
    ''' Example: first visible 10, target 4 scrolls up 6; last visible 20, target 25 scrolls down 5.
    ''' </summary>
    Private Sub ScrollToSelection(Index As Int32)
        If m_ScrollV.Visible = True Then
            Dim foundSelectionInRange As Rectangle = GetRectFromItemIndex(Index)
            If foundSelectionInRange.IsEmpty Then
                Dim tmpCheck As Int32 = m_ItemPositions(0).ItemIndex
                If Index < tmpCheck Then
                    m_ScrollV.Value -= (tmpCheck - Index)
                Else
                    m_ScrollV.Value += (Index - m_ItemPositions(m_ItemPositions.GetUpperBound(0)).ItemIndex)
                End If
            End If
        End If

    End Sub
#End Region

#Region "Scrollbar Handling"
    Public ReadOnly Property ScrollV() As OblaTec.BW2Browser.Controls.ScrollBar Implements OblaTec.BW2Browser.Forms.IScrollable.ScrollV
        Get
            Return m_ScrollV
        End Get
    End Property
    '________________________________________________
    Public ReadOnly Property ScrollH() As OblaTec.BW2Browser.Controls.ScrollBar Implements OblaTec.BW2Browser.Forms.IScrollable.ScrollH
        Get
            ' The list has no horizontal scrollbar.
            Return Nothing
        End Get
    End Property
    '________________________________________________
    Private Sub m_ScrollV_Change() Handles m_ScrollV.Change
        ' Both a finished change and live dragging redraw, which rebuilds the row table for the
        ' new first index.
        Me.Refresh()
    End Sub
    Private Sub m_ScrollV_Scroll() Handles m_ScrollV.Scroll
        m_ScrollV_Change()
    End Sub
    '________________________________________________

    Private Sub CalcMouseOverIndex()
        'calcs m_MouseOverIndex
        m_MouseOverIndex = -1
        ' Stops at the first row containing the stored pointer position and redraws for it; when
        ' none matches, the index is simply cleared.
        For i As Int32 = 0 To m_ItemPositions.GetUpperBound(0)
            If m_ItemPositions(i).Rect.Contains(m_MouseOverPos) Then
                m_MouseOverIndex = m_ItemPositions(i).ItemIndex
                Me.Refresh()
                Exit Sub
            End If
        Next
    End Sub
#End Region

#Region "ToolBar"
    ''' <summary>
    ''' Registers the four toolbar commands on the control's menu once, then rebuilds toolbar cell 0
    ''' from the current flags, so repeated calls do not duplicate buttons.
    ''' </summary>
    Private Sub ConfigureToolbar()
        If m_TB IsNot Nothing Then
            If Not Me.MenuItem.KeyExists("Add") Then Me.MenuItem.Add("Add", "add", "New")
            If Not Me.MenuItem.KeyExists("Remove") Then Me.MenuItem.Add("Remove", "remove", "Delete")
            If Not Me.MenuItem.KeyExists("Up") Then Me.MenuItem.Add("Up", "up", "containermoveup")
            If Not Me.MenuItem.KeyExists("Dn") Then Me.MenuItem.Add("Dn", "down", "containermovedown")

            m_TB.Cell(0).Clear()
            If m_ShowAddRemove Then
                m_TB.Add(Me.MenuItem.Item("Add"), False)
                m_TB.Add(Me.MenuItem.Item("Remove"), False)
            End If
            If m_ShowUpDown Then
                m_TB.Add(Me.MenuItem.Item("Up"), False)
                m_TB.Add(Me.MenuItem.Item("Dn"), False)
            End If
            CheckTBEnabledItems()
        End If
    End Sub
    ''' <summary>
    ''' Besides the toolbar, decides m_SuppressPicture: it is True only when no item has a non-empty
    ''' PictureID, and an empty list gives True.
    ''' </summary>
    Private Sub CheckTBEnabledItems()
        Dim suppressPicture As Boolean = True
        For i As Int32 = 0 To m_Items.Count - 1
            If m_Items(i).PictureID <> "" Then
                suppressPicture = False
                Exit For
            End If
        Next
        m_SuppressPicture = suppressPicture

        If m_TB IsNot Nothing Then
            Try
                ' Remove, Up and Dn are enabled only while the collection reports a selected item.
                ' Any failure, such as a missing menu key, is ignored.
                If m_Items.SelectedItem Is Nothing Then
                    Me.MenuItem.Item("Remove").Enabled = False
                    Me.MenuItem.Item("Up").Enabled = False
                    Me.MenuItem.Item("Dn").Enabled = False
                Else
                    Me.MenuItem.Item("Remove").Enabled = True
                    Me.MenuItem.Item("Up").Enabled = True
                    Me.MenuItem.Item("Dn").Enabled = True
                End If
                m_TB.Refresh()
            Catch : End Try
        End If
    End Sub
    '______________________ TB Click ________________________
    Private Sub m_TB_Click(sender As MenuItem, Button As Windows.Forms.MouseButtons) Handles m_TB.Click
        ' Dispatches on the menu keys registered in ConfigureToolbar.
        Select Case sender.Key
            Case "Add" : Add()
            Case "Remove" : Remove()
            Case "Up" : Up()
            Case "Dn" : Down()
        End Select
    End Sub
    '-----------------------------------------------------
    Private Sub Add()
        ' The OnAddItem handler supplies the new item through its ByRef argument; if no handler
        ' sets it, nothing is added.
        Dim Item As ListItem
        RaiseEvent OnAddItem(Item)
        If Item IsNot Nothing Then
            ' With no selection, the item is appended and selected if enabled.
            If m_Items.SelectedItem Is Nothing Then
                m_Items.Add(Item)
                m_SelectedIndex = m_Items.m_Count - 1 ' last
                If m_Items(m_SelectedIndex).Enabled Then m_Items(m_SelectedIndex).Selected = True
            Else
                ' Otherwise the new item goes before the selected one. The old item moves down one
                ' row, so the index is bumped to keep pointing at it; its flag is cleared through
                ' the field and set again through the property.
                m_Items.Add(Item, m_Items.SelectedItem)        'insert Item before selected Item
                m_Items.SelectedItem.m_Selected = False
                m_SelectedIndex += 1 ' ptr of selected Item has increased because of insertation of Item before
                If m_Items(m_SelectedIndex).Enabled Then m_Items(m_SelectedIndex).Selected = True
            End If
            Refresh()
        End If
    End Sub
    '-----------------------------------------------------
    Private Sub Remove()
        ' A BeforeRemoveItem handler can veto by setting cancel.
        If m_Items.SelectedItem IsNot Nothing Then
            Dim cancel As Boolean = False
            RaiseEvent BeforeRemoveItem(m_Items.SelectedItem, cancel)
            If Not cancel Then

                Dim SelectedItem As ListItem = m_Items.SelectedItem
                SelectedItem.Selected = False
                m_Items.Remove(SelectedItem)
                Dim removedIndex As Int32 = m_SelectedIndex
                m_SelectedIndex = -1
                If m_Items.Count > 0 Then
                    ' The item before the removed one is selected if it is enabled. Example:
                    ' removing index 3 selects 2; removing index 0 leaves nothing selected.
                    If removedIndex > 0 Then ' there are items before selected (deleted) item
                        If m_Items(removedIndex - 1).Enabled Then
                            m_SelectedIndex = removedIndex - 1 ' choose item before
                            m_Items(m_SelectedIndex).Selected = True
                        End If
                    End If
                End If
                Me.Refresh()
                CheckTBEnabledItems()
                RaiseEvent AfterRemoveItem(SelectedItem)

            End If
        End If
    End Sub
    '-----------------------------------------------------
    Private Sub Up()
        ' The collection moves the item; the index follows it, except at the top, where it stays
        ' at 0.
        If m_Items.SelectedItem IsNot Nothing Then
            m_Items.ItemMoveUp(m_Items.SelectedItem)
            If 0 < m_SelectedIndex Then m_SelectedIndex -= 1 ' follow the selected item
            Me.Refresh()
            RaiseEvent OnMovedUp(m_Items.SelectedItem)
        End If
    End Sub
    '-----------------------------------------------------
    Private Sub Down()
        If m_Items.SelectedItem IsNot Nothing Then
            m_Items.ItemMoveDown(m_Items.SelectedItem)
            ' The index follows the moved item down but never past the last index.
            If m_Items.Count - 1 > m_SelectedIndex Then m_SelectedIndex += 1 ' follow the selected item
            Me.Refresh()
            RaiseEvent OnMovedDown(m_Items.SelectedItem)
        End If
    End Sub
#End Region

#Region "Unbound Control Support"
    ''' <summary>
    ''' Exposes the ListItems collection as the pop-up value.
    ''' </summary>
    Public Property Value() As Object Implements IPopUpControl.Value
        Get
            Return m_Items
        End Get
        Set(Value As Object)
            ' Nothing is ignored. Any other non-ListItems value fails the implicit conversion and
            ' is reported as a type error. Assigning the WithEvents field moves the
            ' SelectionChange and CountChange handlers to the new collection.
            If Value IsNot Nothing Then
                Try
                    m_Items = Value
                Catch e As Exception
                    Throw New Exception("Value is not of Type ListItems!")
                End Try

                ' For single-select collections the highlight starts at the first item marked
                ' Selected, or -1 if none is.
                If m_Items.Type <> ListItems.ListItemsType.MultiSelect Then
                    m_SelectedIndex = -1
                    For i As Int32 = 0 To m_Items.Count - 1
                        If m_Items(i).Selected = True Then
                            m_SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
                CheckTBEnabledItems()
                CalcColWidth()
                ' Layout runs after the column width and toolbar state are known; it also
                ' recomputes the scrollbar for the new count.
                OnResize(Me.Position, Me.Size)
                Me.Refresh()
            End If
        End Set
    End Property
#End Region

#Region "Column Width calculation"
    ''' <summary>
    ''' m_ColWidth is the widest row: padding 4, plus 18 for the check image in multi-select mode,
    ''' plus the caption width, plus 18 if the item has a picture. Example: 60 px caption,
    ''' multi-select, with picture gives 4 + 18 + 60 + 18 = 100.
    ''' </summary>
    Private Sub CalcColWidth()
        Dim gr As Drawing.Graphics = Me.Container.CreateGraphics()
        m_ColWidth = 0
        Dim twidth As Int32
        Dim tLeft As Int32 = m_DistHorizontal
        If m_Items.Type = ListItems.ListItemsType.MultiSelect Then
            tLeft += 18
        End If
        For i As Int32 = 0 To m_Items.Count - 1
            twidth = tLeft + CInt(Me.Skin.ControlSkin.MeasureString(gr, m_Items(i).m_CurrentCaption).Width)
            If m_Items(i).PictureID <> "" Then twidth += 18
            If twidth > m_ColWidth Then m_ColWidth = twidth
        Next
        ' The graphics object comes from CreateGraphics and is disposed here.
        gr.Dispose()
    End Sub
#End Region

#Region "Event Raising"
    ''' <summary>
    ''' Redraws, then raises the container-level RowSelect event with the item's key in a Hashtable
    ''' under "Key".
    ''' </summary>
    Friend Sub RaiseRowSelect(Item As ListItem)
        If m_Items IsNot Nothing Then
            Me.Refresh()
            Dim Params As New Hashtable
            Params.Add("Key", Item.Key)
            Me.Container.RaiseControlEvent(Me, New Forms.ControlEventArg("RowSelect", Params))
        End If
    End Sub
    '-----------------------------------------------------------------
    Private Sub m_Items_SelectionChange() Handles m_Items.SelectionChange
        ' Keeps the toolbar buttons in step with the collection's selection before forwarding the
        ' event to the container.
        If m_Items IsNot Nothing Then
            CheckTBEnabledItems()
            Me.Container.RaiseControlEvent(Me, New Forms.ControlEventArg("SelectionChange", Nothing))
        End If
    End Sub
    '-----------------------------------------------------------------
    Private Sub m_Items_CountChanged() Handles m_Items.CountChange
        ' Also called from OnResize. The scrollbar shows when the content height exceeds the
        ' height left after the borders and a visible toolbar, and its value resets to 0 whenever
        ' that visibility flips.
        Dim socv As Boolean = m_ScrollV.Visible
        Dim SeparatorCount As Int32 = GetSeparatorCount()
        Dim phantomSeparator As Int32 = 0
        If SeparatorCount > 0 Then phantomSeparator = 1
        Dim vOffset As Int32 = m_UpperBorder + m_LowerBorder
        If m_TB IsNot Nothing Then If m_TB.Visible = True Then vOffset += m_TB.Size.Height
        m_ScrollV.Visible = (m_Items.Count - SeparatorCount) * m_RowHeight + SeparatorCount * (m_SeparatorSize + 2) > Me.Size.Height - vOffset
        If socv <> m_ScrollV.Visible Then m_ScrollV.Value = 0
        If m_ScrollV.Visible = True Then
            ' Range counts whole rows: Max = count minus rows that fit, minus one more if any
            ' separator exists. Example: 20 items, height 100, no toolbar gives vOffset 4, 96\18 =
            ' 5 rows, Max 15, DisplaySize 5.
            m_ScrollV.Max = (m_Items.Count - (Me.Size.Height - vOffset) \ m_RowHeight - phantomSeparator)
            m_ScrollV.DisplaySize = (Me.Size.Height - vOffset) \ m_RowHeight
        End If
        CheckTBEnabledItems()
    End Sub
#End Region

End Class
End Namespace
