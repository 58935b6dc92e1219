' Carries an RPC request ID, the owning portal's guid and the application. A request can be built
' from a session, from a portal, or from a PortalInfo snapshot. The indexer reads a registry entry
' by item guid from a storage group, and a user-specific value takes precedence over the shared
' default.
Imports OblaTec.PelriVex.Transactions
Public Class RPCRequest
  Public ReadOnly Session As Session
  Dim m_requestID As Long
  Public ReadOnly Portal As String
  Dim m_Portal As Portal


  Default ReadOnly Property RegistryValue(ByVal guid As String) As String
    Get
      Dim S As StorageGroup
      ' When the request was built from a portal, there is no session, so the storage group comes
      ' from that portal's StorageGroupInfo.
      If Session Is Nothing Then
        S = m_Portal.StorageGroupInfo.Create(True)
      Else
        S = Session.App.GetSystemStorageGroup(Session, True)
      End If
      Dim userFilter As String = ""
      If Session IsNot Nothing Then userFilter = " OR UserRegistryEntry_User_ID = " & Session.UserID
      ' Single quotes in the guid are doubled so it stays inside the SQL literal. The query
      ' returns the shared rows (user ID NULL) and, when there is a session, also that user's own
      ' rows.
      Dim reader As IDataReader = S.GetDataReader("SELECT UserRegistryEntry_User_ID,UserRegistryEntry_Value FROM tbw2UserRegistryEntries WHERE UserRegistryEntry_RegistryEntry_ID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(guid, "'", "''") & "') AND (UserRegistryEntry_User_ID IS NULL" & userFilter & ")")
      Dim VBase As String = Nothing
      Do While reader.Read
        Dim User As Object = reader.GetValue(0)
        Dim Value As Object = reader.GetValue(1)
        If Value Is DBNull.Value Then Value = Nothing
        ' The first shared row is kept only until a user row arrives. For example, with rows
        ' (NULL,"a") and (5,"b") in either order, the result is "b". With only (NULL,"a"), the
        ' result is "a". With no rows, it is Nothing.
        If User Is DBNull.Value Then
          If VBase Is Nothing Then VBase = CStr(Value)
        Else
          VBase = CStr(Value)
        End If
      Loop
      S.Close()
      Return VBase
    End Get
  End Property
  Friend m_app As Application

  Public ReadOnly Property RequestID() As Long
    Get
      Return m_requestID
    End Get
  End Property
  Sub New(ByVal sess As Session, ByVal reqID As Long)
    Session = sess
    m_requestID = reqID
    ' Only the portal guid is taken from the session here; m_Portal is left unset on this path.
    m_app = sess.Application
    Portal = Session.Portal
  End Sub
  Friend Sub New(ByVal p As Portal, ByVal reqID As Long)
    m_requestID = reqID
    Portal = p.Guid
    m_Portal = p
    m_app = p.Application()
  End Sub
  Public Sub New(ByVal p As PortalInfo, ByVal reqID As Long)
    m_requestID = reqID
    Portal = p.Guid
    m_Portal = p.m_Portal
    m_app = m_Portal.Application()
  End Sub
  Public ReadOnly Property GetPortalInfo() As PortalInfo
    Get
      ' Each read asks the application for a fresh snapshot for the stored portal guid.
      Return m_app.GetPortalInfo(Portal)
    End Get
  End Property
End Class
