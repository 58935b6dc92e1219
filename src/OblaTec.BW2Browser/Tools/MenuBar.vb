' Keeps an ordered list of menu entries in a growable array where Nothing slots stand for
' separators, and any entry with an empty caption, an empty picture ID and Size -1 is stored as
' such a separator. Each real entry gets this bar's handlers, so its click, extra-button and
' autocomplete events are re-raised by the bar, and its own remove request takes it out of the
' list. Most edits raise the internal Changed event so listeners can redraw. BW2Menu shows a bar
' as a popup: it closes any open popup, trims stray separators from the bar, and opens a MenuForm
' only when entries remain.
Option Strict On
Imports OblaTec.BW2Browser.Components
Imports OblaTec.BW2Browser.Forms

Namespace Tools

    ''' <summary>
    ''' Only the first m_ItemCount slots of m_Items are in use; later slots are spare capacity that
    ''' Count, GetItems, GetPosition and the editing loops ignore.
    ''' </summary>
    Public Class MenuBar


#Region "    "
        Public Delegate Sub OnClickEventHandler(ByVal sender As MenuItem, ByVal Button As MouseButtons)
        Public Delegate Sub OnAutoCompleteEventHandler(ByVal sender As MenuItem, ByVal ev As ControlEventArg)
        Public Delegate Sub OnAdditionalButtonClickedEventHandler(ByVal sender As MenuItem, ByVal ButtonKey As String)
        ''' <summary>
        ''' These events are re-raised from the matching events of each contained item, with that
        ''' item as sender, so a caller subscribes once per bar.
        ''' </summary>
        Public Event OnClick As OnClickEventHandler
        Public Event OnAdditionalButtonClicked As OnAdditionalButtonClickedEventHandler
        Public Event OnAutoComplete As OnAutoCompleteEventHandler


