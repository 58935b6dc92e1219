' Keeps string-keyed MutableKey entries in a KeyedCollection whose lookup index follows key
' changes made on the entries themselves. Each entry records its owning collection on insert and
' loses it on remove, replace or clear, so an entry belongs to at most one collection at a time.
' Its Key setter asks that collection to re-index before the new key is stored.
Imports System.Collections.ObjectModel

''' <summary>
''' Implements a serializable dictionary by extending the generic 
''' KeyedCollection(Of TKey, TItem) to limit coupling between 
''' KeyedCollection(Of TKey, TItem) and SerializableDictionary(Of TKey, TValue).
''' </summary>
Public Class SerializableDictionary
    Inherits KeyedCollection(Of String, MutableKey)

    Protected Overrides Function GetKeyForItem(item As MutableKey) As String
        Return item.Key
    End Function

#Region " Interceptors "

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal newItem As MutableKey)
        ' Rejected even when the owner is this same collection, so an entry cannot be added twice.
        If newItem.Collection IsNot Nothing Then
            Throw New ArgumentException("The item already belongs to a collection.")
        Else
            MyBase.InsertItem(index, newItem)
            newItem.Collection = Me
        End If
    End Sub
    Protected Overrides Sub SetItem(ByVal index As Integer, ByVal newItem As MutableKey)
        Dim oldItem As MutableKey = Me.Items(index)
        If newItem.Collection IsNot Nothing Then
            Throw New ArgumentException("The item already belongs to a collection.")
        Else
            MyBase.SetItem(index, newItem)
            newItem.Collection = Me
            ' The replaced entry is released only after the base call succeeds.
            oldItem.Collection = Nothing
        End If
    End Sub
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim oldItem As MutableKey = Me.Items(index)
        MyBase.RemoveItem(index)
        oldItem.Collection = Nothing
    End Sub
    Protected Overrides Sub ClearItems()
        For Each item As MutableKey In Me.Items
            item.Collection = Nothing
        Next
        MyBase.ClearItems()
    End Sub

#End Region

    ''' <summary>
    ''' Invoke the protected ChangeItemKey method in the KeyedCollection(Of TKey, TItem) class
    ''' </summary>
    Friend Sub ChangeKey(ByVal item As MutableKey, ByVal newKey As String)
        MyBase.ChangeItemKey(item, newKey)
    End Sub

End Class

Public Class MutableKey
    Public Value As Object
    Friend Collection As SerializableDictionary
    Private _key As String

    Public Sub New() : End Sub
    Public Sub New(ByVal newKey As String, ByVal newValue As Object)
        _key = newKey
        Value = newValue
    End Sub
    Public Property Key() As String
        Get
            Return _key
        End Get
        Set(ByVal value As String)
            If Collection IsNot Nothing Then
                ' ChangeItemKey reads the current key through GetKeyForItem, so it must run while
                ' _key still holds the old value; a duplicate new key throws and leaves _key
                ' unchanged.
                Collection.ChangeKey(Me, value)
            End If
            _key = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1}", _key, Value)
    End Function
End Class
