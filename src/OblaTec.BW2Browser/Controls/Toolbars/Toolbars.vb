' Keeps named toolbar entries scoped by business-object GUID and control GUID, and builds
' drop-down menus for saving, applying and deleting them. ToolbarDynamicCollection uses a
' ConcurrentDictionary as a thread-safe set, and ToolbarDynamicCollectionItem supplies value
' equality for its keys. ToolbarDynamicCollectionMenuItem turns the collection's names into child
' menu items. On a click it decodes the item key into save, apply or delete, calls the abstract
' hooks, updates the collection and rebuilds the menu. ToolbarBuilder contributes no items.
Imports System.Collections.Concurrent
Imports System.Linq
Namespace Controls.Toolbars

Public Class ToolbarDynamicCollection
    ''' <summary>
    ''' Only the keys matter; values are always Nothing. The field stays Nothing until Load, so Add
    ''' and Remove need Load first.
    ''' </summary>
    Private settings As ConcurrentDictionary(Of ToolbarDynamicCollectionItem, Object)

    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return settings IsNot Nothing
        End Get
    End Property

    Public Sub Load(items As IEnumerable(Of ToolbarDynamicCollectionItem))
        ' Each Load replaces any earlier contents, and duplicate items collapse into one key.
        settings = New ConcurrentDictionary(Of ToolbarDynamicCollectionItem, Object)

        For Each itm As ToolbarDynamicCollectionItem In items
            settings.TryAdd(itm, Nothing)
        Next
    End Sub

    Public Function GetSettings(businessObjectGuid As String, controlGuid As String) As IReadOnlyList(Of String)
        ' Before Load, an empty list is returned. An entry matches when its business-object GUID
        ' equals the given one and its control GUID is empty, meaning all controls, or equal to
        ' the given one. The names are sorted with the default string comparer; the same name
        ' stored for both scopes appears twice.
        Return If(settings Is Nothing, Array.Empty(Of String),
            settings.Keys.Where(Function(x) String.Equals(x.BusinessObjectGuid, businessObjectGuid) AndAlso (
                                                String.IsNullOrEmpty(x.ControlGuid) OrElse String.Equals(x.ControlGuid, controlGuid))).Select(Function(x) x.Name).OrderBy(Function(x) x).ToList)
    End Function

    Public Sub Add(BusinessObjectGuid As String, ControlGuid As String, Name As String)
        settings.TryAdd(New ToolbarDynamicCollectionItem(BusinessObjectGuid:=BusinessObjectGuid, ControlGuid:=ControlGuid, Name:=Name), Nothing)
    End Sub

    Public Sub Remove(BusinessObjectGuid As String, ControlGuid As String, Name As String)
        ' Removal needs all three fields to match exactly, so an entry stored with a different
        ' control GUID is left in place.
        settings.TryRemove(New ToolbarDynamicCollectionItem(BusinessObjectGuid:=BusinessObjectGuid, ControlGuid:=ControlGuid, Name:=Name), Nothing)
    End Sub


End Class
Public Class ToolbarDynamicCollectionItem
    Implements IEquatable(Of ToolbarDynamicCollectionItem)

    Private _BusinessObjectGuid As String
    Public ReadOnly Property BusinessObjectGuid As String
        Get
            Return _BusinessObjectGuid
        End Get
    End Property

    Private _ControlGuid As String
    Public ReadOnly Property ControlGuid As String
        Get
            Return _ControlGuid
        End Get
    End Property

    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public Sub New(businessObjectGuid As String, controlGuid As String, name As String)
        _BusinessObjectGuid = businessObjectGuid
        _ControlGuid = controlGuid
        _Name = name
    End Sub

    Public Overrides Function GetHashCode() As Integer
        ' XORs the hashes of the non-null fields, which stays consistent with Equals because equal
        ' items have equal field values.
        Dim hash As Integer = If(BusinessObjectGuid IsNot Nothing, BusinessObjectGuid.GetHashCode(), 0)
        If ControlGuid IsNot Nothing Then hash = hash Xor ControlGuid.GetHashCode()
        If Name IsNot Nothing Then hash = hash Xor Name.GetHashCode()
        Return hash
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.Equals(TryCast(obj, ToolbarDynamicCollectionItem))
    End Function

    Public Overloads Function Equals(other As ToolbarDynamicCollectionItem) As Boolean Implements IEquatable(Of ToolbarDynamicCollectionItem).Equals
        If other Is Nothing Then Return False

        ' The comparison is ordinal and case-sensitive, and Nothing differs from an empty string
        ' here, although GetSettings treats both as "all controls".
        Return String.Equals(BusinessObjectGuid, other.BusinessObjectGuid) AndAlso String.Equals(ControlGuid, other.ControlGuid) AndAlso String.Equals(Name, other.Name)
    End Function
