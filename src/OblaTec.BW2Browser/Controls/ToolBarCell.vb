' Keeps one toolbar cell's row of drawable item bodies (BarBody and its typed variants) in step
' with a MenuBar layout and with the owning MenuItem. The Add methods build a body for each
' MenuItem through CreateBarBody, store it in m_Items and then pass the item on to m_Layout. When
' m_Layout raises Changed outside an add, m_Items is rebuilt from the layout's own item list. The
' layout's clicks are passed on to the bar. Visual property setters and layout changes call back
' into the bar so it can rearrange.
Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Workspaces

Namespace Controls


#Region " ToolBar Cell "

    ''' <summary>
    ''' ToolBar Cell: a set of items that are grouped into a cell.
    ''' </summary>
    Public Class ToolBarCell : Implements IDisposable

        ''' <summary>
        ''' Owning bar, used to build bodies, forward clicks and request Rearrange or Arrange after
        ''' changes.
        ''' </summary>
        Friend m_Bar As SimpleToolBar
        Friend m_CellIndex As Integer

        ''' <summary>
        ''' Layout whose item list drives m_Layout_Changed; WithEvents wires that handler through
        ''' its Handles clause.
        ''' </summary>
        Friend WithEvents m_Layout As MenuBar
        ''' <summary>
        ''' Number of slots added to m_Items each time it runs out of room.
        ''' </summary>
        Private m_OverHead As Integer = 5
        ''' <summary>
        ''' Item bodies in display order; only the first m_ItemCount slots are in use, and a slot
        ''' can hold Nothing when a Nothing item was added.
        ''' </summary>
        Friend m_Items() As BarBody = {}
        Friend m_ItemCount As Integer

        ''' <summary>
        ''' Owning item; Add registers new items with it so its children match the cell.
        ''' </summary>
        Friend m_MyItem As MenuItem

        Protected m_WrapToolbarRow As Boolean = False

        Friend m_ToolBarCellStyle As ToolBarCellStyle = ToolBarCellStyle.ToolbarGrip
        Private m_Size As Integer = 100, m_IsVertical As Boolean
        ''' <summary>
        ''' Set for the duration of AddToLayout and Add so that layout Changed events raised by
        ''' those adds don't rebuild m_Items.
        ''' </summary>
        Private m_Adding As Boolean
        Private m_visible As Boolean = True
        Private m_RightAligned As Boolean = False

        Private m_backcolor As Color = Color.Transparent

        ''' <summary>
        ''' Subscribes to the layout's OnClick so clicks reach the bar through m_LayoutOnClick.
        ''' </summary>
        Friend Sub New(ByVal Bar As SimpleToolBar, ByVal Item As MenuItem, ByVal Layout As MenuBar)
            m_Bar = Bar
            m_MyItem = Item
            m_Layout = Layout
            AddHandler m_Layout.OnClick, AddressOf m_LayoutOnClick
        End Sub

        ''' <summary>
        ''' Disposes every stored body across the full array, including spare slots, then drops the
        ''' bar and layout references.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose

            For Pos As Integer = 0 To m_Items.GetUpperBound(0)
                If Not (m_Items(Pos) Is Nothing) Then
                    m_Items(Pos).Dispose()
                    m_Items(Pos) = Nothing
                End If
            Next

            m_Bar = Nothing
            m_Layout = Nothing
        End Sub

        ''' <summary>
        ''' Disposes each body, empties the layout and asks the bar to arrange again.
        ''' </summary>
        Public Sub Clear()

            For Pos As Integer = 0 To m_Items.GetUpperBound(0)
                If Not (m_Items(Pos) Is Nothing) Then
                    m_Items(Pos).Dispose()
                    m_Items(Pos) = Nothing
                End If
            Next

            m_Layout.Clear()
            m_Bar.Arrange()

        End Sub

        ''' <summary>
        ''' Appends an item body and adds the item to the layout, but unlike Add it doesn't register
        ''' the item with m_MyItem.
        ''' </summary>
        Public Sub AddToLayout(ByVal Item As MenuItem, Optional ByVal ShowCaption As Boolean = False)

            Try
                m_Adding = True

                ' Grows when the upper bound isn't above the count. Starting from an empty array
                ' (upper bound -1) the first call makes 5 slots (0..4); when the count reaches 4
                ' the array grows to upper bound 9. After growth, slot m_ItemCount is always
                ' valid.
                If Not (m_Items.GetUpperBound(0) > m_ItemCount) Then
                    ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
                End If

                ' A Nothing item is dropped when the cell is empty or the previous entry is
                ' already Nothing, so there are no leading or back-to-back Nothing entries; the
                ' early Return also skips the layout add, and Finally still clears m_Adding.
                If Item Is Nothing Then
                    If (m_ItemCount = 0) OrElse (m_Items(m_ItemCount - 1) Is Nothing) Then
                        Return
                    End If
                End If

                m_Items(m_ItemCount) = CreateBarBody(Item, ShowCaption)
                m_ItemCount += 1

                m_Layout.Add(Item)
            Finally
                m_Adding = False
            End Try

        End Sub

        ''' <summary>
        ''' Same as AddToLayout without a caption, and also adds the item to m_MyItem when its key
        ''' isn't there yet, skipping duplicate keys.
        ''' </summary>
        Public Sub Add(ByVal Item As MenuItem)

            Try
                m_Adding = True

                If Not (m_Items.GetUpperBound(0) > m_ItemCount) Then
                    ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
                End If

                If Item Is Nothing Then
                    If (m_ItemCount = 0) OrElse (m_Items(m_ItemCount - 1) Is Nothing) Then
                        Return
                    End If
                End If

                m_Items(m_ItemCount) = CreateBarBody(Item)
                m_ItemCount += 1

                If Item IsNot Nothing Then
                    If (m_MyItem.KeyExists(Item.Key) = False) Then
                        m_MyItem.AddItem(Item)
                    End If
                End If

                m_Layout.Add(Item)
            Finally
                m_Adding = False
            End Try

        End Sub

        ''' <summary>
        ''' Rebuilds m_Items with exactly one more slot and places the new body at Position.
        ''' Position may equal m_ItemCount to append; anything larger throws. Because m_Adding isn't
        ''' set here, any Changed event raised by m_Layout.AddAtPosition is handled by
        ''' m_Layout_Changed, which rebuilds the bodies from the layout.
        ''' </summary>
        Public Sub AddAtPosition(ByVal Item As MenuItem, ByVal Position As Integer, Optional ByVal ShowCaption As Boolean = False)

            If Position > m_ItemCount Then
                Throw New ArgumentException("position out of range")
            End If

            Dim NewItems(m_ItemCount) As BarBody
            Dim Pos, I As Integer

            ' With 3 items and Position 1: I=0 copies to slot 0; I=1 finds Pos=1, writes the new
            ' body to slot 1 and the old item to slot 2; I=2 copies to slot 3, giving a count of
            ' 4.
            For I = 0 To m_ItemCount - 1

                If (Pos = Position) Then
                    NewItems(Pos) = CreateBarBody(Item, ShowCaption)
                    Pos += 1
                    NewItems(Pos) = m_Items(I)
                    Pos += 1
                Else
                    NewItems(Pos) = m_Items(I)
                    Pos += 1
                End If

            Next

            ' Covers Position = m_ItemCount, including an empty cell, where the loop never reaches
            ' the insert point.
            If (Pos = Position) Then
                NewItems(Pos) = CreateBarBody(Item, ShowCaption)
                Pos += 1
            End If

            m_Items = NewItems
            m_ItemCount = Pos

            m_Layout.AddAtPosition(Item, Position)

        End Sub

        ''' <summary>
        ''' Picks the body type from the item's runtime type, checked in the order listed. Any other
        ''' non-Nothing item gets a plain BarBody, and Nothing yields Nothing, so the caller stores
        ''' a Nothing entry.
        ''' </summary>
        Private Function CreateBarBody(ByVal item As MenuItem, Optional ByVal ShowCaption As Boolean = False) As BarBody

            Dim NewItem As BarBody

            If TypeOf (item) Is InfoMenuItem Then
                NewItem = New InfoBody(CType(item, InfoMenuItem), m_Bar)
            ElseIf TypeOf (item) Is ListMenuItem Then
                NewItem = New DropDownBody(CType(item, ListMenuItem), m_Bar)
            ElseIf TypeOf (item) Is ProgressMenuItem Then
                NewItem = New ProgressBody(CType(item, ProgressMenuItem), m_Bar)
            ElseIf TypeOf (item) Is InputMenuItem Then
                NewItem = New InputBody(CType(item, InputMenuItem), m_Bar)
            ElseIf TypeOf (item) Is DropDownButtonMenuItem Then
                NewItem = New DropDownButtonBody(CType(item, DropDownButtonMenuItem), m_Bar)
            ElseIf TypeOf (item) Is MenuButtonMenuItem Then
                NewItem = New MenuButtonBody(CType(item, MenuButtonMenuItem), m_Bar)
            ElseIf TypeOf (item) Is DatePickerMenuItem Then
                NewItem = New DatePickerBody(CType(item, DatePickerMenuItem), m_Bar)
            ElseIf TypeOf (item) Is ColorPickerMenuItem Then
                NewItem = New ColorPickerBody(CType(item, ColorPickerMenuItem), m_Bar)
            ElseIf item IsNot Nothing Then
                NewItem = New BarBody(item, m_Bar)
            Else
                NewItem = Nothing
            End If

            If NewItem IsNot Nothing Then
                NewItem.m_DrawCaption = ShowCaption
            End If

            Return NewItem

        End Function

        ''' <summary>
        ''' Exact match on m_Key over the used slots; returns Nothing when no body matches.
        ''' </summary>
        Friend Function GetItemByKey(ByVal Key As String) As BarBody

            For I As Integer = 0 To m_ItemCount - 1

                If (m_Items(I) IsNot Nothing) AndAlso (m_Items(I).Item.m_Key = Key) Then
                    Return m_Items(I)
                End If

            Next

        End Function

        ''' <summary>
        ''' Returns the default Point (0,0) when no body has the key.
        ''' </summary>
        Public Function GetItemLocation(ByVal Key As String) As System.Drawing.Point

            Dim Body As BarBody = GetItemByKey(Key)

            If (Body IsNot Nothing) Then
                Return Body.Position
            End If

        End Function

        ''' <summary>
        ''' Lets each body measure itself, then sums widths, or heights when vertical, into m_Size;
        ''' Nothing entries add zero.
        ''' </summary>
        Public Sub SetSize(ByVal Draw As Drawing, ByVal MaxSize As Size)

            m_Size = 0

            For I As Integer = 0 To m_ItemCount - 1

                Dim Item As BarBody = m_Items(I)

                If Item IsNot Nothing Then

                    Item.SetSize(Draw, MaxSize)

                    If (Not m_IsVertical) Then
                        m_Size += Item.m_Size.Width
                    Else
                        m_Size += Item.m_Size.Height
                    End If

                End If

            Next

        End Sub

        Private Sub m_LayoutOnClick(ByVal sender As MenuItem, ByVal Button As MouseButtons)
            m_Bar.RaiseClick(sender, Button)
        End Sub

        ''' <summary>
        ''' Rebuilds every body from the layout's current items and keeps each one's caption setting
        ''' by matching keys against the old bodies. If more than one old body shares a key, the
        ''' last one wins. The new array has no spare slots, so the next add grows it.
        ''' </summary>
        Private Sub m_Layout_Changed() Handles m_Layout.Changed
            If Not (m_Adding) Then

                Dim Items(m_Layout.m_ItemCount - 1) As BarBody

                For I As Integer = 0 To m_Layout.m_ItemCount - 1

                    Dim DrawCaption As Boolean = False

                    If m_Layout.m_Items(I) IsNot Nothing Then
                        For Pos As Integer = 0 To m_ItemCount - 1
                            If (m_Items(Pos) IsNot Nothing) AndAlso (m_Items(Pos).Item.Key = m_Layout.m_Items(I).Key) Then
                                DrawCaption = m_Items(Pos).m_DrawCaption
                            End If
                        Next
                    End If

                    Items(I) = CreateBarBody(m_Layout.m_Items(I), DrawCaption)
                Next

                m_Items = Items
                m_ItemCount = m_Layout.m_ItemCount

                m_Bar.Rearrange()
            End If
        End Sub

        ''' <summary>
        ''' Hidden cells report 0 so they take no space when the bar arranges.
        ''' </summary>
        Public ReadOnly Property Size() As Integer

            Get
                If (Not m_visible) Then
                    Return 0
                End If

                Return m_Size
            End Get

        End Property

        Public Property Visible() As Boolean

            Get
                Return m_visible
            End Get
            Set(ByVal Value As Boolean)
                If (Value <> m_visible) Then
                    m_visible = Value
                    m_Bar.Rearrange()
                End If
            End Set

        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_ItemCount
            End Get
        End Property

        ''' <summary>
        ''' True only for ToolbarGrip; setting False picks Separator.
        ''' </summary>
        Public Property RenderAsNewToolbar() As Boolean
            Get
                Return (RenderStyle = ToolBarCellStyle.ToolbarGrip)
            End Get
            Set(ByVal Value As Boolean)
                If (Value) Then
                    Me.RenderStyle = ToolBarCellStyle.ToolbarGrip
                Else
                    Me.RenderStyle = ToolBarCellStyle.Separator
                End If
            End Set
        End Property

        ''' <summary>
        ''' WrapToolbarRow forces ToolbarGrip on reads without changing the stored style.
        ''' </summary>
        Public Property RenderStyle() As ToolBarCellStyle
            Get

                If (WrapToolbarRow) Then
                    Return ToolBarCellStyle.ToolbarGrip
                Else
                    Return m_ToolBarCellStyle
                End If

            End Get
            Set(ByVal Value As ToolBarCellStyle)
                If (m_ToolBarCellStyle <> Value) Then
                    m_ToolBarCellStyle = Value
                    m_Bar.Rearrange()
                End If
            End Set
        End Property

        Public Property RightAligned() As Boolean
            Get
                Return m_RightAligned
            End Get
            Set(ByVal Value As Boolean)
                If (m_RightAligned <> Value) Then
                    m_RightAligned = Value
                    m_Bar.Rearrange()
                End If
            End Set
        End Property

        Public Property WrapToolbarRow() As Boolean
            Get
                Return m_WrapToolbarRow
            End Get
            Set(ByVal Value As Boolean)
                If (m_WrapToolbarRow <> Value) Then
                    m_WrapToolbarRow = Value
                    m_Bar.Rearrange()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other setters, rearranges even when the color is unchanged.
        ''' </summary>
        Public Property Backcolor() As Color
            Get
                Return m_backcolor
            End Get
            Set(ByVal value As Color)
                m_backcolor = value
                m_Bar.Rearrange()
            End Set
        End Property

        ''' <summary>
        ''' Walks the whole array rather than just m_ItemCount, so unused spare slots come back as
        ''' Nothing entries after the real items.
        ''' </summary>
        Public Function GetChildren() As MenuItem()
            Dim L As New ArrayList

            For I As Integer = 0 To m_Items.GetUpperBound(0)
                If (m_Items(I) Is Nothing) Then
                    L.Add(Nothing)
                Else
                    Dim Item As MenuItem = m_Items(I).Item
                    L.Add(Item)
                End If
            Next

            Dim Children(L.Count - 1) As MenuItem
            L.CopyTo(Children)
            Return Children
        End Function

        ''' <summary>
        ''' Case-insensitive, culture-invariant key search over every slot; returns the first index
        ''' found, or -1.
        ''' </summary>
        Public Function FindPosition(ByVal Key As String) As Integer

            For I As Integer = 0 To m_Items.GetUpperBound(0)

                If (m_Items(I) IsNot Nothing) Then
                    Dim Item As MenuItem = m_Items(I).Item

                    If (Item IsNot Nothing) Then

                        If (String.Equals(Item.Key, Key, StringComparison.InvariantCultureIgnoreCase)) Then
                            Return I
                        End If

                    End If
                End If

            Next

            Return -1

        End Function

        Public ReadOnly Property ToolBar() As ToolBar
            Get
                Return m_Bar
            End Get
        End Property

        ''' <summary>
        ''' Set directly by other code through the Friend field; this class never assigns it.
        ''' </summary>
        Public ReadOnly Property CellIndex() As Integer
            Get
                Return m_CellIndex
            End Get
        End Property

    End Class

#End Region

End Namespace
