' Wraps a ServerEvent into a read-only record of what happened to an item: its ID, the originating
' user, the time and optional key-value data. The event's data text is parsed as a JSON object of
' strings. Data, ContainsKey and TryGetValue all report nothing when the event carried no data.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Global

Public Class ItemEventArgs

  Const DefaultDataEntry = "default"

  Public Const MaximumDataLength As Integer = 50

  Public ReadOnly Property ItemId As ItemUniqueId

  Public ReadOnly Property UserId As Long

  Public ReadOnly Property DateTime As DateTime

  Private ReadOnly Property DataDictionary As Dictionary(Of String, String)

  Public ReadOnly Property Data As String
    Get
      If DataDictionary Is Nothing Then
        Return Nothing
      End If
      If DataDictionary.ContainsKey(DefaultDataEntry) Then
        Return DataDictionary(DefaultDataEntry)
      End If
      Return Nothing
    End Get
  End Property

  Public Function ContainsKey(key As String) As Boolean
    If DataDictionary Is Nothing Then
      Return False
    End If
    Return DataDictionary.ContainsKey(key)
  End Function

  Public Function TryGetValue(key As String, ByRef value As String) As Boolean
    If DataDictionary Is Nothing Then
      Return False
    End If
    Return DataDictionary.TryGetValue(key, value)
  End Function

  ''' <summary>
  ''' Returns False only when the key is missing. A value that is not numeric makes CLng throw
  ''' instead.
  ''' </summary>
  Public Function TryGetValueAsInt64(key As String, ByRef value As Int64) As Boolean
    Dim valueS As String = Nothing
    If TryGetValue(key, valueS) Then
      value = CLng(valueS)
      Return True
    End If
    Return False
  End Function

  Public Sub New(serverEvent As ServerEvent)
    ItemId = New ItemUniqueId(serverEvent.ServerEvent_Item_ID, serverEvent.ServerEvent_Item_BOID)
    UserId = serverEvent.ServerEvent_Source_ID
    DateTime = serverEvent.ServerEvent_Date
    ' Without data, the dictionary stays Nothing. JSON null yields an empty dictionary. Text that
    ' is not a JSON object of strings is kept whole under the default key, so Data returns it
    ' unchanged.
    If serverEvent.ServerEvent_Data IsNot Nothing Then
      Try
        _DataDictionary = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(serverEvent.ServerEvent_Data)
        If DataDictionary Is Nothing Then
          _DataDictionary = New Dictionary(Of String, String)
        End If
      Catch ex As Exception
        _DataDictionary = New Dictionary(Of String, String) From {
          {DefaultDataEntry, serverEvent.ServerEvent_Data}
        }
      End Try
    End If
  End Sub

End Class
