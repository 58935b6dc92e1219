' Keeps an ordered list of ListItem objects for selection lists, with a Hashtable that maps each
' item's Key to its array index so lookups by key avoid scanning. m_Items holds spare capacity
' beyond m_Count, so every insert, remove, move and sort rewrites the affected key-to-index
' entries to keep the two in step. Each added item gets SelectChangedHandler wired to its
' SelectedChanged event, and that handler enforces the selection rule chosen by Type. Captions can
' be turned into translated, de-duplicated text through a lazily resolved translation service when
' the list is multi-language.
Imports System.ComponentModel
Imports Nortavex

Namespace Tools
''' <summary>
''' represents a List of ListItems which can be used for User Select List Implementations
''' </summary>
''' <remarks></remarks>
Public Class ListItems
    Implements ICloneable, IDisposable

    Public Sub New(Optional ByVal multiLanguage As Boolean = False)
        m_MultiLanguage = multiLanguage
    End Sub

    ''' <summary>
    ''' Each string serves as both the item key and its caption key; m_MultiLanguage is set first
    ''' because GetCaption reads it while adding.
    ''' </summary>
    Public Sub New(ByVal CaptionKeys As String(), ByVal MultiLanguage As Boolean)
        m_MultiLanguage = MultiLanguage
        For i As Integer = 0 To CaptionKeys.GetUpperBound(0)
            Add(CaptionKeys(i), CaptionKeys(i))
        Next
    End Sub

    ''' <summary>
    ''' Only the type of EnumVariable matters: one item is added per enum member, keyed by the boxed
    ''' enum value and captioned from the member name.
    ''' </summary>
    Public Sub New(ByVal EnumVariable As System.Enum, ByVal MultiLanguage As Boolean)
        m_MultiLanguage = MultiLanguage

        Dim values As Array = [Enum].GetValues(EnumVariable.GetType)
        Dim names As String() = [Enum].GetNames(EnumVariable.GetType)
        For i As Integer = 0 To values.GetUpperBound(0)
            Dim item As New ListItem(values.GetValue(i), GetCaption(names(i)), Me)
            Add(item)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
        m_Items = Nothing
        m_Keys = Nothing
        m_SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' With CodePrefix the caption key is the prefix joined to the text of each value; without it
    ''' the member name is used, as in the enum constructor.
    ''' </summary>
    Public Sub AddEnum(ByVal EnumVariable As System.Enum, Optional ByVal CodePrefix As String = Nothing)
        Dim values As Array = [Enum].GetValues(EnumVariable.GetType)
        Dim names As String() = [Enum].GetNames(EnumVariable.GetType)
        For i As Integer = 0 To values.GetUpperBound(0)
            Dim capKey As String = ""
            If Not (CodePrefix Is Nothing) Then
                capKey = GetCaption(CodePrefix & CStr(values.GetValue(i)))
            Else
                capKey = GetCaption(names(i))
            End If

            Dim item As New ListItem(values.GetValue(i), capKey, Me)
            Add(item)
        Next
    End Sub

    ''' <summary>
    ''' add a ListItem to the list
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal item As ListItem)
        ' Duplicate keys are rejected before anything changes, so a failed Add leaves the list
        ' untouched.
        If m_Keys.ContainsKey(item.Key) Then
            Throw New Exception("an item with the key " & CStr(item.Key) & " does already exist !")
        End If
        item.m_Selected = False
        ' Capacity grows by m_OverHead slots when full: the initial empty array has upper bound
        ' -1, so the first Add resizes it to indexes 0..4, and the sixth Add resizes it to 0..9.
        If m_Items.GetUpperBound(0) < m_Count Then
            ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
        End If
        m_Keys.Add(item.Key, m_Count)
        m_Items(m_Count) = item
        m_Count += 1
        item.m_ListItems = Me
        ' In ButtonSelect mode the very first selectable item becomes the selection automatically.
        If m_Count = 1 AndAlso (m_Type = ListItemsType.ButtonSelect) AndAlso item.Selectable Then
            m_SelectedItem = item
            item.Selected = True
        End If
        AddHandler item.SelectedChanged, AddressOf SelectChangedHandler
        RaiseEvent CountChange()
    End Sub

    ''' <summary>
    ''' Rebuilds the array and the key map in one pass, placing item right after After; the new
    ''' array is one slot longer than the old capacity. If After is not found, item is never placed
    ''' and Count stays the same.
    ''' </summary>
    Friend Sub Add(ByVal item As ListItem, ByVal After As ListItem)
        If m_Keys.ContainsKey(item.Key) Then
            Throw New Exception("an item with the key " & CStr(item.Key) & " does already exist !")
        End If
        item.m_Selected = False
        m_Keys = New Hashtable
        Dim newItems(m_Items.GetUpperBound(0) + 1) As ListItem
        Dim j, i As Integer
        j = 0
        For i = 0 To m_Count - 1
            newItems(j) = m_Items(i)
            m_Keys.Add(m_Items(i).Key, j)
            j += 1
            If m_Items(i) Is After Then
                newItems(j) = item
                m_Keys.Add(item.Key, j)
                j += 1
            End If
        Next
        m_Count = j
        m_Items = newItems
        item.m_ListItems = Me
        If m_Count = 1 AndAlso (m_Type = ListItemsType.ButtonSelect) AndAlso item.Selectable Then
            m_SelectedItem = item
            item.Selected = True
        End If

        AddHandler item.SelectedChanged, AddressOf SelectChangedHandler
        RaiseEvent CountChange()
    End Sub

    Public Sub Add(ByVal Key As Object, ByVal CaptionKey As String)
        Dim item As New ListItem(Key, GetCaption(CaptionKey), Me)
        Add(item)
    End Sub

    Public Sub Add(ByVal Key As Object, ByVal CaptionKey As String, ByVal PictureID As String)
        Dim item As New ListItem(Key, GetCaption(CaptionKey), PictureID, Me)
        Add(item)
    End Sub

    ''' <summary>
    ''' Adds a Separator to the List
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddSeparator()
        Add(CreateSeparator())
    End Sub

    ''' <summary>
    ''' Erstell einen nicht gelinkten Separator
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CreateSeparator() As ListItem
        ' A fresh Guid string is the key, so separators never collide with each other or with
        ' other keys; they are neither selectable nor enabled.
        Return New ListItem(Guid.NewGuid().ToString(), "", "", Me) With {.Selectable = False, .Enabled = False, .Separator = True}
    End Function

    ''' <summary>
    ''' A Nothing BeforeItem means append at the end through the plain Add.
    ''' </summary>
    Public Sub AddBefore(ByVal item As ListItem, ByVal BeforeItem As ListItem)
        If BeforeItem Is Nothing Then
            Add(item)
            Exit Sub
        End If
        If m_Keys.ContainsKey(item.Key) Then
            Throw New Exception("an item with the key " & CStr(item.Key) & " does already exist !")
        End If
        item.m_Selected = False
        m_Keys = New Hashtable
        Dim newItems(m_Items.GetUpperBound(0) + 1) As ListItem
        Dim j, i As Integer
        j = 0
        ' Mirror of the insert-after loop: item is written into the slot just before BeforeItem,
        ' and every later key gets its shifted index.
        For i = 0 To m_Count - 1
            If m_Items(i) Is BeforeItem Then
                newItems(j) = item
                m_Keys.Add(item.Key, j)
                j += 1
            End If
            newItems(j) = m_Items(i)
            m_Keys.Add(m_Items(i).Key, j)
            j += 1
        Next
        m_Count = j
        m_Items = newItems
        item.m_ListItems = Me
        If m_Count = 1 AndAlso (m_Type = ListItemsType.ButtonSelect) AndAlso item.Selectable Then
            m_SelectedItem = item
            item.Selected = True
        End If

        AddHandler item.SelectedChanged, AddressOf SelectChangedHandler
        RaiseEvent CountChange()
    End Sub

    Public Sub AddBefore(Key As Object, CaptionKey As String, BeforeItem As ListItem, Optional PictureID As String = "")
        Dim item As New ListItem(Key, GetCaption(CaptionKey), PictureID, Me)
        AddBefore(item, BeforeItem)
    End Sub

    ''' <summary>
    ''' new (empty) ListItems object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        ' Handlers are detached before the array is replaced, so the dropped items no longer drive
        ' this list's selection.
        For i As Integer = 0 To m_Count - 1
            RemoveHandler m_Items(i).SelectedChanged, AddressOf SelectChangedHandler
        Next
        ' Resets to six empty slots; the selection is cleared without raising SelectionChange.
        ReDim m_Items(5)
        m_Count = 0
        m_Keys = New Hashtable
        m_SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' removes an item with the specified Key
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal Key As Object)
        If Not m_Keys.ContainsKey(Key) Then
            Throw New Exception("Key " & CStr(Key) & " doesn't exist !")
        End If
        ' The Hashtable stores the array index for each key, so removal by key becomes removal by
        ' index.
        Dim i As Integer = CType(m_Keys.Item(Key), Integer)
        Remove(i)
    End Sub

    Public Sub Remove(ByVal item As ListItem)
        Try
            ' Array.IndexOf returns -1 for an unknown item, which Remove(Index) rejects by
            ' throwing; the empty Catch makes removing an unknown item a silent no-op.
            Remove(Array.IndexOf(m_Items, item))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' remove a Item by its Index
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal Index As Integer)
        ' Index is checked against Count, not the array length, so spare capacity slots can't be
        ' removed.
        If Index < 0 OrElse Index > m_Count - 1 Then
            Throw New Exception("Index out of Range !")
        End If
        m_Keys.Remove(m_Items(Index).Key)
        If m_Items(Index) Is m_SelectedItem Then m_SelectedItem = Nothing
        RemoveHandler m_Items(Index).SelectedChanged, AddressOf SelectChangedHandler
        ' Later items shift down one slot and their key entries are rewritten: removing index 1 of
        ' keys A,B,C,D moves C to 1 and D to 2.
        For i As Integer = Index + 1 To m_Count - 1
            m_Items(i - 1) = m_Items(i)
            With m_Items(i)
                m_Keys.Remove(.Key)
                m_Keys.Add(.Key, i - 1)
            End With
        Next
        ' The last used slot is cleared so the array holds no stale reference past Count.
        m_Items(m_Count - 1) = Nothing
        m_Count -= 1
        RaiseEvent CountChange()
    End Sub

    ''' <summary>
    ''' return a Clone of this ListItems object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Builds new ListItem objects bound to the clone instead of sharing items, so selecting in
        ' one list doesn't affect the other.
        Dim result As New ListItems(m_MultiLanguage)
        ReDim result.m_Items(m_Items.GetUpperBound(0))
        For i As Integer = 0 To m_Count - 1
            With m_Items(i)
                result.m_Items(i) = New ListItem(.m_Key, .m_CurrentCaption, .m_PictureID, result)
                result.m_Items(i).m_ListItems = result
                result.m_Items(i).Selectable = .Selectable
                result.m_Items(i).Selected = .Selected
                AddHandler result.m_Items(i).SelectedChanged, AddressOf result.SelectChangedHandler
                If m_Items(i) Is m_SelectedItem Then
                    result.m_SelectedItem = result.m_Items(i)
                End If
            End With
        Next
        result.m_Count = m_Count
        ' The key map can be copied as-is because the clone keeps the same order, so every index
        ' still matches.
        result.m_Keys = CType(m_Keys.Clone(), Hashtable)
        result.m_Type = m_Type
        result.m_SelectionToTop = m_SelectionToTop
        Return result
    End Function

    Friend Sub ItemMoveUp(ByVal Item As ListItem)
        ' Swaps Item with its predecessor and updates both key entries; the first item stays put.
        If m_Items.Length > 0 AndAlso m_Items(0) IsNot Item Then
            Dim index As Integer = Array.IndexOf(m_Items, Item)
            If index > -1 Then
                Dim newItem As ListItem = m_Items(index - 1)
                m_Items(index) = newItem
                m_Items(index - 1) = Item
                m_Keys(newItem.Key) = index
                m_Keys(Item.Key) = index - 1
            End If
        End If
    End Sub

    Friend Sub ItemMoveDown(ByVal Item As ListItem)
        ' Swaps Item with its successor; the last counted item (index Count-1) cannot move down.
        If m_Items.Length > 0 AndAlso m_Items(m_Count - 1) IsNot Item Then
            Dim index As Integer = Array.IndexOf(m_Items, Item)
            If index > -1 Then
                Dim newItem As ListItem = m_Items(index + 1)
                m_Items(index) = newItem
                m_Items(index + 1) = Item
                m_Keys(newItem.Key) = index
                m_Keys(Item.Key) = index + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sort the items according to the Value of Key
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Sort()
        ' Trims the array to exactly Count slots so Array.Sort sees no empty slots; ordering comes
        ' from ListItem's own comparison. Afterwards there is no spare capacity, so the next Add
        ' grows the array.
        ReDim Preserve m_Items(m_Count - 1)
        Array.Sort(m_Items)
        ' Sorting moves items to new indexes, so the key map is rebuilt from scratch.
        m_Keys = New Hashtable
        For i As Integer = 0 To m_Count - 1
            m_Keys.Add(m_Items(i).Key, i)
        Next
    End Sub

    Public Sub SortByKeys()
        Try
            ' The flag is True only while this Sort runs, and Finally restores False even if
            ' sorting throws.
            m_SortByKey = True
            Sort()
        Finally
            m_SortByKey = False
        End Try
    End Sub

    Private Function GetCaption(ByVal CaptionKey As String) As String
        ' Empty keys and single-language lists return the key itself unchanged.
        If CaptionKey = "" OrElse Not m_MultiLanguage Then Return CaptionKey
        ' Appending "" turns a Nothing translation into an empty string.
        Dim cap As String = translationService.Value.GetTranslationByKey(CaptionKey) & ""

        Dim i As Integer = 1
        Dim result As String = cap
        ' Appends a counter until the caption is unique in the list: if "Yes" and "Yes1" already
        ' exist, the result is "Yes2".
        While CaptionExists(result)
            result = cap & i
            i += 1
        End While

        Return result
    End Function

    ''' <summary>
    ''' get the Key of an Item with the specified Caption
    ''' </summary>
    ''' <param name="Caption"></param>
    ''' <value>a unique ID, GUID or "given" value to be identificate a single Item, f.ex. Index of Item, PrimaryKey of related record (which is represents by the ListItem). Key should be as short as possible because lookups are often based on this value, so short keys will give you performance. Key type must be a type which implements the IComparable interface. String will be fine.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetKeyFromCaption(ByVal Caption As String) As Object
        ' Linear scan returning the first matching caption's key; with no match the function falls
        ' through and returns Nothing.
        For Each item As ListItem In m_Items
            If item IsNot Nothing AndAlso item.CurrentCaption = Caption Then
                Return item.Key
            End If
        Next
    End Function

    Public Function KeyExists(ByVal Key As Object) As Boolean
        If IsNothing(Key) Then
            Return False
        Else
            ' Enum and Integer keys become Long before lookup, because a Hashtable treats a boxed
            ' Integer 3 and a boxed Long 3 as different keys.
            If Key.GetType().IsEnum Then
                Key = CType(Key, Long)
            End If
            If TypeOf Key Is Integer Then
                Key = CType(Key, Long)
            End If
            Return m_Keys.ContainsKey(Key)
        End If
    End Function

    ''' <summary>
    ''' test, if a ListItem with the specified Caption exists
    ''' </summary>
    ''' <param name="Caption"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CaptionExists(ByVal Caption As String) As Boolean
        If Caption Is Nothing Then Return False
        ' Linear scan that skips empty capacity slots; no match falls through to False.
        For Each item As ListItem In m_Items
            If Not item Is Nothing Then
                If item.CurrentCaption = Caption Then Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' get a Item by its Index
    ''' </summary>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As ListItem
        Get
            Try
                ' Reads the array directly, so an index between Count and the capacity returns
                ' Nothing; only indexes past the array end become an ArgumentException.
                Return m_Items(Index)
            Catch
                Throw New ArgumentException("index out of range")
            End Try
        End Get
    End Property

    Public Property GetItem(ByVal Key As Object) As ListItem
        Get
            ' Same Long normalisation as KeyExists; an unknown key throws instead of returning
            ' Nothing.
            If Key.GetType().IsEnum Then
                Key = CType(Key, Long)
            End If
            If TypeOf Key Is Integer Then
                Key = CType(Key, Long)
            End If
            If Not m_Keys.ContainsKey(Key) Then
                Throw New Exception("Key " & CStr(Key) & " doesn't exist !")
            End If
            Return m_Items(CType(m_Keys.Item(Key), Integer))
        End Get
        Set(value As ListItem)
            If Key.GetType().IsEnum Then
                Key = CType(Key, Long)
            End If
            If TypeOf Key Is Integer Then
                Key = CType(Key, Long)
            End If
            If Not m_Keys.ContainsKey(Key) Then
                Throw New Exception("Key " & CStr(Key) & " doesn't exist !")
            End If
            ' Only the array slot changes; the key map still points Key at this index.
            m_Items(CType(m_Keys.Item(Key), Integer)) = value
        End Set
    End Property

    Public ReadOnly Property GetItemIndex(ByVal key As Object) As Integer
        Get
            ' Same key normalisation; a missing key yields -1 instead of an exception.
            If key.GetType().IsEnum Then
                key = CType(key, Long)
            End If
            If TypeOf key Is Integer Then
                key = CType(key, Long)
            End If
            If Not m_Keys.ContainsKey(key) Then
                Return -1
            End If
            Return CType(m_Keys.Item(key), Integer)
        End Get
    End Property

    ''' <summary>
    ''' the number of Items in the list
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Count
        End Get
    End Property

    Public Enum ListItemsType As Byte
        SingleSelect = 0
        ''' <summary>
        ''' Ermöglicht mehr als ein Element auszuwählen
        ''' </summary>
        ''' <remarks></remarks>
        MultiSelect = 1
        ''' <summary>
        ''' Wählt das Erste Element unveränderbar aus
        ''' </summary>
        ''' <remarks></remarks>
        ButtonSelect = 2
    End Enum

    ''' <summary>
    ''' Growth step used by Add when the array is full.
    ''' </summary>
    Private Const m_OverHead As Integer = 5

    ''' <summary>
    ''' Starts as an empty array so GetUpperBound(0) is -1 and the first Add triggers a resize.
    ''' </summary>
    Friend m_Items() As ListItem = New ListItem() {}
    Friend m_Count As Integer
    Private m_Keys As New Hashtable
    Private m_Type As ListItemsType = ListItemsType.SingleSelect
    Private m_SelectedItem As ListItem
    Private m_SelectionToTop As Boolean
    Private ReadOnly m_MultiLanguage As Boolean
    Friend m_SortByKey As Boolean = False

    Friend Event CountChange()
    Public Event SelectionChange()

    ''' <summary>
    ''' The service is resolved on the first translated caption, not when the list is built.
    ''' </summary>
    Private ReadOnly translationService As New Lazy(Of Nortavex.ITranslationService)(Function() ContainerFactory.GetItem(Of ITranslationService)(Nothing))

    Public Property Type() As ListItemsType
        Get
            Return m_Type
        End Get
        Set(ByVal Value As ListItemsType)
            m_Type = Value
            ' Changing the mode resets the selection, and ButtonSelect then re-selects item 0 when
            ' the list is non-empty.
            ClearSelection()
        End Set
    End Property

    Private Sub SelectChangedHandler(ByVal sender As ListItem)
        ' Single and button modes keep at most one selected item: selecting another clears the old
        ' one through its field, and deselecting the current one leaves none (single) or falls
        ' back to item 0 (button).
        If m_Type <> ListItemsType.MultiSelect Then
            If sender.m_Selected Then
                If sender IsNot m_SelectedItem Then
                    If Not m_SelectedItem Is Nothing Then
                        m_SelectedItem.m_Selected = False
                    End If
                    m_SelectedItem = sender
                End If
            Else
                If sender Is m_SelectedItem Then
                    If m_Type = ListItemsType.SingleSelect Then
                        m_SelectedItem = Nothing
                    ElseIf m_Type = ListItemsType.ButtonSelect AndAlso m_Items.Length > 0 Then
                        m_Items(0).m_Selected = True
                        m_SelectedItem = m_Items(0)
                    End If
                End If
            End If
        Else
            ' In multi-select mode, a change re-sorts the list when RespectSelection is on.
            If m_SelectionToTop Then
                Sort()
            End If
        End If
        RaiseEvent SelectionChange()
        ' After SelectionChange is raised, button mode always returns to item 0: with A,B,C,
        ' selecting B makes B current during the event, then B is cleared and A selected again.
        If m_Type = ListItemsType.ButtonSelect Then
            If Not m_SelectedItem Is Nothing Then
                m_SelectedItem.m_Selected = False
            End If
            If m_Items.Length > 0 Then
                m_Items(0).m_Selected = True
                m_SelectedItem = m_Items(0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Überprüft, ob alle Items markiert sind
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AreAllSelected() As Boolean
        ' True for an empty list, since no item fails the check.
        For i As Integer = 0 To m_Count - 1
            If m_Items(i).m_Selected = False Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Überprüft, ob mindestens eines Selektiert ist
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsAtLeastOneSelected() As Boolean
        ' False for an empty list or when nothing is selected.
        For i As Integer = 0 To m_Count - 1
            If m_Items(i).m_Selected Then Return True
        Next
    End Function

    Public Sub SelectAll()
        ' Writes the fields directly, so neither SelectedItem nor SelectionChange is updated.
        For i As Integer = 0 To m_Count - 1
            m_Items(i).m_Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Button mode keeps item 0 selected even after clearing; other modes end with no selection.
    ''' </summary>
    Public Sub ClearSelection()
        For i As Integer = 0 To m_Count - 1
            m_Items(i).m_Selected = False
        Next
        m_SelectedItem = Nothing
        If m_Type = ListItemsType.ButtonSelect Then
            If m_Count > 0 Then
                m_SelectedItem = m_Items(0)
                m_Items(0).m_Selected = True
            Else
                m_SelectedItem = Nothing
            End If
        Else
            m_SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stored in m_SelectionToTop, which only the multi-select branch of SelectChangedHandler reads
    ''' to decide whether to re-sort.
    ''' </summary>
    Public Property RespectSelection() As Boolean
        Get
            Return m_SelectionToTop
        End Get
        Set(ByVal Value As Boolean)
            m_SelectionToTop = Value
        End Set
    End Property

    ''' <summary>
    ''' Nur gültig wenn kein Mehrfachselect
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedItem() As ListItem
        Get
            Return m_SelectedItem
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Joins every array slot, capacity included, so two items keyed 1 and 2 in a five-slot
        ' array show as "List (2): [1,2,,,]".
        Return $"List ({Count}): [{String.Join(",", m_Items?.Select(Function(x) x?.Key))}]"
    End Function

End Class

End Namespace