#End Region

        ''' <summary>
        ''' Set only by the Friend constructor; the public constructors leave it Nothing.
        ''' </summary>
        Friend m_Key As String
        Private m_OverHead As Integer = 5 'how many menuitems extra is reserved (to prevent permanently resizing the array when adding and removing
        Friend m_Items() As MenuItem = New MenuItem() {} 'the menuitems contained
        Friend m_ItemCount As Integer 'just in case the array gets bigger than the actual number of items

        ''' <summary>
        ''' Raised by Add, AddAtPosition, Remove(MenuItem), Clear and Update; AddSeparator and
        ''' Remove(Integer) raise nothing, so those changes reach listeners only through a later
        ''' Update.
        ''' </summary>
        Friend Event Changed() 'internally raised event

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The given array becomes the storage itself rather than a copy, so separators are set to
        ''' Nothing in the caller's array too, and the bar starts with no spare slots.
        ''' </summary>
        Public Sub New(ByVal Items() As MenuItem)
            'create new menubar with given items
            Me.m_Items = Items
            Me.m_ItemCount = Items.Length
            Dim m_Index As Integer
            For m_Index = 0 To m_Items.GetUpperBound(0)
                Dim m_Item As MenuItem = m_Items(m_Index)
                If ((m_Item IsNot Nothing)) AndAlso ((m_Item.m_CurrentCaption = "")) AndAlso ((m_Item.m_PictureID = "")) AndAlso (m_Item.Size = -1) Then
                    'if separator (all empty) -> store as separator
                    m_Items(m_Index) = Nothing
                ElseIf m_Item IsNot Nothing Then
                    'add eventhandlers
                    AddHandler m_Item.OnClick, AddressOf Me.ItemOnClickHandler
                    AddHandler m_Item.OnAdditionalButtonClicked, AddressOf Me.ItemOnAdditionalButtonClickedHandler
                    AddHandler m_Item.OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
                    AddHandler m_Item.OnRemove, AddressOf Me.ItemOnRemoveHandler 'when it contains another menubar this could get messy
                End If
            Next

        End Sub

        Friend Sub New(ByVal Items() As MenuItem, ByVal Key As String)
            Me.New(Items)
            Me.m_Key = Key
        End Sub

        ''' <summary>
        ''' Shifts the entries between the two positions by one slot with Array.Copy, which handles
        ''' the overlap, then drops the saved entry into the gap. Example: A B C D with MoveTo(0, 2)
        ''' copies B C down to B C C D, then slot 2 becomes A, giving B C A D; MoveTo(3, 1) gives A
        ''' B B C, then A D B C.
        ''' </summary>
        Public Sub MoveTo(ByVal fromPos As Integer, ByVal toPos As Integer)
            If fromPos < 0 OrElse fromPos >= Me.m_ItemCount Then
                Throw New ArgumentOutOfRangeException("Item Position " & CStr(fromPos) & " not in MenuBar")
            End If
            If toPos < 0 OrElse toPos >= Me.m_ItemCount Then
                Throw New ArgumentOutOfRangeException("Item Position " & CStr(toPos) & " not in MenuBar")
            End If
            If toPos <> fromPos Then
                Dim item As MenuItem = Me.m_Items(fromPos)
                If toPos > fromPos Then
                    Array.Copy(Me.m_Items, fromPos + 1, Me.m_Items, fromPos, (toPos - fromPos))
                Else
                    Array.Copy(Me.m_Items, toPos, Me.m_Items, (toPos + 1), (fromPos - toPos))
                End If
                Me.m_Items(toPos) = item
                Me.Update()
            End If
        End Sub

        ''' <summary>
        ''' The item is found by Key, so with duplicate keys the first matching entry is the one
        ''' moved.
        ''' </summary>
        Public Sub MoveTo(ByVal item As MenuItem, ByVal pos As Integer)
            Dim fromPos As Integer = Me.GetPosition(item)
            If fromPos < 0 Then
                Throw New ArgumentException("Item not in MenuBar: " & item.Key)
            End If
            Me.MoveTo(fromPos, pos)
        End Sub

        ''' <summary>
        ''' Compares keys over the used slots only, skipping separators; -1 means no match.
        ''' </summary>
        Public Function GetPosition(ByVal item As MenuItem) As Integer
            For i As Integer = 0 To Me.m_ItemCount - 1
                If (Me.m_Items(i) IsNot Nothing) AndAlso (Me.m_Items(i).Key = item.Key) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Grows the array by m_OverHead when no free slot remains: from the empty array, upper
        ''' bound -1 is below count 0, so the first Add makes five slots and the sixth makes ten.
        ''' Passing Nothing appends a separator without the neighbour check AddSeparator makes.
        ''' </summary>
        Public Overloads Sub Add(ByVal Item As MenuItem)
            'redim preserve array
            If Me.m_Items.GetUpperBound(0) < Me.m_ItemCount Then ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + Me.m_OverHead)

            If ((Item IsNot Nothing)) AndAlso ((Item.m_CurrentCaption = "")) AndAlso ((Item.m_PictureID = "")) AndAlso (Item.Size = -1) Then Item = Nothing  'if separator (all empty) -> store as separator
            'add the item
            Me.m_Items(Me.m_ItemCount) = Item
            If Item IsNot Nothing Then
                'add eventhandlers
                AddHandler Item.OnClick, AddressOf Me.ItemOnClickHandler
                AddHandler Item.OnAdditionalButtonClicked, AddressOf Me.ItemOnAdditionalButtonClickedHandler
                AddHandler Item.OnRemove, AddressOf Me.ItemOnRemoveHandler 'when it contains another menubar this could get messy
                AddHandler Item.OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
            End If
            Me.m_ItemCount += 1
            'raise the changed event
            RaiseEvent Changed()
        End Sub

        ''' <summary>
        ''' Moves later entries up one slot, working from the end so none is overwritten; a position
        ''' at or past Count appends. Example: with three entries and position 1, slot 2 goes to 3,
        ''' slot 1 to 2, and the new entry fills slot 1.
        ''' </summary>
        Public Sub AddAtPosition(ByVal Item As MenuItem, ByVal position As Integer)
            'redim preserve array
            If Me.m_Items.GetUpperBound(0) < Me.m_ItemCount Then ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + Me.m_OverHead)

            If ((Item IsNot Nothing)) AndAlso ((Item.m_CurrentCaption = "")) AndAlso ((Item.m_PictureID = "")) AndAlso (Item.Size = -1) Then Item = Nothing  'if separator (all empty) -> store as separator
            'move existing items (from end to start) to make space for items
            If position >= Me.m_ItemCount Then
                position = Me.m_ItemCount
            Else
                For pos As Integer = Me.m_ItemCount - 1 To position Step -1
                    Me.m_Items(pos + 1) = Me.m_Items(pos)
                Next
            End If
            'add the item
            Me.m_Items(position) = Item
            If Item IsNot Nothing Then
                'add eventhandlers
                AddHandler Item.OnClick, AddressOf Me.ItemOnClickHandler
                AddHandler Item.OnAdditionalButtonClicked, AddressOf Me.ItemOnAdditionalButtonClickedHandler
                AddHandler Item.OnRemove, AddressOf Me.ItemOnRemoveHandler 'when it contains another menubar this could get messy
                AddHandler Item.OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
            End If
            Me.m_ItemCount += 1
            'raise the changed event
            RaiseEvent Changed()

        End Sub

        ''' <summary>
        ''' Growing by the full length of Items is enough, because the old length is already at
        ''' least Count; entries are then appended in order, and Changed is raised once at the end.
        ''' </summary>
        Public Overloads Sub Add(ByVal Items() As MenuItem)
            Dim m_Index As Integer
            'redim the menuitem - array and fill it with the new items
            ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + Items.Length)
            For m_Index = 0 To Items.GetUpperBound(0)
                Dim m_Item As MenuItem = Items(m_Index)
                If ((m_Item IsNot Nothing)) AndAlso ((m_Item.m_CurrentCaption = "")) AndAlso ((m_Item.m_PictureID = "")) AndAlso (m_Item.Size = -1) Then m_Item = Nothing  'if separator (all empty) -> store as separator
                'add the item
                Me.m_Items(Me.m_ItemCount) = m_Item
                If m_Item IsNot Nothing Then
                    'add eventhandlers
                    AddHandler m_Item.OnClick, AddressOf Me.ItemOnClickHandler
                    AddHandler m_Item.OnAdditionalButtonClicked, AddressOf Me.ItemOnAdditionalButtonClickedHandler
                    AddHandler m_Item.OnRemove, AddressOf Me.ItemOnRemoveHandler 'when it contains another menubar this could get messy
                    AddHandler m_Item.OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
                End If
                Me.m_ItemCount += 1
            Next
            'raise the changed event
            RaiseEvent Changed()
        End Sub

        ''' <summary>
        ''' Trimming the copy to the other bar's Count keeps its spare Nothing slots from being
        ''' appended as separators. The same MenuItem objects then belong to both bars, each bar
        ''' with its own handlers on them.
        ''' </summary>
        Public Overloads Sub Add(ByVal Bar As MenuBar)
            Dim m_Items(Bar.m_Items.GetUpperBound(0)) As MenuItem
            Bar.m_Items.CopyTo(m_Items, 0)
            ReDim Preserve m_Items(Bar.m_ItemCount - 1)
            Me.Add(m_Items)
        End Sub

        ''' <summary>
        ''' Refuses a separator on an empty bar or right after another one, so repeated calls never
        ''' put two in a row.
        ''' </summary>
        Public Sub AddSeparator()
            'only add a separator after an existing item
            If Me.m_ItemCount <> 0 AndAlso Me.m_Items(Me.m_ItemCount - 1) IsNot Nothing Then
                'redim preserve array
                If Me.m_Items.GetUpperBound(0) < Me.m_ItemCount Then ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + Me.m_OverHead)
                Me.m_Items(Me.m_ItemCount) = Nothing
                Me.m_ItemCount += 1
            End If
        End Sub

        Public Sub Update()
            RaiseEvent Changed()
        End Sub

        ''' <summary>
        ''' Trailing separators are dropped just by lowering the count, leading ones by Remove(0).
        ''' The double check runs from the end, so removing pos + 1 only shifts slots already
        ''' checked: X - - - Y loses slot 3 at pos 2 and slot 2 at pos 1, leaving X - Y.
        ''' Remove(Integer) raises no event, hence the single Update when the count changed.
        ''' </summary>
        Public Sub CleanUpSeparators()
            Dim existingItems As Integer = Me.m_ItemCount
            'removes all end separators
            While Me.m_ItemCount > 0 AndAlso Me.m_Items(Me.m_ItemCount - 1) Is Nothing
                Me.m_ItemCount -= 1
            End While
            'removes all first separators
            While Me.m_ItemCount > 0 AndAlso Me.m_Items(0) Is Nothing
                Me.Remove(0)
            End While
            'removes all double separators
            For pos As Integer = Me.m_ItemCount - 2 To 0 Step -1
                If Me.m_Items(pos) Is Nothing AndAlso Me.m_Items(pos + 1) Is Nothing Then Me.Remove(pos + 1)
            Next
            If existingItems <> Me.m_ItemCount Then Me.Update()
        End Sub

        ''' <summary>
        ''' Matches by reference, not by key, so every slot holding that exact object is dropped and
        ''' its four handlers detached; the rest keep their order in a new array of the same
        ''' capacity.
        ''' </summary>
        Friend Sub Remove(ByVal Item As MenuItem)
            Dim m_Index As Integer
            Dim m_NewIndex As Integer
            'make new array
            Dim m_NewItems(Me.m_Items.GetUpperBound(0)) As MenuItem
            For m_Index = 0 To Me.m_ItemCount - 1
                'copy the items
                If Not (Me.m_Items(m_Index) Is Item) Then
                    m_NewItems(m_NewIndex) = Me.m_Items(m_Index)
                    m_NewIndex += 1
                Else
                    'exclude it
                    RemoveHandler Me.m_Items(m_Index).OnClick, AddressOf Me.ItemOnClickHandler
                    RemoveHandler Me.m_Items(m_Index).OnAdditionalButtonClicked, AddressOf Me.ItemOnAdditionalButtonClickedHandler
                    RemoveHandler Me.m_Items(m_Index).OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
                    RemoveHandler Me.m_Items(m_Index).OnRemove, AddressOf Me.ItemOnRemoveHandler
                    Me.m_Items(m_Index) = Nothing
                End If
            Next
            'change them for the new
            Me.m_Items = m_NewItems
            Me.m_ItemCount = m_NewIndex
            'raise changed event
            RaiseEvent Changed()
        End Sub

        ''' <summary>
        ''' An Index outside the used range removes nothing; the array is still rebuilt.
        ''' </summary>
        Public Sub Remove(ByVal Index As Integer)
            Dim m_Index As Integer
            Dim m_NewIndex As Integer
            'make a new array
            Dim m_NewItems(Me.m_Items.GetUpperBound(0)) As MenuItem
            For m_Index = 0 To Me.m_ItemCount - 1
                'add all the items except the one that has to be removed
                If m_Index = Index Then
                    If Me.m_Items(m_Index) IsNot Nothing Then
                        RemoveHandler Me.m_Items(m_Index).OnClick, AddressOf Me.ItemOnClickHandler
                        RemoveHandler Me.m_Items(m_Index).OnRemove, AddressOf Me.ItemOnRemoveHandler
                        RemoveHandler Me.m_Items(m_Index).OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
                        Me.m_Items(m_Index) = Nothing
                    End If
                Else
                    m_NewItems(m_NewIndex) = Me.m_Items(m_Index)
                    m_NewIndex += 1
                End If
            Next
            'change them for the new
            Me.m_Items = m_NewItems
            Me.m_ItemCount = m_NewIndex

        End Sub

        ''' <summary>
        ''' After detaching each entry's handlers, storage becomes an empty array, so growth
        ''' restarts from zero.
        ''' </summary>
        Public Sub Clear()
            Dim m_Index As Integer
            'kill all the items
            For m_Index = 0 To Me.m_ItemCount - 1
                If Me.m_Items(m_Index) IsNot Nothing Then
                    RemoveHandler Me.m_Items(m_Index).OnClick, AddressOf Me.ItemOnClickHandler
                    RemoveHandler Me.m_Items(m_Index).OnRemove, AddressOf Me.ItemOnRemoveHandler
                    RemoveHandler Me.m_Items(m_Index).OnMenuItemAutoComplete, AddressOf Me.ItemOnAutoCompleteHandler
                    Me.m_Items(m_Index) = Nothing
                End If
            Next
            'new
            ReDim Me.m_Items(-1)
            Me.m_ItemCount = 0
            RaiseEvent Changed()
        End Sub

        ''' <summary>
        ''' An index outside the array yields Nothing instead of an exception, the same value a
        ''' separator slot gives.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As MenuItem
            Get
                Try
                    Return Me.m_Items(Index)
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.m_ItemCount
            End Get
        End Property

        ''' <summary>
        ''' Returns a new array of exactly Count entries, separators included as Nothing; with no
        ''' entries it is empty.
        ''' </summary>
        Public Function GetItems() As MenuItem()
            Dim m_Items(Me.m_ItemCount - 1) As MenuItem
            Array.Copy(Me.m_Items, 0, m_Items, 0, Me.m_ItemCount)
            Return m_Items
        End Function

        Private Sub ItemOnClickHandler(ByVal sender As MenuItem, ByVal Button As MouseButtons)
            'raise click event
            RaiseEvent OnClick(sender, Button)
        End Sub

        Private Sub ItemOnAdditionalButtonClickedHandler(ByVal sender As MenuItem, ByVal ButtonKey As String)
            'raise click event
            RaiseEvent OnAdditionalButtonClicked(sender, ButtonKey)
        End Sub

        Private Sub ItemOnAutoCompleteHandler(ByVal sender As MenuItem, ByVal ev As ControlEventArg)
            'raise autocomplete event
            RaiseEvent OnAutoComplete(sender, ev)
        End Sub

        ''' <summary>
        ''' Removal goes by reference through Remove(MenuItem), which also raises Changed.
        ''' </summary>
        Private Sub ItemOnRemoveHandler(ByVal sender As MenuItem)
            Me.Remove(sender)
        End Sub

        ''' <summary>
        ''' Hides whatever popup Application.m_Menu has open before showing the bar at the mouse
        ''' position in screen coordinates.
        ''' </summary>
        Public Shared Sub ShowPopUp(ByVal Bar As MenuBar)
            Application.m_Menu.Hide()
            Application.m_Menu.Show(Bar, Cursor.Position)
        End Sub

        Public Shared Sub ShowPopUp(ByVal Bar As MenuBar, ByVal Position As Point)
            Application.m_Menu.Hide()
            Application.m_Menu.Show(Bar, Position)
        End Sub

        'shows a popup menu
        Public Sub ShowPopUp(ByVal Position As Point)
            ShowPopUp(Me, Position)
        End Sub

        'shows a popup menu
        Public Sub ShowPopUp()
            ShowPopUp(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the top-level form of the open popup; m_FirstForm is Nothing whenever Hide has run or
    ''' no popup was shown.
    ''' </summary>
    Friend Class BW2Menu
        Friend m_FirstForm As MenuForm
        Private m_App As Application

        Friend Sub New(ByVal App As Application)
            Me.m_App = App
        End Sub

        ''' <summary>
        ''' Hiding first keeps a single popup open. CleanUpSeparators edits the caller's bar in
        ''' place, and if no entries remain nothing is shown. The shared MenuForm.MyMenu is pointed
        ''' at this instance before the form appears.
        ''' </summary>
        Public Sub Show(ByVal Bar As MenuBar, ByVal Position As System.Drawing.Point)
            If Me.m_FirstForm IsNot Nothing Then Me.Hide()
            Bar.CleanUpSeparators()
            If Bar.Count > 0 Then
                Me.m_FirstForm = New MenuForm(Bar, Position, Me.m_App)
                MenuForm.MyMenu = Me
                Me.m_FirstForm.ShowForm()
            End If
        End Sub

        ''' <summary>
        ''' Child forms are hidden before the top form; with nothing open this only clears the
        ''' field.
        ''' </summary>
        Public Sub Hide()
            If Me.m_FirstForm IsNot Nothing Then
                Me.m_FirstForm.HideChildren()
                Me.m_FirstForm.HideForm()
            End If
            Me.m_FirstForm = Nothing
        End Sub
    End Class

End Namespace
