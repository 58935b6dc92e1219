' Draws a horizontal bar of menu-item icons that swell around the mouse pointer and run the menu
' item's Click when pressed and released on the same icon. AddItem, AddSeparator and the Fill
' methods fill m_StartBarItems, and each call to UpdateAll rebuilds two parallel lists.
' m_OrginalInfoItems holds the resting layout, and m_DrawingInfoItems holds clones that
' CalculateImageRect enlarges and shifts. Mouse moves go through ScaleImage, which updates the
' hovered item and tooltip, then either recalculates at once or starts one of two 10 ms timers
' that step m_CurrentStep between 0 and m_MaxStep. OnRefresh paints background, board and the
' drawing list; designer properties and the layout stream keep the same set of settings.
Namespace Controls

    Public Class StartBar : Inherits Forms.Control

        ''' <summary>
        ''' One entry added by AddItem or AddSeparator; separators carry no MenuItem.
        ''' </summary>
        Private Class StartBarItem

            Public StartBarItemID As String

            Public MenuItem As Tools.MenuItem
            Public Separator As Boolean

            Public Sub New(ByVal _MenuItem As Tools.MenuItem, Optional ByVal _Separator As Boolean = False)
                StartBarItemID = System.Guid.NewGuid.ToString
                MenuItem = _MenuItem
                Separator = _Separator
            End Sub

            ''' <summary>
            ''' Separators always use the fixed key "StartBarSeparator", which CalculateOrginalRect
            ''' also passes to the skin to measure them; MenuItem is only read for non-separators,
            ''' because a separator's is Nothing.
            ''' </summary>
            Public ReadOnly Property IconKey As String
                Get
                    Dim result As String = ""
                    If (Me.Separator) Then
                        result = "StartBarSeparator"
                    Else
                        result = Me.MenuItem.m_PictureID
                    End If
                    Return result
                End Get
            End Property

        End Class

        Private m_EffectName As String = ""
        Private m_SubStyle As String = ""

        ''' <summary>
        ''' Logical content in display order; rect lists are rebuilt from it, never edited directly.
        ''' </summary>
        Private m_StartBarItems As List(Of StartBarItem) = New List(Of StartBarItem)
        ''' <summary>
        ''' Count of real items plus all virtual padding slots on both ends, so it equals the length
        ''' of both rect lists after CalculateOrginalRect.
        ''' </summary>
        Private m_ItemCount As Integer
        ''' <summary>
        ''' Invisible slots added on each side minus one; AddVirtualRect adds this many plus one per
        ''' side.
        ''' </summary>
        Private m_VirtualItemCount As Integer

        Private m_SmallIconSize As Integer = 24
        Private m_LargeIconSize As Integer = 32 '--- set to m_SmallIconSize for no magnification
        Private m_StartBarHeight As Integer = 50
        ''' <summary>
        ''' Y coordinate that the bottom edge of resting icons sits near; icons grow upward from it.
        ''' </summary>
        Private m_HorizonDistance As Integer = 38
        ''' <summary>
        ''' Horizontal gap used by every layout, width and hit-test formula in this class.
        ''' </summary>
        Private m_DistBetweenItems As Integer = 0

        ''' <summary>
        ''' Passed to the skin when drawing items and also turned into the extra lift above the
        ''' horizon line (see the row calculation in CalculateOrginalRect).
        ''' </summary>
        Private m_DistanceFromIconToEffect As Integer = 2

        ''' <summary>
        ''' Total row width with the pointer at the control's center and full magnification;
        ''' CalculateImageRect trims or pads the row toward it and CalculateBoard sizes the board
        ''' from it.
        ''' </summary>
        Private m_MaxWidth As Single = 0
        ''' <summary>
        ''' Horizontal pointer distance beyond which an icon keeps its resting size.
        ''' </summary>
        Private m_OuterRadius As Single = 80

        ''' <summary>
        ''' The animation fraction is m_CurrentStep / m_MaxStep, so 0 means resting size and 10 of
        ''' 10 means full magnification.
        ''' </summary>
        Private m_MaxStep As Integer = 10
        Private m_CurrentStep As Integer = 2

        ''' <summary>
        ''' Layout record for one slot; virtual slots have no MenuItem and are sized but never drawn
        ''' or hit.
        ''' </summary>
        Private Class ImageInfo

            Implements ICloneable

            Public MenuItem As Tools.MenuItem
            ''' <summary>
            ''' Must remain a field: CalculateImageRect adjusts Rect.X, Y, Width and Height in
            ''' place, which VB cannot do through a property returning the structure.
            ''' </summary>
            Public Rect As Rectangle
            Public IconKey As String = ""
            Public IsVirtual As Boolean = False
            Public Separator As Boolean = False

            ''' <summary>
            ''' Shallow copy: Rect is a structure and is copied, while MenuItem is shared with the
            ''' original.
            ''' </summary>
            Public Function Clone() As Object Implements ICloneable.Clone
                Return Me.MemberwiseClone()
            End Function

        End Class

        ''' <summary>
        ''' Both lists always have the same length and order, and each drawing entry starts as a
        ''' clone of the original at the same index; code indexes one list by the other's count.
        ''' </summary>
        Private m_OrginalInfoItems As List(Of ImageInfo) = New List(Of ImageInfo)
        Private m_DrawingInfoItems As List(Of ImageInfo) = New List(Of ImageInfo)

        ''' <summary>
        ''' Holds an entry from m_DrawingInfoItems, which OnRefresh finds by reference, so it is
        ''' stale once the lists are rebuilt.
        ''' </summary>
        Private m_HoverItem As ImageInfo
        Private m_PressedItem As ImageInfo
        Private m_MouseButtons As MouseButtons

        Private m_BoardRect As Rectangle

        Private m_Point As Point = New Point(0, 0)
        ''' <summary>
        ''' True while the bar is in the growing phase; flipping it decides which timer runs.
        ''' </summary>
        Private m_IsStartLeaveTimer As Boolean = False
        ''' <summary>
        ''' System.Timers timers; the constructor routes their Elapsed events through the
        ''' container's box so the handlers run on its thread.
        ''' </summary>
        Private m_HoverTimer As Timers.Timer = New Timers.Timer
        Private m_LeaveTimer As Timers.Timer = New Timers.Timer
        ''' <summary>
        ''' True while magnification is applied or being applied, so the shrinking branch only
        ''' starts once per exit.
        ''' </summary>
        Private m_RecountRect As Boolean = True
        Private m_Magnification As Boolean = True
        Private m_SmoothMagnitification As Boolean = True

        Private m_DrawBackground As Boolean = True
        Private m_DrawBoard As Boolean = True
        Private m_VerticalAlignment As Skin.VerticalAlignment = OblaTec.BW2Browser.Skin.VerticalAlignment.Bottom

        Public Sub New(ByVal Container As Forms.ControlContainer)
            MyBase.New(Container)

            Me.EditItemGUID = "5f6faf6d-36d0-40da-a0ee-acf6ce57af14"
            ' Must be above zero for OnSetLayoutStream to read the version number written by
            ' OnGetLayoutStream.
            Me.CustomLayoutVersion = 1

            m_HoverTimer.Interval = 10
            m_LeaveTimer.Interval = 10

            m_HoverTimer.SynchronizingObject = Me.Container.Box
            m_LeaveTimer.SynchronizingObject = Me.Container.Box

            AddHandler m_HoverTimer.Elapsed, AddressOf m_HoverTimer_Tick
            AddHandler m_LeaveTimer.Elapsed, AddressOf m_LeaveTimer_Tick

        End Sub

        ''' <summary>
        ''' Paints the background over the whole control, then the board, then each real item and
        ''' separator at its current drawing rect.
        ''' </summary>
        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)
            If m_DrawBackground = True Then
                Skin.ControlSkin.DrawStartBarBackground(Draw, New Rectangle(New Point(0, 0), Size), m_SubStyle)
            End If

            If m_DrawBoard = True Then
                Skin.ControlSkin.DrawStartBarBoard(Draw, m_BoardRect, m_SubStyle)
            End If

            Dim state As OblaTec.BW2Browser.Skin.ControlState
            For i As Integer = 0 To m_DrawingInfoItems.Count - 1
                ' Zero is the default state; only the entry held in m_HoverItem is drawn as Hover.
                state = 0
                If ((Not m_HoverItem Is Nothing) AndAlso (m_HoverItem.Equals(m_DrawingInfoItems.Item(i)))) Then
                    state = OblaTec.BW2Browser.Skin.ControlState.Hover
                End If

                ' Virtual padding slots take part in sizing and positioning but are never painted.
                If m_DrawingInfoItems.Item(i).IsVirtual = False Then
                    Skin.ControlSkin.DrawStartBarItem(Draw, m_DrawingInfoItems.Item(i).Rect, m_DistanceFromIconToEffect, m_DrawingInfoItems.Item(i).IconKey, m_LargeIconSize, m_EffectName, m_SubStyle, state, m_DrawingInfoItems.Item(i).Separator)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Publishes the same settings the layout stream saves; size and distance values get a
        ''' minimum of zero for the editor.
        ''' </summary>
        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
            EditItem.Properties("SmallIconSize").Value = m_SmallIconSize
            EditItem.Properties("SmallIconSize").MinValue = "0"
            EditItem.Properties("LargeIconSize").Value = m_LargeIconSize
            EditItem.Properties("LargeIconSize").MinValue = "0"
            EditItem.Properties("HorizonDistance").Value = m_HorizonDistance
            EditItem.Properties("HorizonDistance").MinValue = "0"
            EditItem.Properties("DistanceFromIconToEffect").Value = m_DistanceFromIconToEffect
            EditItem.Properties("DistanceFromIconToEffect").MinValue = "0"
            EditItem.Properties("Magnification").Value = m_Magnification
            EditItem.Properties("SmoothMagnitification").Value = m_SmoothMagnitification
            EditItem.Properties("DrawBoard").Value = m_DrawBoard
            EditItem.Properties("DrawBackground").Value = m_DrawBackground
            EditItem.Properties("EffectName").Value = m_EffectName
            EditItem.Properties("SubStyle").Value = m_SubStyle
            EditItem.Properties("VerticalAlignment").Value = CInt(m_VerticalAlignment)
        End Sub

        ''' <summary>
        ''' Assigns through the public properties so their range checks and recalculation apply;
        ''' NewValue is converted implicitly to each property's type.
        ''' </summary>
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
            Select Case Name
                Case "SmallIconSize"
                    SmallIconSize = NewValue
                Case "LargeIconSize"
                    LargeIconSize = NewValue
                Case "HorizonDistance"
                    HorizonDistance = NewValue
                Case "DistanceFromIconToEffect"
                    DistanceFromIconToEffect = NewValue
                Case "Magnification"
                    Magnification = NewValue
                Case "SmoothMagnitification"
                    SmoothMagnitification = NewValue
                Case "DrawBoard"
                    DrawBoard = NewValue
                Case "DrawBackground"
                    DrawBackground = NewValue
                Case "EffectName"
                    EffectName = NewValue
                Case "SubStyle"
                    SubStyleProperty = NewValue
                Case "VerticalAlignment"
                    VerticalAlignment = NewValue
            End Select
        End Sub

        ''' <summary>
        ''' Field order here is the file format; OnSetLayoutStream must read the same types in the
        ''' same order.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As IO.BinaryWriter)
            ' Int32 version number that the reader checks before reading the remaining fields.
            Writer.Write(1)
            Writer.Write(m_SmallIconSize)
            Writer.Write(m_LargeIconSize)
            Writer.Write(m_HorizonDistance)
            Writer.Write(m_DistanceFromIconToEffect)
            Writer.Write(m_Magnification)
            Writer.Write(m_SmoothMagnitification)
            Writer.Write(m_DrawBoard)
            Writer.Write(m_DrawBackground)
            Writer.Write(m_EffectName)
            Writer.Write(m_SubStyle)
            ' The alignment is stored as one byte, so its enum values must fit in 0 to 255.
            Writer.Write(CByte(m_VerticalAlignment))
        End Sub

        ''' <summary>
        ''' Assigns the fields directly, skipping property validation and UpdateAll; if the stored
        ''' version is zero, all settings keep their current values.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As IO.BinaryReader)
            Dim version As Integer
            If Me.CustomLayoutVersion > 0 Then
                version = Reader.ReadInt32
            End If

            If version > 0 Then
                m_SmallIconSize = Reader.ReadInt32()
                m_LargeIconSize = Reader.ReadInt32()
                m_HorizonDistance = Reader.ReadInt32()
                m_DistanceFromIconToEffect = Reader.ReadInt32()
                m_Magnification = Reader.ReadBoolean()
                m_SmoothMagnitification = Reader.ReadBoolean()
                m_DrawBoard = Reader.ReadBoolean()
                m_DrawBackground = Reader.ReadBoolean()
                m_EffectName = Reader.ReadString()
                m_SubStyle = Reader.ReadString
                m_VerticalAlignment = Reader.ReadByte
            End If

            Me.CustomLayoutVersion = 1

        End Sub

        ''' <summary>
        ''' Hover detection, tooltip and magnification all start from the pointer position.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
            Dim p As New Point(x, y)
            ScaleImage(p)
        End Sub

        ''' <summary>
        ''' Same shrink logic as the leaving branch of ScaleImage: animate down through the leave
        ''' timer, or drop straight to step 0 when smoothing is off.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave()
            m_HoverItem = Nothing
            If m_RecountRect = True Then
                m_RecountRect = False
                If m_SmoothMagnitification = True Then
                    If m_IsStartLeaveTimer = True Then
                        m_IsStartLeaveTimer = False
                        m_HoverTimer.[Stop]()
                        m_LeaveTimer.Start()
                    End If
                Else
                    m_CurrentStep = 0
                    CalculateImageRect(m_Point)
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)

            ' Remembers the entry under the pointer at press time for comparison on release.
            m_PressedItem = m_HoverItem
            m_MouseButtons = Buttons

        End Sub

        Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)

            If m_PressedItem IsNot Nothing Then
                If m_HoverItem IsNot Nothing Then
                    ' A click fires only when press and release land on the same entry reference,
                    ' so dragging from one icon to another does nothing.
                    If m_HoverItem Is m_PressedItem Then
                        m_HoverItem.MenuItem.Click()
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds resting rects and the board for the new size; m_MaxWidth is left as last
        ''' computed by UpdateAll.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef rPosition As System.Drawing.Point, ByRef rSize As System.Drawing.Size)
            If m_ItemCount > 0 Then
                CalculateOrginalRect()
                CalculateBoard()
                InvalidateDisplay()
            End If
        End Sub

        <Diagnostics.DebuggerStepThrough()> _
        Public Class StartBarItemClicked : Inherits Forms.ControlEventArg

            Private m_MenuItem As Tools.MenuItem
            Private m_MouseButton As MouseButtons

            Public Sub New(ByVal mi As Tools.MenuItem, ByVal mouseButton As MouseButtons)
                MyBase.New("StartBarItemClicked", Nothing)
                m_MenuItem = mi
                m_MouseButton = mouseButton
            End Sub

            Public ReadOnly Property MenuItem As Tools.MenuItem
                Get
                    Return m_MenuItem
                End Get
            End Property

            Public ReadOnly Property MouseButton As MouseButtons
                Get
                    Return m_MouseButton
                End Get
            End Property

        End Class


        <Diagnostics.DebuggerStepThrough()> _
        Public Class QueryToolTip : Inherits Forms.ControlEventArg
            Private m_Text As String
            Private m_MenuItem As Tools.MenuItem

            Public Sub New(ByVal _MenuItem As Tools.MenuItem)
                MyBase.New("QueryToolTip", Nothing)
                m_MenuItem = _MenuItem
            End Sub

            Public Property [Text] As String
                Get
                    Return (m_Text)
                End Get
                Set(Value As String)
                    m_Text = value
                End Set
            End Property

            Public ReadOnly Property MenuItem As Tools.MenuItem
                Get
                    Return m_MenuItem
                End Get
            End Property

        End Class

        Public Property EffectName As String
            Get
                Return m_EffectName
            End Get
            Set(ByVal value As String)
                If m_EffectName <> value Then
                    m_EffectName = value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Public Property SubStyleProperty As String
            Get
                Return m_SubStyle
            End Get
            Set(ByVal value As String)
                If m_SubStyle <> value Then
                    m_SubStyle = value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Public Property SmallIconSize As Integer
            Get
                Return m_SmallIconSize
            End Get
            Set(ByVal value As Integer)
                ' Values of zero or less are ignored.
                If (value > 0) Then
                    If (m_SmallIconSize <> value) Then
                        m_SmallIconSize = value
                        UpdateAll()
                        InvalidateDisplay()
                    End If
                End If
            End Set
        End Property

        Public Property LargeIconSize As Integer
            Get
                Return m_LargeIconSize
            End Get
            Set(ByVal value As Integer)
                ' Values smaller than the current small size are ignored, so set SmallIconSize
                ' first when shrinking both.
                If (value >= m_SmallIconSize) Then
                    If (m_LargeIconSize <> value) Then
                        m_LargeIconSize = value
                        UpdateAll()
                        InvalidateDisplay()
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property StartBarHeight As Integer
            Get
                Return m_StartBarHeight
            End Get
        End Property

        Public Property HorizonDistance As Integer
            Get
                Return m_HorizonDistance
            End Get
            Set(ByVal value As Integer)
                ' Accepted only from 0 up to the control's current height.
                If (value >= 0) Then
                    If (value <= (Me.Size.Height)) Then
                        If (m_HorizonDistance <> value) Then
                            m_HorizonDistance = value
                            UpdateAll()
                            InvalidateDisplay()
                        End If
                    End If
                End If
            End Set
        End Property

        Public Property DistanceFromIconToEffect As Integer
            Get
                Return m_DistanceFromIconToEffect
            End Get
            Set(ByVal value As Integer)
                If (value >= 0) Then
                    If (m_DistanceFromIconToEffect <> value) Then
                        m_DistanceFromIconToEffect = value
                        UpdateAll()
                        InvalidateDisplay()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Takes effect on the next mouse move; no recalculation or repaint happens here.
        ''' </summary>
        Public Property Magnification As Boolean
            Get
                Return m_Magnification
            End Get
            Set(ByVal value As Boolean)
                If (m_Magnification <> value) Then
                    m_Magnification = value
                End If
            End Set
        End Property

        Public Property SmoothMagnitification As Boolean
            Get
                Return m_SmoothMagnitification
            End Get
            Set(ByVal value As Boolean)
                If (m_SmoothMagnitification <> value) Then
                    m_SmoothMagnitification = value
                End If
            End Set
        End Property

        Public Property DrawBoard As Boolean
            Get
                Return m_DrawBoard
            End Get
            Set(ByVal value As Boolean)
                If (m_DrawBoard <> value) Then
                    m_DrawBoard = value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Public Property DrawBackground As Boolean
            Get
                Return m_DrawBackground
            End Get
            Set(ByVal value As Boolean)
                If (m_DrawBackground <> value) Then
                    m_DrawBackground = value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Public Property VerticalAlignment As Skin.VerticalAlignment
            Get
                Return m_VerticalAlignment
            End Get
            Set(ByVal value As Skin.VerticalAlignment)
                If (m_VerticalAlignment <> value) Then
                    m_VerticalAlignment = value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each call rebuilds the whole layout through UpdateAll.
        ''' </summary>
        Public Sub AddItem(ByVal Item As Tools.MenuItem)
            Dim sbItem As StartBarItem = New StartBarItem(Item, False)
            m_StartBarItems.Add(sbItem)
            UpdateAll()
        End Sub

        Public Sub AddSeparator()
            Dim sbItem As StartBarItem = New StartBarItem(Nothing, True)
            m_StartBarItems.Add(sbItem)
            UpdateAll()
        End Sub

        ''' <summary>
        ''' Empties the item list and count only; rect lists and hover state remain until the next
        ''' UpdateAll or Clear.
        ''' </summary>
        Public Sub NewItem()
            m_StartBarItems.Clear()
            m_ItemCount = 0
        End Sub

        ''' <summary>
        ''' Resets everything to an empty bar without recalculating; m_ItemCount of zero keeps
        ''' OnResize and CalculateImageRect from touching the empty lists.
        ''' </summary>
        Public Sub Clear(Optional ByVal RemoveItems As Boolean = False)
            m_StartBarItems.Clear()
            m_ItemCount = 0
            m_OrginalInfoItems.Clear()
            m_DrawingInfoItems.Clear()
            m_HoverItem = Nothing
            m_PressedItem = Nothing
            InvalidateDisplay()
        End Sub

        Public Sub FillFromTBActions()

            Clear()

            ' A Nothing entry in the action list is turned into a separator.
            For Each tbmi As Tools.MenuItem In Container.BusinessItem.GetTBActionMenuItems()
                If (tbmi Is Nothing) Then
                    AddSeparator()
                Else
                    AddItem(tbmi)
                End If
            Next

        End Sub

        Public Sub FillFromStartItem()

            Clear()

            For Each tbmi As Tools.MenuItem In Application.StartItem.GetTBActionMenuItems()
                If (tbmi Is Nothing) Then
                    AddSeparator()
                Else
                    AddItem(tbmi)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Picks the tooltip text (tooltip text first, then caption), lets handlers of the
        ''' QueryToolTip event change it or mark it handled, and shows it only if unhandled and not
        ''' empty; any exception is swallowed.
        ''' </summary>
        Private Sub ShowToolTip(ByVal mi As Tools.MenuItem)
            Try
                Dim qc As New QueryToolTip(mi)
                If (mi.m_CurrentToolTipText <> "") Then
                    qc.Text = mi.m_CurrentToolTipText
                ElseIf (mi.CurrentCaption <> "") Then
                    qc.Text = mi.CurrentCaption
                End If
                Container.RaiseControlEvent(Me, qc)
                If (qc.Handled = False AndAlso String.IsNullOrEmpty(qc.Text) = False) Then
                    Container.ToolTipTextActivate(qc.Text)
                End If
            Catch ex As Exception

            End Try
        End Sub

        Private Sub UpdateAll()
            ' The Single result is converted to Integer with banker's rounding: 80 / 24 = 3.33
            ' gives 3, and 80 / 32 = 2.5 gives 2.
            m_VirtualItemCount = m_OuterRadius / (m_SmallIconSize + m_DistBetweenItems)
            ' The extra 2 matches the one additional slot per side that AddVirtualRect's inclusive
            ' loop creates; 5 items with 3 virtuals give 13.
            m_ItemCount = m_StartBarItems.Count + 2 * m_VirtualItemCount + 2
            CalculateOrginalRect()
            ' Measures the magnified width as if the pointer were at the horizontal center.
            m_MaxWidth = CalculateMaxWidth(Me.Size.Width / 2)
            CalculateBoard()
        End Sub

        ''' <summary>
        ''' Appends resting-size invisible slots at posX and advances posX by reference, so the
        ''' caller continues placing items after them.
        ''' </summary>
        Private Sub AddVirtualRect(ByRef posX As Integer)
            Dim vir As ImageInfo
            ' Inclusive bound: adds m_VirtualItemCount + 1 slots.
            For i As Integer = 0 To m_VirtualItemCount
                vir = New ImageInfo
                ' Lift above the horizon: half the distance rounded away from zero, plus one for
                ' nonzero even values; 2 gives 2, 3 gives 2, 4 gives 3, 0 gives 0.
                Dim row As Integer = Math.Round(m_DistanceFromIconToEffect / 2, MidpointRounding.AwayFromZero)
                If (m_DistanceFromIconToEffect <> 0 AndAlso m_DistanceFromIconToEffect Mod 2 = 0) Then
                    row += 1
                End If
                vir.Rect = New Rectangle(posX, m_HorizonDistance - row - m_SmallIconSize, m_SmallIconSize, m_SmallIconSize)
                vir.IsVirtual = True
                posX += m_SmallIconSize + m_DistBetweenItems

                m_OrginalInfoItems.Add(vir)
                m_DrawingInfoItems.Add(DirectCast(vir.Clone(), ImageInfo))
            Next
        End Sub

        ''' <summary>
        ''' Builds the board rectangle centered horizontally and bottom-aligned, sized from the
        ''' skin's board piece height.
        ''' </summary>
        Private Sub CalculateBoard()
            Dim boardPaddingLeft As Integer = 20
            Dim boardPaddingRight As Integer = 20

            Dim boardCenterX As Integer = Math.Round(Me.Size.Width / 2)

            Dim boardWidth As Integer = Math.Round(m_MaxWidth)
            ' Starts from m_MaxWidth, removes the current width of every virtual slot and adds one
            ' gap per real item, then adds 20 pixels of padding each side.
            For i As Integer = 0 To m_DrawingInfoItems.Count - 1
                If m_DrawingInfoItems(i).IsVirtual Then
                    boardWidth -= m_DrawingInfoItems(i).Rect.Width
                End If
                If Not m_DrawingInfoItems(i).IsVirtual Then
                    boardWidth += m_DistBetweenItems
                End If
            Next

            boardWidth += (boardPaddingLeft + boardPaddingRight)
            Dim boardHeight As Integer = Skin.ControlSkin.GetStartBarItemMeasure("StartBarBoardC").Height

            m_BoardRect = New Rectangle(boardCenterX - boardWidth / 2, Me.Size.Height - boardHeight, boardWidth, boardHeight)
        End Sub

        ''' <summary>
        ''' Lays out all slots at small size, centered on the control: virtual slots, real items,
        ''' virtual slots, refilling both parallel lists.
        ''' </summary>
        Private Sub CalculateOrginalRect()

            Dim width As Integer = m_SmallIconSize
            Dim bounds As Size = Me.Size

            If m_ItemCount > 0 Then
                Dim posX As Integer = 0
                ' Centering assumes every slot is m_SmallIconSize wide; with 10 slots, width 24
                ' and no gap, n = 5 and posX = center - 120.
                If (m_ItemCount Mod 2 = 0) Then
                    Dim n As Integer = Math.Round(m_ItemCount / 2)
                    posX = Math.Round(bounds.Width / 2) - ((n - 1) * m_DistBetweenItems + Math.Round(m_DistBetweenItems / 2) + n * width)
                Else
                    Dim n As Integer = Math.Round((m_ItemCount - 1) / 2)
                    posX = Math.Round(bounds.Width / 2 - (width / 2 + n * width + n * m_DistBetweenItems))
                End If

                m_OrginalInfoItems.Clear()
                m_DrawingInfoItems.Clear()

                AddVirtualRect(posX)

                Dim ori As ImageInfo
                For i As Integer = 0 To m_StartBarItems.Count - 1
                    ori = New ImageInfo
                    ori.MenuItem = m_StartBarItems.Item(i).MenuItem
                    ori.IconKey = m_StartBarItems.Item(i).IconKey


                    ' Separators keep their skin-measured size and sit on the control's bottom
                    ' edge instead of the horizon line.
                    If (m_StartBarItems(i).Separator) Then
                        ori.Separator = m_StartBarItems(i).Separator
                        Dim size As Size = Skin.ControlSkin.GetStartBarItemMeasure(m_StartBarItems.Item(i).IconKey)
                        ori.Rect = New Rectangle(New Point(posX, Me.Size.Height - size.Height), size)
                        posX += size.Width + m_DistBetweenItems
                    Else
                        Dim row As Integer = Math.Round(m_DistanceFromIconToEffect / 2, MidpointRounding.AwayFromZero)
                        If (m_DistanceFromIconToEffect <> 0 AndAlso m_DistanceFromIconToEffect Mod 2 = 0) Then
                            row += 1
                        End If
                        ' Resting icon bottom is row pixels above the horizon; with the defaults
                        ' its top is 38 - 2 - 24 = 12.
                        ori.Rect = New Rectangle(posX, m_HorizonDistance - row - width, width, width)
                        posX += width + m_DistBetweenItems
                    End If
                    m_OrginalInfoItems.Add(ori)
                    m_DrawingInfoItems.Add(DirectCast(ori.Clone(), ImageInfo))

                Next

                AddVirtualRect(posX)

            End If
        End Sub

        ''' <summary>
        ''' Recomputes the drawing rects for pointer position p at the current animation step,
        ''' keeping bottoms anchored, then re-chains X positions so the row stays contiguous.
        ''' </summary>
        Private Sub CalculateImageRect(ByVal p As Point)
            Dim innerRadius As Integer = Math.Round(m_SmallIconSize / 2)
            Dim step_float As Single = m_CurrentStep / m_MaxStep
            Dim rect As Rectangle
            Dim index As Integer = 0
            Dim separatorIncreaseWidth As Single = 0
            Dim normalIncreaseWidth As Single = 0

            For i As Integer = 0 To m_ItemCount - 1
                rect = m_OrginalInfoItems(i).Rect
                Dim middleImagePosX As Single = rect.X + rect.Width / 2
                Dim distance As Single = Math.Abs(p.X - middleImagePosX)

                ' Within half an icon of the pointer an icon gets the full size difference scaled
                ' by the step; 24 to 32 at step 5 of 10 adds 4 pixels.
                If (distance <= innerRadius) Then
                    Dim increase As Integer = (m_LargeIconSize - m_SmallIconSize) * step_float
                    If (m_OrginalInfoItems(i).Separator = False) Then
                        m_DrawingInfoItems(i).Rect = New Rectangle(rect.X, rect.Y - increase, rect.Width + increase, rect.Height + increase)
                        normalIncreaseWidth += increase
                    Else
                        ' A separator does not grow itself; its share is saved and spread over
                        ' neighbouring icons below, and index keeps the last separator that grew.
                        separatorIncreaseWidth += increase
                        index = i
                    End If
                ElseIf (distance <= m_OuterRadius) Then
                    ' Between the inner and outer radius growth falls off linearly; at 46 pixels
                    ' with inner 12 and outer 80 the scale is 0.5, so 4 pixels at full step.
                    Dim increase As Single = (m_LargeIconSize - m_SmallIconSize) * CalculateScale(p.X, middleImagePosX, innerRadius) * step_float
                    If (m_OrginalInfoItems(i).Separator = False) Then
                        m_DrawingInfoItems(i).Rect = New Rectangle(rect.X, rect.Y - increase, rect.Width + increase, rect.Height + increase)
                        normalIncreaseWidth += increase
                    Else
                        separatorIncreaseWidth += increase
                        index = i
                    End If
                Else
                    ' Slots out of range snap back to their resting rect.
                    m_DrawingInfoItems(i).Rect = m_OrginalInfoItems(i).Rect
                End If
            Next

            ' Gives the separator's growth one pixel at a time to non-separator icons still under
            ' full size: the lower half to the left of the separator, the rest to its right; 5
            ' pixels split as 2 and 3, and any remainder left without eligible icons is dropped.
            If (separatorIncreaseWidth > 0) Then
                normalIncreaseWidth += separatorIncreaseWidth
                Dim increaseFirstPart As Integer = Math.Floor(separatorIncreaseWidth / 2)
                Dim increaseLastPart As Integer = separatorIncreaseWidth - increaseFirstPart
                For j As Integer = index To 0 Step -1
                    If (increaseFirstPart > 0) Then
                        If (m_DrawingInfoItems(j).Separator = False AndAlso m_DrawingInfoItems(j).Rect.Width < m_LargeIconSize) Then
                            m_DrawingInfoItems(j).Rect.Y -= 1
                            m_DrawingInfoItems(j).Rect.Width += 1
                            m_DrawingInfoItems(j).Rect.Height += 1
                            increaseFirstPart -= 1
                        End If
                    Else
                        Exit For
                    End If

                Next
                For k As Integer = index + 1 To m_ItemCount - 1
                    If (increaseLastPart > 0) Then
                        If (m_DrawingInfoItems(k).Separator = False AndAlso m_DrawingInfoItems(k).Rect.Width < m_LargeIconSize) Then
                            m_DrawingInfoItems(k).Rect.Y -= 1
                            m_DrawingInfoItems(k).Rect.Width += 1
                            m_DrawingInfoItems(k).Rect.Height += 1
                            increaseLastPart -= 1
                        End If
                    Else
                        Exit For
                    End If
                Next
            End If

            ' Half of all growth, used to shift the row's first slot left so the growth spreads to
            ' both sides.
            Dim deltaX As Single = normalIncreaseWidth / 2

            Dim width As Integer = CalculateWidth()
            ' Only at full step, pads or trims enlarged icons one pixel each so the summed width
            ' matches m_MaxWidth; a total of 305 against 308 gives one more pixel to each of the
            ' three rightmost enlarged icons.
            If (width < m_MaxWidth AndAlso step_float = 1) Then
                Dim temp As Integer = m_MaxWidth - width
                For j As Integer = m_ItemCount - 1 To 0 Step -1
                    If (m_DrawingInfoItems(j).Rect.Width > m_SmallIconSize) Then
                        m_DrawingInfoItems(j).Rect.Y -= 1
                        m_DrawingInfoItems(j).Rect.Width += 1
                        m_DrawingInfoItems(j).Rect.Height += 1
                        temp -= 1
                    End If
                    If (temp = 0) Then
                        Exit For
                    End If
                Next
            ElseIf (width > m_MaxWidth AndAlso step_float = 1) Then
                Dim temp As Integer = width - m_MaxWidth
                For j As Integer = 0 To m_ItemCount - 1
                    If (m_DrawingInfoItems(j).Rect.Width > m_SmallIconSize) Then
                        m_DrawingInfoItems(j).Rect.Y += 1
                        m_DrawingInfoItems(j).Rect.Width -= 1
                        m_DrawingInfoItems(j).Rect.Height -= 1
                        temp -= 1
                    End If
                    If (temp = 0) Then
                        Exit For
                    End If
                Next
            End If

            ' Each slot starts at the previous slot's right edge plus the gap, so size changes
            ' push later icons along.
            For i As Integer = 0 To m_ItemCount - 1
                rect = m_OrginalInfoItems(i).Rect
                If (i = 0) Then
                    m_DrawingInfoItems(i).Rect.X = rect.X - deltaX
                Else
                    m_DrawingInfoItems(i).Rect.X = m_DrawingInfoItems(i - 1).Rect.Right + m_DistBetweenItems
                End If
            Next
            InvalidateDisplay()
        End Sub

        ''' <summary>
        ''' Updates hover first, then chooses between an immediate recalculation and the
        ''' timer-driven animation for growing or shrinking.
        ''' </summary>
        Private Sub ScaleImage(ByVal p As Point)
            Dim isMouseOverItem As Boolean = Me.IsMouseOverItem(p)
            If (m_Magnification = True) Then
                If (isMouseOverItem = True) Then
                    m_RecountRect = True
                    m_Point = p
                    If (m_SmoothMagnitification = True) Then
                        ' The first move onto the items starts the grow animation; later moves
                        ' recalculate around the new point at whatever step has been reached.
                        If (m_IsStartLeaveTimer = False) Then
                            m_IsStartLeaveTimer = True
                            m_LeaveTimer.[Stop]()
                            m_HoverTimer.Start()
                        Else
                            CalculateImageRect(p)
                        End If
                    Else
                        ' Without smoothing the bar jumps straight to full magnification.
                        m_CurrentStep = m_MaxStep
                        CalculateImageRect(p)
                    End If
                ElseIf (m_RecountRect = True) Then
                    m_RecountRect = False
                    If (m_SmoothMagnitification = True) Then
                        If (m_IsStartLeaveTimer = True) Then
                            m_IsStartLeaveTimer = False
                            m_HoverTimer.[Stop]()
                            m_LeaveTimer.Start()
                        End If
                    Else
                        m_CurrentStep = 0
                        CalculateImageRect(p)
                    End If
                End If
            Else
                ' Magnification off: only the hover highlight may have changed, so just repaint.
                InvalidateDisplay()
            End If
        End Sub

        ''' <summary>
        ''' Advances one step per tick around the last stored point and stops itself at m_MaxStep,
        ''' so growth takes about ten ticks.
        ''' </summary>
        Private Sub m_HoverTimer_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
            m_RecountRect = True
            If (m_CurrentStep < m_MaxStep) Then
                m_CurrentStep += 1
                CalculateImageRect(m_Point)
            Else
                m_HoverTimer.[Stop]()
            End If
        End Sub

        ''' <summary>
        ''' Steps back toward zero around the last point over the items; at zero it resets that
        ''' point and stops.
        ''' </summary>
        Private Sub m_LeaveTimer_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
            m_RecountRect = True
            If (m_CurrentStep > 0) Then
                m_CurrentStep -= 1
                CalculateImageRect(m_Point)
            Else
                m_Point = New Point(0, 0)
                m_LeaveTimer.[Stop]()
            End If
        End Sub

        ''' <summary>
        ''' Returns 1 at the inner radius falling to 0 at the outer radius; values outside that band
        ''' are not clamped, so callers only use it in between.
        ''' </summary>
        Private Function CalculateScale(ByVal posX As Integer, ByVal middleImagePosX As Single, ByVal innerRadius As Integer) As Single
            Dim distance As Single = Math.Abs(posX - middleImagePosX)
            Return (1 - (distance - innerRadius) / (m_OuterRadius - innerRadius))
        End Function

        ''' <summary>
        ''' Sums widths of every drawing slot, virtual ones included.
        ''' </summary>
        Private Function CalculateWidth() As Integer
            Dim width As Integer = 0
            For i As Integer = 0 To m_ItemCount - 1
                width += m_DrawingInfoItems(i).Rect.Width
            Next
            Return width
        End Function

        ''' <summary>
        ''' Same size rules as CalculateImageRect at full step, but for a pointer at posX and
        ''' without separator redistribution or width correction.
        ''' </summary>
        Private Function CalculateMaxWidth(ByVal posX As Integer) As Single
            Dim formSize As Size = Me.Size
            Dim innerRadius As Integer = Math.Round(m_SmallIconSize / 2)
            Dim width As Single = 0
            Dim rect As Rectangle
            For i As Integer = 0 To m_ItemCount - 1
                rect = m_OrginalInfoItems(i).Rect
                Dim middleImagePosX As Single = rect.X + rect.Width / 2
                Dim distance As Single = Math.Abs(posX - middleImagePosX)

                If (distance <= innerRadius) Then
                    width += m_LargeIconSize
                ElseIf (distance <= m_OuterRadius) Then
                    Dim increase As Integer = (m_LargeIconSize - m_SmallIconSize) * CalculateScale(posX, middleImagePosX, innerRadius)
                    width += rect.Width + increase
                Else
                    width += rect.Width
                End If
            Next
            Return width
        End Function

        ''' <summary>
        ''' Sets the hovered entry and tooltip from p, then reports whether p.X lies within the real
        ''' items' resting span; only the X coordinate is tested.
        ''' </summary>
        Private Function IsMouseOverItem(ByVal p As Point) As Boolean
            Dim result As Boolean = False
            Dim hitItem As ImageInfo = Nothing
            Dim firstNonVirtualX As Boolean = False
            Dim firstNonVirtualRect As Rectangle
            Dim itemsWidth As Integer = 0
            For i As Integer = 0 To m_DrawingInfoItems.Count - 1
                Dim rect As Rectangle = m_OrginalInfoItems(i).Rect
                ' Hit testing uses resting rects, so magnified icons are hit where they would
                ' rest; separators and virtual slots can never be hovered.
                If (p.X >= rect.X AndAlso p.X <= (rect.X + rect.Width) AndAlso m_OrginalInfoItems(i).Separator = False AndAlso m_OrginalInfoItems(i).IsVirtual = False) Then
                    hitItem = m_DrawingInfoItems(i)
                End If
                If (m_DrawingInfoItems(i).IsVirtual = False AndAlso firstNonVirtualX = False) Then
                    firstNonVirtualX = True
                    firstNonVirtualRect = rect
                End If
                If (m_DrawingInfoItems(i).IsVirtual = False) Then
                    itemsWidth += rect.Width
                End If
            Next

            ' The name is inverted: the value is True when the hovered entry has not changed, so
            ' the tooltip only updates on a change.
            Dim change As Boolean = (hitItem Is m_HoverItem)
            m_HoverItem = hitItem
            If (change = False) Then
                'tell the tooltip that we are now on a new item
                If (Not m_HoverItem Is Nothing) Then
                    ShowToolTip(m_HoverItem.MenuItem)
                Else
                    Container.ToolTipTextDeActivate()
                End If
            End If

            ' Right end of the resting real-item span: their summed widths plus one gap fewer than
            ' the item count; three 24-pixel items from x = 100 with no gap end at 172. With no
            ' real items the default empty rectangle is used instead.
            Dim w As Integer = itemsWidth + (firstNonVirtualRect.X + ((m_ItemCount - 2 * m_VirtualItemCount - 3) * m_DistBetweenItems))
            If (p.X >= firstNonVirtualRect.X AndAlso p.X <= w) Then
                result = True
            End If
            Return result
        End Function

    End Class

End Namespace
