''' <summary>
''' Holds a read-only snapshot of a portal: its identity, whether it is running or has an error, its
''' session counts and a copy of its server list. The Friend field m_Portal can link the snapshot to
''' the live portal object. When that link is Nothing, ItemKeys, ItemValues and CurrentUsers return
''' empty arrays and the indexer returns Nothing. ItemValues is built from ItemKeys, so entry i of
''' each array belongs to the same item.
''' </summary>
Public Structure PortalInfo
  Public ReadOnly Guid As String
  Public ReadOnly Name As String
  Public ReadOnly DBName As String
  Public ReadOnly IsRunning As Boolean
  Public ReadOnly HasError As Boolean
  Public ReadOnly SessionCount As Integer
  Public ReadOnly SessionCountProcessors As Integer
  Public ReadOnly SessionCountNamed As Integer
  Public ReadOnly SessionCountConcurrent As Integer
  Public ReadOnly ServerInfo() As String

  Public ReadOnly Property ItemKeys() As String()
    Get
      If m_Portal Is Nothing Then Return New String() {}
      ' The keys are copied out of the portal's item dictionary and then sorted, so the order does
      ' not depend on the dictionary's enumeration.
      Dim retval(0 To m_Portal.m_items.Count - 1) As String
      m_Portal.m_items.Keys.CopyTo(retval, 0)
      Array.Sort(retval)
      Return retval
    End Get
  End Property
  Public ReadOnly Property ItemValues() As String()
    Get
      If m_Portal Is Nothing Then Return New String() {}
      Dim keys() As String = Me.ItemKeys
      Dim retval(0 To keys.GetUpperBound(0)) As String
      ' Each value is looked up by its sorted key through the default Item property, so retval(i)
      ' pairs with ItemKeys(i). A Nothing value becomes an empty string, so both arrays have the
      ' same length.
      For i As Integer = 0 To keys.GetUpperBound(0)
        If Me(keys(i)) IsNot Nothing Then
          retval(i) = Me(keys(i)).ToString
        Else
          retval(i) = ""
        End If
      Next
      Return retval
    End Get
  End Property
  Public ReadOnly Property CurrentUsers() As String()
    Get
      Dim retval() As String = New String() {}
      If m_Portal Is Nothing Then Return retval
      ' The lock is held while the array is sized and filled, so the count and the enumeration see
      ' the same sessions. Each entry looks like "alice (PC1) [browser]", and entries are sorted
      ' after the lock is released.
      SyncLock m_Portal.m_Sessions
        ReDim retval(0 To m_Portal.m_Sessions.Count - 1)
        Dim i As Integer = 0
        For Each S As Session In m_Portal.m_Sessions.Values
          retval(i) = S.m_UserName & " (" & S.m_ComputerName & ") [" & S.m_BrowserVersion & "]"
          i += 1
        Next
      End SyncLock
      Array.Sort(retval)
      Return retval
    End Get
  End Property
  ''' <summary>
  ''' The constructor never sets this field, so a new snapshot has no live link until Friend code
  ''' assigns it.
  ''' </summary>
  Friend m_Portal As Portal
  Friend Sub New(ByVal _guid As String, ByVal _name As String, ByVal _dbname As String, ByVal _isrunning As Boolean, ByVal _sessionCount As Integer, ByVal _sessionCountNamed As Integer, ByVal _sessionCountConcurrent As Integer, ByVal _sessionCountProcessors As Integer, ByVal _servers() As String, ByVal _hasError As Boolean)
    Guid = _guid
    Name = _name
    DBName = _dbname
    IsRunning = _isrunning
    HasError = _hasError
    SessionCount = _sessionCount
    SessionCountProcessors = _sessionCountProcessors
    SessionCountNamed = _sessionCountNamed
    SessionCountConcurrent = _sessionCountConcurrent
    ' The server names are copied into a new array, so later changes to the caller's array do not
    ' show up in ServerInfo.
    ReDim ServerInfo(0 To _servers.GetUpperBound(0))
    For i As Integer = 0 To _servers.GetUpperBound(0)
      ServerInfo(i) = _servers(i)
    Next
  End Sub
  Default Public ReadOnly Property Item(ByVal key As String) As Object
    Get
      If m_Portal Is Nothing Then Return Nothing
      Return m_Portal.Item(key)
    End Get
  End Property

End Structure
