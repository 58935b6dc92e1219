' Carries a named global event through a Portal, optionally tied to a business item or to a
' business object and GUID, plus a bag of custom values whose keys ignore case. A caller builds
' the event, may attach custom data, and then calls Raise, which hands the instance to the portal.
' The property-changed subclass puts the changed property and its old value in the bag so handlers
' can read them by key.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos


Public Class BW2GlobalEvent

    Private m_bi As BusinessItem
    Private m_boi As BusinessObjectInfo
    Private m_itemid As Long
    Private m_itemguid As String = ""
    Private m_name As String
    Private m_portal As Portal
    Private m_cust As IDictionary(Of String, Object)

    Private m_result As Object

    Public Sub New(ByVal eventname As String, ByVal p As Portal)
        m_name = eventname
        m_portal = p
    End Sub

    ''' <summary>
    ''' Copies the portal, ID, GUID and business object from the item, so bi must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal eventname As String, ByVal bi As BusinessItem)
        m_name = eventname
        m_bi = bi
        m_portal = bi.Portal
        m_itemid = bi.ID
        m_itemguid = bi.GUID
        m_boi = bi.BusinessObject
    End Sub

    ''' <summary>
    ''' Used when only the GUID is known: ItemID stays 0, so ToString falls back to the GUID.
    ''' </summary>
    Public Sub New(ByVal eventname As String, ByVal guid As String, ByVal boi As BusinessObjectInfo)
        m_name = eventname
        m_portal = boi.Portal
        m_bi = Nothing
        m_itemguid = guid
        m_boi = boi
    End Sub

    ''' <summary>
    ''' Passes this instance to the portal's RaiseGlobalEvent and returns that call's result, so the
    ''' portal must be set.
    ''' </summary>
    Public Function Raise() As Object
        Return m_portal.RaiseGlobalEvent(Me)
    End Function

    Public Property Result() As Object
        Get
            Return m_result
        End Get
        Set(ByVal value As Object)
            m_result = value
        End Set
    End Property

    ''' <summary>
    ''' Example: caption "Order", ID 42 and name "OnSave" give "BW2GlobalEvent[OnSave]=&gt;Order
    ''' 42"; with ID 0 the GUID is appended instead, and with neither only the caption appears.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String = ""

        If m_boi IsNot Nothing Then s = m_boi.CurrentCaption
        If m_itemid <> 0 Then
            s += " " & m_itemid
        ElseIf m_itemguid <> "" Then
            s += " " & m_itemguid
        End If
        Return "BW2GlobalEvent[" & m_name & "]=>" & s
    End Function

    Public ReadOnly Property Name() As String
        Get
            Return m_name
        End Get
    End Property

    Public ReadOnly Property ItemGuid() As String
        Get
            Return m_itemguid
        End Get
    End Property

    Public ReadOnly Property ItemID() As Long
        Get
            Return m_itemid
        End Get
    End Property

    Public ReadOnly Property BusinessObjectInfo() As BusinessObjectInfo
        Get
            Return m_boi
        End Get
    End Property

    Public ReadOnly Property BusinessItem() As BusinessItem
        Get
            Return m_bi
        End Get
    End Property

    Public ReadOnly Property Portal() As Portal
        Get
            Return m_portal
        End Get
    End Property

    ''' <summary>
    ''' Reading a missing key, or any key before something was stored, returns Nothing; keys ignore
    ''' case, so "oldvalue" finds "OldValue".
    ''' </summary>
    Default Public Property CustomData(key As String) As Object
        Get
            If m_cust Is Nothing Then
                Return Nothing
            End If
            Dim v As Object = Nothing
            m_cust.TryGetValue(key, v)
            Return v
        End Get
        Set(value As Object)
            If m_cust Is Nothing Then
                m_cust = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' Assigning Nothing removes the key, so a stored Nothing and an absent key read back
            ' the same.
            If value Is Nothing Then
                m_cust.Remove(key)
            Else
                m_cust(key) = value
            End If
        End Set
    End Property
End Class

Public Class BW2GlobalPropertyChangedEvent

    Inherits BW2GlobalEvent
    Private m_prop As BusinessProperty
    Private m_oldValue As Object
    Public Sub New(ByVal prop As BusinessProperty, ByVal oldValue As Object)
        MyBase.New("OnPropertyChanged", prop.BusinessItem)
        m_oldValue = oldValue
        m_prop = prop
        ' Also stored in the custom-data bag so handlers holding the base type can read both by
        ' key; an old value of Nothing leaves no entry.
        Me("Property") = prop
        Me("OldValue") = oldValue
    End Sub

    Public ReadOnly Property [Property]() As BusinessProperty
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_prop
        End Get
    End Property

    Public ReadOnly Property OldValue() As Object
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_oldValue
        End Get
    End Property
End Class
