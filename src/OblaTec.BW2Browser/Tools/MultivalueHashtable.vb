' Maps each key to an ArrayList of values, so the same key can hold several entries. Add appends
' to the key's list instead of rejecting a duplicate key, the Item setter replaces the list's
' contents with one value, and the getters read the first, last or all values. AcceptNullValues
' decides whether Nothing may be stored.
Option Compare Binary
Option Explicit On
Option Strict On
Namespace Tools
' This class is a hashtable that allows for multiple values to be
' contained in a single hash table entry
Public Class MultiValueHashtable
    Inherits Hashtable

    ''' <summary>
    ''' When False, Add and the Item setter throw ArgumentNullException for a Nothing value.
    ''' </summary>
    Private m_AcceptNullValues As Boolean = True

    Public Sub New(Optional ByVal AcceptNullValues As Boolean = True)
        m_AcceptNullValues = AcceptNullValues
    End Sub

    ''' <summary>
    ''' The comparer decides key equality; for example, StringComparer.OrdinalIgnoreCase makes "A"
    ''' and "a" share one list.
    ''' </summary>
    Public Sub New(ByVal scp As StringComparer, Optional ByVal AcceptNullValues As Boolean = True)
        MyBase.New(scp)
        m_AcceptNullValues = AcceptNullValues
    End Sub

    Public Property AcceptNullValues() As Boolean
        Get
            Return m_AcceptNullValues
        End Get
        Set(ByVal Value As Boolean)
            m_AcceptNullValues = Value
        End Set
    End Property

    ''' <summary>
    ''' Example: Add("a", 1) then Add("a", 2) leaves the list {1, 2}; Item("a") gives 2 and
    ''' FirstItem("a") gives 1.
    ''' </summary>
    Public Overrides Sub Add(ByVal key As Object, ByVal value As Object)
        If value Is Nothing AndAlso m_AcceptNullValues = False Then
            Throw New ArgumentNullException("value")
        End If
        Dim l As ArrayList = CType(MyBase.Item(key), ArrayList)
        If l Is Nothing Then
            l = New ArrayList
            MyBase.Item(key) = l
        End If
        l.Add(value)
    End Sub

    ''' <summary>
    ''' Always throws, so values cannot be searched across all keys here.
    ''' </summary>
    Public Overrides Function ContainsValue(ByVal value As Object) As Boolean
        Throw New System.NotImplementedException("not implemented")
    End Function

    Public Overloads Overrides Property Item(ByVal key As Object) As Object
        Get
            Return Me.LastItem(key)
        End Get
        Set(ByVal Value As Object)
            ' The existing list is cleared and reused when it has items, otherwise a new one is
            ' stored, so afterwards the key holds exactly one value.
            If Value Is Nothing AndAlso m_AcceptNullValues = False Then
                Throw New ArgumentNullException("value")
            End If
            Dim l As ArrayList = CType(MyBase.Item(key), ArrayList)
            If l IsNot Nothing AndAlso l.Count > 0 Then
                l.Clear()
            Else
                l = New ArrayList
                MyBase.Item(key) = l
            End If
            l.Add(Value)
        End Set
    End Property

    Public ReadOnly Property FirstItem(ByVal key As Object) As Object
        Get
            Dim l As ArrayList = CType(MyBase.Item(key), ArrayList)
            If l IsNot Nothing AndAlso l.Count > 0 Then
                Return l.Item(0)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LastItem(ByVal key As Object) As Object
        Get
            Dim l As ArrayList = CType(MyBase.Item(key), ArrayList)
            If l IsNot Nothing AndAlso l.Count > 0 Then
                Return l.Item(l.Count - 1)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ItemArrayList(ByVal key As Object) As ArrayList
        Get
            ' Returns the stored list itself, so changes to it change the table; gives Nothing for
            ' an unknown key.
            Return CType(MyBase.Item(key), ArrayList)
        End Get
    End Property

    Public ReadOnly Property ItemArray(ByVal key As Object) As Object()
        Get
            Dim l As ArrayList = CType(MyBase.Item(key), ArrayList)
            If l Is Nothing Then
                ' An unknown key gives an empty array rather than Nothing; otherwise ToArray
                ' returns a separate copy.
                Return New Object() {}
            Else
                Return l.ToArray
            End If
        End Get
    End Property

    Public Shadows Sub Remove(ByVal key As Object, ByVal value As Object)
        ' ArrayList.Remove drops only the first matching value, and the key stays even when its
        ' list becomes empty, where FirstItem and LastItem then return Nothing.
        Dim l As ArrayList = CType(MyBase.Item(key), ArrayList)
        If l IsNot Nothing Then
            l.Remove(value)
        End If
    End Sub

End Class
End Namespace
