' Carries one server event: its type, a filter value, item and business-object identifiers,
' optional source and destination ids, and a string dictionary of payload data whose "default"
' entry is exposed as Data. Every public constructor chains through the private one to the
' event-type-only one, which creates the dictionary first, so the Data setter always has a
' dictionary to write into. Passing Long.MaxValue for an id leaves that property unset.
Imports OblaTec.BW2Global

Public Class ServerEventInfo
  ''' <summary>
  ''' Dictionary key under which Data is stored; other keys can be added directly through
  ''' DataDictionary.
  ''' </summary>
  Private Const DefaultDataEntry As String = "default"

  Private _EventType As ServerEventEnum
  Private _FilterValue As String
  Private _ItemId As Object
  Private _ItemBoid As Object
  Private _SourceId As Long?
  Private _DestinationId As Long?
  Private _DataDictionary As Dictionary(Of String, String)

  Public ReadOnly Property EventType As ServerEventEnum
    Get
      Return _EventType
    End Get
  End Property
  Public Property FilterValue As String
    Get
      Return _FilterValue
    End Get
    Set(value As String)
      _FilterValue = value
    End Set
  End Property
  Public Property ItemId As Object
    Get
      Return _ItemId
    End Get
    Set(value As Object)
      _ItemId = value
    End Set
  End Property
  Public Property ItemBoid As Object
    Get
      Return _ItemBoid
    End Get
    Set(value As Object)
      _ItemBoid = value
    End Set
  End Property
  Public Property SourceId As Long?
    Get
      Return _SourceId
    End Get
    Set(value As Long?)
      _SourceId = value
    End Set
  End Property
  Public Property DestinationId As Long?
    Get
      Return _DestinationId
    End Get
    Set(value As Long?)
      _DestinationId = value
    End Set
  End Property
  Public Property DataDictionary As Dictionary(Of String, String)
    Get
      Return _DataDictionary
    End Get
    Set(value As Dictionary(Of String, String))
      _DataDictionary = value
    End Set
  End Property
  ''' <summary>
  ''' Reads return Nothing when no default entry exists; writes add the entry the first time and
  ''' replace it afterwards, so repeated sets never hit a duplicate-key error.
  ''' </summary>
  Public Property Data As String
    Get
      If DataDictionary.ContainsKey(DefaultDataEntry) Then
        Return DataDictionary(DefaultDataEntry)
      Else
        Return Nothing
      End If
    End Get
    Set(value As String)
      If DataDictionary.ContainsKey(DefaultDataEntry) Then
        DataDictionary(DefaultDataEntry) = value
      Else
        DataDictionary.Add(DefaultDataEntry, value)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Numeric id strings are stored as a boxed Long and others as the string itself, so "42" becomes
  ''' 42L while "A-17" stays a string.
  ''' </summary>
  Public Sub New(eventtype As ServerEventEnum, Item_ID As String, Item_BOID As String, Source_ID As Long, Destination_ID As Long, filter As String, data As String)
    Me.New(eventtype, Source_ID, Destination_ID, filter, data)
    If IsNumeric(Item_ID) Then
      ItemId = Convert.ToInt64(Item_ID)
    Else
      ItemId = Item_ID
    End If
    If IsNumeric(Item_BOID) Then
      ItemBoid = Convert.ToInt64(Item_BOID)
    Else
      ItemBoid = Item_BOID
    End If

  End Sub

  ''' <summary>
  ''' Expected to be used when the Item_ID or Item_BOID exceed the Int64 limit
  ''' </summary>
  ''' <param name="eventtype"></param>
  ''' <param name="Item_ID"></param>
  ''' <param name="Item_BOID"></param>
  ''' <param name="Source_ID"></param>
  ''' <param name="Destination_ID"></param>
  ''' <param name="filter"></param>
  ''' <param name="data"></param>
  Public Sub New(eventtype As ServerEventEnum, Item_ID As Object, Item_BOID As Long, Source_ID As Long, Destination_ID As Long, filter As String, data As String)
    ' The object id is stored unchanged; only the business-object id goes through the
    ' Long.MaxValue check.
    Me.New(eventtype, Source_ID, Destination_ID, filter, data)
    ItemId = Item_ID
    If Item_BOID < Long.MaxValue Then
      ItemBoid = Item_BOID
    End If
  End Sub

  Public Sub New(eventtype As ServerEventEnum, Item_ID As Long, Item_BOID As Long, Source_ID As Long, Destination_ID As Long, filter As String, data As String)
    Me.New(eventtype, Source_ID, Destination_ID, filter, data)
    If Item_ID < Long.MaxValue Then
      ItemId = Item_ID
    End If
    If Item_BOID < Long.MaxValue Then
      ItemBoid = Item_BOID
    End If
  End Sub

  ''' <summary>
  ''' Shared by all public overloads: for example, Source_ID 5 and Destination_ID Long.MaxValue give
  ''' SourceId 5 and DestinationId Nothing.
  ''' </summary>
  Private Sub New(eventtype As ServerEventEnum, Source_ID As Long, Destination_ID As Long, filter As String, data As String)
    Me.New(eventtype)
    If Source_ID < Long.MaxValue Then
      SourceId = Source_ID
    End If
    If Destination_ID < Long.MaxValue Then
      DestinationId = Destination_ID
    End If
    ' Null or empty data is skipped, which leaves Data as Nothing rather than an empty string.
    If Not String.IsNullOrEmpty(data) Then
      Me.Data = data
    End If
    FilterValue = filter
  End Sub

  Public Sub New(eventtype As ServerEventEnum)
    Me._EventType = eventtype
    DataDictionary = New Dictionary(Of String, String)()
  End Sub

End Class