End Class
''' <summary>
''' Provides default implementation for toolbars that hold dynamic collection of menu items.
''' </summary>
Public MustInherit Class ToolbarDynamicCollectionMenuItem
    Implements IToolbarMenuItem

    Protected Const SaveAsMenuItemKey As String = "SaveCollectionItemAs"
    Protected Const DeleteMenuItemKey As String = "DeleteCollectionItem"

    Public ReadOnly key As String
    Protected ReadOnly captionKey As String
    Protected ReadOnly saveAsCaptionKey As String
    Protected ReadOnly savePictureId As String
    Protected ReadOnly deletePictureId As String
    Protected ReadOnly tooltipKey As String
    ''' <summary>
    ''' Set by AddToToolbar; BusinessItem, Portal and menu rebuilding all depend on it.
    ''' </summary>
    Protected toolbar As ToolBar

    Protected MustOverride ReadOnly Property CachedCollection As ToolbarDynamicCollection
    Protected MustOverride Sub SaveCollectionItem(Key As String)
    Protected MustOverride Sub DeleteCollectionItem(Key As String)
    Protected MustOverride Sub ApplyCollectionItem(Key As String)

    Public Sub New(key As String, captionKey As String, saveAsCaptionKey As String, savePictureId As String, deletePictureId As String, tooltipKey As String)
        Me.key = key
        Me.captionKey = captionKey
        Me.saveAsCaptionKey = saveAsCaptionKey
        Me.savePictureId = savePictureId
        Me.deletePictureId = deletePictureId
        Me.tooltipKey = tooltipKey
    End Sub

    Protected ReadOnly Property BusinessItem As BusinessObjects.BusinessItem
        Get
            Return toolbar.Container.BusinessItem
        End Get
    End Property

    Protected ReadOnly Property Portal As Portal
        Get
            Return toolbar.Container.ControlDataProvider.Portal
        End Get
    End Property

    Public Overridable Function AddToToolbar(tb As ToolBar) As Boolean Implements IToolbarMenuItem.AddToToolbar
        toolbar = tb

        ' The parent item is created only once, but its children are rebuilt on every call.
        If Not toolbar.MenuItem.KeyExists(key) Then
            toolbar.MenuItem.Add(key, captionKey, savePictureId, tooltipKey)
        End If

        UpdateChildMenuItems()

        tb.Add(toolbar.MenuItem(key), False, 0)

        Return True
    End Function

    Private Sub UpdateChildMenuItems()
        If toolbar.Disposed Then Return

        ' Child keys encode the action. With key "Layouts" and a saved name "Wide", the apply
        ' entry is "Layouts:<hash of Wide>", the delete entry is "Layouts:<hash of Wide>:1", and
        ' Save As is "Layouts:SaveCollectionItemAs". The name itself is the caption, which
        ' OnMenuClick reads back.
        With toolbar.MenuItem(key) : .Clear()
            Dim cache As IReadOnlyList(Of String) = CachedCollection.GetSettings(BusinessItem.BusinessObject.GUID, toolbar.Parent.GUID)

            If cache.Any() Then
                For Each saved As String In cache
                    .Add(key & ":" & saved.GetHashCode(), saved, savePictureId, "")
                Next
                .AddSeparator()
            End If

            .Add(key & ":" & SaveAsMenuItemKey, saveAsCaptionKey, savePictureId, "")

            If cache.Any() Then
                With .Add(key & ":" & DeleteMenuItemKey, "Delete", deletePictureId, "")
                    For Each value As String In cache
                        .Add(key & ":" & value.GetHashCode() & ":1", value, deletePictureId, "")
                    Next
                End With
            End If
        End With
    End Sub

    Public Function OnMenuClick(key As String) As Boolean Implements IToolbarMenuItem.OnMenuClick
        ' This is a case-insensitive containment test, so keys belonging to other toolbar items
        ' fall through and return False.
        If key.IndexOf(Me.key & ":", StringComparison.InvariantCultureIgnoreCase) < 0 Then Return False

        Dim menuItm As Tools.MenuItem = toolbar.MenuItem.FindMenuItem(key)

        ' The second segment is either the Save As key or a hash. A third segment marks a delete
        ' entry.
        Dim splitted As String() = Split(menuItm.Key, ":")
        Dim cmd As String = splitted(1)
        Dim selection As String = menuItm.CaptionKey
        Dim businessObjectGuid As String = BusinessItem.BusinessObject.GUID

        If cmd = SaveAsMenuItemKey Then
            Dim input As String = BusinessItem.InputBox(BusinessItem.GetCaptionByKey("Name"), "Prime", "msgbox2", "", Nothing, False)

            ' Empty input does nothing.
            If input <> [String].Empty Then
                SaveCollectionItem(input)
                ' New entries are stored without a control GUID, so they appear for every control
                ' of this business object.
                CachedCollection.Add(businessObjectGuid, Nothing, input)
                UpdateChildMenuItems()
            End If
        Else
            If splitted.Length > 2 Then
                DeleteCollectionItem(selection)
                ' Removal also uses Nothing as the control GUID, so it matches only entries stored
                ' without one, as Save As creates them.
                CachedCollection.Remove(businessObjectGuid, Nothing, selection)
                UpdateChildMenuItems()
            Else
                ApplyCollectionItem(selection)
            End If
        End If

        Return True
    End Function

    Public Overridable Sub Dispose() Implements IToolbarMenuItem.Dispose
    End Sub
End Class

Public Class ToolbarBuilder
    Implements IToolbarBuilder

    Public Function GetItems(toolbar As ToolBar) As IEnumerable(Of IToolbarMenuItem) Implements IToolbarBuilder.GetItems
        ' Always returns an empty sequence, so toolbars built through this builder get no dynamic
        ' items.
        Return Array.Empty(Of IToolbarMenuItem)()
    End Function
End Class
End Namespace
