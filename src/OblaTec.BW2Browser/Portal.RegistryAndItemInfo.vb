' Per-user and global registry values are read, cached and written as business items, and item
' IDs, GUIDs and business object IDs are mapped to one another through Portal's own caches before
' falling back to SQL on tbw2Items. Reads of RegistryEntry go through GetUserRegistryEntryValue,
' which checks m_htRegCache first; writes update m_htRegCache and then create or open the matching
' item. ValidateRegistryValue rewrites Decimal values on both paths: commas become dots when
' storing, and values are re-parsed when reading. GetItemIDbyGUID and GetItemBOID share
' m_GUID2IDCache and m_BOIDCache with SetItemCache and RemoveItemInfoCache, storing either the
' found Long or a CacheException marker for a miss. WriteDeleteMutation only queues SQL into a
' DBScript the caller supplies and executes.
Option Strict Off
Option Explicit On


Imports OblaTec.BW2Global.Lazy
Imports OblaTec.BW2Global
Imports System.Security.Cryptography
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Caching
Imports System.Globalization
Imports System.Reflection
Imports System.Net.Mail
Imports Nortavex.WindowsCredentials
Imports Nortavex.ObjectModel
Imports Nortavex.BarcodeScan4Net
Imports Nortavex.XAdESEnhancement
Imports NCrontab
Imports System.ServiceProcess
Imports OblaTec.BW2Browser.Mail
Imports Newtonsoft.Json.Linq

Partial Public Class Portal
    Implements IDisposable


#Region " rregistry helper"
    ''' <summary>
    ''' Reads return the value for the current User. Writes first store Value in m_htRegCache under
    ''' the key "guid.userID", before any validation or saving. For the real user, the row is found
    ''' by scanning cached items. For an impersonated user, the write goes to
    ''' SetUserRegistryEntryValue, which finds the row by SQL.
    ''' </summary>
    Public Property RegistryEntry(ByVal EntryGuid As String) As String
        Get
            Return Me.GetUserRegistryEntryValue(EntryGuid, Me.User.ID)
        End Get
        Set(ByVal Value As String)
            Dim userID As Long = Me.User.ID
            Me.m_htRegCache(EntryGuid & "." & userID) = Value
            If userID = Me.RealUser.ID Then
                If Me.Cache.IsCached(EntryGuid) Then
                    Dim cacheitem As Cache.CacheItem = Me.Cache.GetCacheItem(EntryGuid)
                    ' Storing uses UseLocalRegion False, so for a Decimal entry "1,5" is saved as
                    ' "1.5".
                    Value = ValidateRegistryValue(cacheitem.ID, Value, False)
                    Dim regEntrycacheID As Long
                    Dim regEntryBOID As Long = Me.GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")
                    Dim regEntryFieldIndex As Integer = Me.Cache.GetCacheFieldIndex(regEntryBOID, "UserRegistryEntry_RegistryEntry_ID")
                    Dim regEntryUserFieldIndex As Integer = Me.Cache.GetCacheFieldIndex(regEntryBOID, "UserRegistryEntry_User_ID")
                    Dim ValueFieldIndex As Integer = Me.Cache.GetCacheFieldIndex(regEntryBOID, "UserRegistryEntry_Value")

                    ' EditableByUser decides which row receives the value: the user's own row when
                    ' true, or the global row (user empty or "0") when false.
                    Dim bUserRegEntry As Boolean = CBool(Me.Cache.GetItemText(cacheitem.ID, "[{RegistryEntry_EditableByUser}]"))

                    Dim tableSettingID As Long = 0
                    ' Scans every cached item of the user-registry-entry business object. If
                    ' several rows match, the last one seen wins.
                    For Each regEntrycacheID In Me.Cache.GetCachedIDs(regEntryBOID)
                        Dim cii As Cache.CacheItem = Me.Cache.GetCacheItem(regEntrycacheID)


                        'find the entry
                        If CLng(cii.Values(regEntryFieldIndex)) = cacheitem.ID Then
                            ' Global rows are claimed only for entries that are not user-editable.
                            ' Continue For stops the per-user test below from running on such a
                            ' row.
                            If cii.Values(regEntryUserFieldIndex) = "" OrElse cii.Values(regEntryUserFieldIndex) = "0" Then
                                If bUserRegEntry = False Then
                                    tableSettingID = cii.ID
                                End If
                                Continue For
                            End If
                        End If

                        ' For user-editable entries, only a row whose User_ID equals the current
                        ' User.ID is chosen, so the global row is never overwritten from here.
                        If bUserRegEntry AndAlso CLng(cii.Values(regEntryFieldIndex)) = cacheitem.ID AndAlso CLng(cii.Values(regEntryUserFieldIndex)) = Me.User.ID Then
                            'update Value
                            tableSettingID = cii.ID
                        End If
                    Next

                    Dim regEntryItem As BusinessItem = Nothing
                    Try
                        ' With no matching row, a new item is created. User_ID is set only for
                        ' editable entries, so a non-editable entry gets a new global row.
                        If tableSettingID = 0 Then
                            regEntryItem = Me.CreateItem("e4d0ec4a-a166-4b54-94c8-e66de76da9cf", False)
                            regEntryItem.Properties("UserRegistryEntry_RegistryEntry_ID").Value = cacheitem.ID
                            If bUserRegEntry Then
                                regEntryItem.Properties("UserRegistryEntry_User_ID").Value = Me.User.ID
                            End If
                        Else
                            regEntryItem = Me.Application.OpenItem(tableSettingID, BusinessItem.OpenStyle.OpenForWrite, Me.ConfigurationInfo.BusinessObjectInfos(regEntryBOID))
                        End If
                        regEntryItem.Properties("UserRegistryEntry_Value").Value = Value
                        regEntryItem.SaveAndClose()
                    Catch ex As Exception
                        ' The item is closed before the exception is traced and rethrown
                        ' unchanged, so a failed save does not leave it open.
                        If regEntryItem IsNot Nothing Then regEntryItem.Close()
                        Me.Trace.BW2Trace(ex, Me)
                        Throw
                    End Try

                Else
                    ' An EntryGuid unknown to Cache throws, although m_htRegCache above already
                    ' holds the value.
                    Throw New BW2Exception("registry entry not found")
                End If
            Else
                SetUserRegistryEntryValue(EntryGuid, userID, Value, Nothing)
            End If
        End Set
    End Property


    ''' <summary>
    ''' An empty value gives False. Any other text goes to TextConverter.ToBoolean with False as its
    ''' fallback. Unlike the overload below, this one does not check Cache first.
    ''' </summary>
    Public Function RegistryEntryBoolean(EntryGuid As String) As Boolean
        Dim sValue As String
        Dim bValue As Boolean
        sValue = Me.RegistryEntry(EntryGuid)
        If sValue = "" Then
            bValue = False
        Else
            bValue = TextConverter.ToBoolean(sValue, False)
        End If
        Return bValue
    End Function

    ''' <summary>
    ''' When EntryGuid is not in Cache, DefaultIfUnknownRegistry is returned without reading. A
    ''' known entry whose value is empty still gives False, not the default.
    ''' </summary>
    Public Function RegistryEntryBoolean(EntryGuid As String, ByVal DefaultIfUnknownRegistry As Boolean) As Boolean
        Dim sValue As String
        Dim bValue As Boolean

        If Me.Cache.IsCached(EntryGuid) = False Then
            bValue = DefaultIfUnknownRegistry
        Else
            sValue = Me.RegistryEntry(EntryGuid)
            If sValue = "" Then
                bValue = False
            Else
                bValue = TextConverter.ToBoolean(sValue, False)
            End If
        End If
        Return bValue
    End Function

    ''' <summary>
    ''' An empty value gives 0. Any other value goes through CDec, which uses the current culture
    ''' and throws InvalidCastException on text it cannot convert.
    ''' </summary>
    Public Function RegistryEntryDecimal(EntryGuid As String) As Decimal
        Dim dValue As Decimal
        Dim sValue As String
        sValue = Me.RegistryEntry(EntryGuid)

        If sValue = "" Then
            dValue = CDec(0)
        Else
            dValue = CDec(sValue)
        End If
        Return dValue
    End Function

    ''' <summary>
    ''' The registry value is taken as the GUID of another item, which is resolved to its ID and
    ''' formatted with CacheFormat. GetItemIDbyGUID throws on an unknown GUID, so the empty result
    ''' only covers an empty value or an ID of 0.
    ''' </summary>
    Public Function RegistryEntryItemText(EntryGuid As String, ByVal CacheFormat As String) As String
        Dim i As Long
        Dim itemText As String
        Dim sValue As String

        sValue = Me.RegistryEntry(EntryGuid)

        If sValue = "" Then
            itemText = ""
        Else
            i = Me.GetItemIDbyGUID(sValue)
            If i = 0 Then
                itemText = ""
            Else
                ' The formatted text is validated against the referenced item's own
                ' RegistryEntry_ContentType.
                itemText = ValidateRegistryValue(i, Me.Cache.GetItemText(i, CacheFormat), True)
            End If
        End If
        Return itemText
    End Function

    ''' <summary>Set registry entry value in user specific table (tbw2tableUser)</summary>
    ''' <remarks></remarks>
    Public Sub SetUserRegistryEntryValue(ByVal EntryGuid As String, ByVal UserID As Long, ByVal Value As String, Optional ByVal dbs As DBScript = Nothing)
        ' Looks up by SQL only the row for exactly this UserID, never the global row, and creates
        ' one with both IDs when none exists. When dbs is given, the save is added to that script
        ' instead of running at once.
        If Me.Cache.IsCached(EntryGuid) Then
            Dim cacheItem As Cache.CacheItem = Me.Cache.GetCacheItem(EntryGuid)
            Dim regEntryBOID As Long = Me.GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")
            ' GetSQLValue yielding Nothing converts to 0 under CLng, which selects the create
            ' branch.
            Dim tableSettingID As Long = CLng(Me.GetSQLValue("SELECT UserRegistryEntry_ID FROM tbw2UserRegistryEntries WHERE UserRegistryEntry_User_ID=" & UserID & " AND UserRegistryEntry_RegistryEntry_ID=" & cacheItem.ID))
            Dim regEntryItem As BusinessItem = Nothing
            Try
                Value = ValidateRegistryValue(cacheItem.ID, Value, False)
                If tableSettingID = 0 Then
                    regEntryItem = Me.CreateItem("e4d0ec4a-a166-4b54-94c8-e66de76da9cf", False)
                    regEntryItem.Properties("UserRegistryEntry_RegistryEntry_ID").Value = cacheItem.ID
                    regEntryItem.Properties("UserRegistryEntry_User_ID").Value = UserID
                Else
                    regEntryItem = Me.Application.OpenItem(tableSettingID, BusinessItem.OpenStyle.OpenForWrite, Me.ConfigurationInfo.BusinessObjectInfos(regEntryBOID))
                End If
                regEntryItem.Properties("UserRegistryEntry_Value").Value = Value
                If dbs Is Nothing Then
                    regEntryItem.SaveAndClose()
                Else
                    regEntryItem.SaveAndCloseToDBScript(dbs, False)
                End If
            Catch ex As Exception
                If regEntryItem IsNot Nothing Then regEntryItem.Close()
                Me.Trace.BW2Trace(ex, Me)
                Throw
            End Try
        Else
            Throw New BW2Exception("registry entry not found")
        End If
    End Sub

    ''' <summary>
    ''' Always creates a new row and never searches for an existing one. The user is given by GUID
    ''' rather than ID, and the save always goes into dbs.
    ''' </summary>
    Public Sub SetUserRegistryEntryValue(EntryGuid As String, ByVal UserGUID As String, ByVal Value As String, dbs As DBScript)
        If Me.Cache.IsCached(EntryGuid) Then
            Dim cacheItem As Cache.CacheItem = Me.Cache.GetCacheItem(EntryGuid)
            Dim regEntryBOID As Long = Me.GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")
            Dim regEntryItem As BusinessItem = Nothing
            Try
                Value = ValidateRegistryValue(cacheItem.ID, Value, False)
                regEntryItem = Me.CreateItem("e4d0ec4a-a166-4b54-94c8-e66de76da9cf", False)
                regEntryItem.Properties("UserRegistryEntry_RegistryEntry_ID").Value = cacheItem.ID
                ' The user reference is built from the GUID alone, with both numeric parts of
                ' ItemUniqueId left at 0, and wrapped in ResolveID.
                regEntryItem.Properties("UserRegistryEntry_User_ID").Value = New ResolveID(New ItemUniqueId(0L, 0L, UserGUID), True)
                regEntryItem.Properties("UserRegistryEntry_Value").Value = Value
                regEntryItem.SaveAndCloseToDBScript(dbs, False)
            Catch ex As Exception
                If regEntryItem IsNot Nothing Then regEntryItem.Close()
                Me.Trace.BW2Trace(ex, Me)
                Throw
            End Try
        Else
            Throw New BW2Exception("registry entry not found")
        End If
    End Sub


    ''' <summary>
    ''' Lookup order: m_htRegCache, then GetRegistryEntryValue for user 0 or the real user, then a
    ''' direct query for any other user.
    ''' </summary>
    Public Function GetUserRegistryEntryValue(EntryGuid As String, ByVal UserID As Long) As String
        Dim registryValue As Object = Me.m_htRegCache(EntryGuid & "." & UserID)
        If registryValue IsNot Nothing Then
            Return CStr(registryValue)
        ElseIf UserID = 0 OrElse UserID = Me.RealUser.ID Then
            Return Me.GetRegistryEntryValue(EntryGuid, UserID)
        ElseIf Me.Cache.IsCached(EntryGuid) Then
            Dim cacheItem As Cache.CacheItem = Me.Cache.GetCacheItem(EntryGuid)
            Dim regEntryBOID As Long = Me.GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")

            ' COALESCE maps a NULL user to 0, so global rows match the IN (UserID, 0) filter
            ' together with the user's own row.
            Dim tblUsers As Table = Me.GetTableNoCacheUpdate("SELECT UserRegistryEntry_User_ID, UserRegistryEntry_Value FROM tbw2UserRegistryEntries WHERE COALESCE(UserRegistryEntry_User_ID,0) IN (" & UserID & ", 0) AND UserRegistryEntry_RegistryEntry_ID=" & cacheItem.ID)
            Dim globalUserValue As String = Nothing
            Dim ownUserValue As String = Nothing
            Dim i As Integer
            For i = 0 To tblUsers.RowCount - 1
                If CLng(tblUsers.GetValue(i, "UserRegistryEntry_User_ID")) = 0 Then
                    globalUserValue = CStr(tblUsers.GetValue(i, "UserRegistryEntry_Value"))
                Else
                    ownUserValue = CStr(tblUsers.GetValue(i, "UserRegistryEntry_Value"))
                End If
            Next

            Dim ResultValue As String = ""

            ' The user's own row wins over the global row. For UserID 42 with rows (0,"5") and
            ' (42,"7") the result is "7". With only (0,"5") it is "5". With no rows the result is
            ' Nothing, which the next call does not find in m_htRegCache, so it queries again.
            If ownUserValue IsNot Nothing Then
                ResultValue = ValidateRegistryValue(cacheItem.ID, ownUserValue, True)
            Else
                ResultValue = ValidateRegistryValue(cacheItem.ID, globalUserValue, True)
            End If
            Me.m_htRegCache(EntryGuid & "." & UserID) = ResultValue
            Return ResultValue

        Else
            Throw New BW2Exception("registry entry not found")
        End If
    End Function

    ''' <summary>
    ''' Empty or Nothing values, and entries whose content type is not Decimal, are returned
    ''' unchanged. On read (UseLocalRegion True), "1,5" becomes "1.5", is parsed with the invariant
    ''' culture and returned through CStr in the current culture. Text holding both separators, such
    ''' as "1.234,5", makes Decimal.Parse throw FormatException.
    ''' </summary>
    Private Function ValidateRegistryValue(RegistryID As Long, ByVal Value As String, ByVal UseLocalRegion As Boolean) As String
        If Value = "" Then Return Value
        If Me.Cache.GetItemText(RegistryID, "[{RegistryEntry_ContentType}]") = "Decimal" Then
            If UseLocalRegion Then
                Dim decimalValue As Decimal
                decimalValue = Decimal.Parse(Replace(Value, ",", "."), System.Globalization.NumberFormatInfo.InvariantInfo)
                Return CStr(decimalValue)
            Else
                Return Replace(Value, ",", ".")
            End If
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Four fixed business object GUIDs are always relevant. Any other business object is relevant
    ''' when its indexer reports membership in one of the three listed groups, the same indexer
    ''' IsBOIDInGroup uses.
    ''' </summary>
    Public Function IsSecurityRelevant(ByVal boi As BusinessObjectInfo) As Boolean
        Select Case boi.GUID
            Case "6757bd16-bb73-4418-96b9-0371e087edee", "1c642167-1e80-4a0f-8524-7ddbf81bb0df", "a70bf5a4-710c-4016-9b09-f196892dbc53", "5f78a63b-a24e-45a2-9835-aeada917f64e"
                Return True
            Case Else
                If boi("0d70fd25-d854-40ac-8385-32bf89e295f3") Then Return True 'actor
                If boi("a1338756-704a-4f3e-b833-ba5588467039") Then Return True 'assembly
                If boi("7b4466cf-a052-4d5b-a283-32d1d653adf2") Then Return True 'auth pattern
        End Select
        Return False
    End Function

#End Region

#Region " methods"
    ''' <summary>
    ''' The BOID is always cached. The GUID is mapped in both directions only when it is non-empty,
    ''' which lets GetItemIDbyGUID and GetItemBOID answer without a database query.
    ''' </summary>
    Friend Sub SetItemCache(ID As Long, BOID As Long, GUID As String)
        Me.m_BOIDCache(ID) = BOID
        If GUID <> "" Then
            Me.m_GUIDCache(ID) = GUID
            Me.m_GUID2IDCache(GUID) = ID
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub RemoveItemInfoCache(ID As Long, GUID As String)
        Dim OldGuid As String = ""
        ' A missing m_GUIDCache entry gives Nothing, and CStr turns it into "", which skips the
        ' removal below.
        If ID <> 0 Then OldGuid = CStr(Me.m_GUIDCache(ID))
        If GUID <> "" Then
            Dim cachedID As Object = Me.m_GUID2IDCache(GUID)
            Dim itemID As Long = 0
            If TypeOf cachedID Is Long Then itemID = CLng(cachedID)
            Me.m_BOIDCache.Remove(itemID)
            Me.m_GUIDCache.Remove(itemID)
            Me.m_GUID2IDCache.Remove(GUID)
        End If

        If OldGuid <> "" Then
            Me.m_GUID2IDCache.Remove(OldGuid)
        End If

        Me.m_GUIDCache.Remove(ID)
        Me.m_BOIDCache.Remove(ID)
    End Sub

    ''' <summary>
    ''' Unknown item IDs throw from GetItemBOID before the configuration lookup.
    ''' </summary>
    Public Function GetItemBOGUID(ID As Long) As String
        Dim boid As Long
        boid = Me.GetItemBOID(ID)
        Return Me.ConfigurationInfo.BusinessObjectInfos(boid).GUID
    End Function

    ''' <summary>
    ''' Surrounding single quotes are trimmed, so "'abc'" is looked up as "abc". Business object
    ''' GUIDs resolve to the business object's own ID before items are checked. A miss never returns
    ''' 0; it throws ArgumentException.
    ''' </summary>
    Public Function GetItemIDbyGUID(ByVal sGUID As String) As Long
        Dim ID As Long
        If sGUID <> "" Then
            sGUID = sGUID.Trim(New Char() {"'"c})
            If sGUID <> "" Then
                If Me.ConfigurationInfo.BusinessObjectInfos.Exists(sGUID) Then
                    Return Me.ConfigurationInfo.BusinessObjectInfos(sGUID).ID
                End If

                If Me.Cache.IsCached(sGUID) Then
                    Return Me.Cache.GetCacheItem(sGUID).ID
                End If

                If Me.m_GUID2IDCache.ContainsKey(sGUID) Then
                    Dim o As Object
                    o = Me.m_GUID2IDCache(sGUID)
                    If TypeOf o Is Long Then
                        Return CLng(o)
                    Else
                        ' A CacheException marker that has not expired throws without a query. An
                        ' expired marker falls through and the database is asked again.
                        If Not (CType(o, Portal.CacheException).IsExpired) Then
                            Throw New System.ArgumentException("item not found: " & sGUID)
                        End If
                    End If
                End If

                Dim rs As ResultSet

                Using dbs As DBScript = Me.Application.CreateDBScript
                    dbs.AutomaticCacheUpdate = False
                    ' Single quotes are doubled so the GUID stays one SQL string literal.
                    dbs.AddSelect("item", "SELECT Item_ID, Item_BOID FROM tbw2Items WHERE Item_Guid = '" & Replace(sGUID, "'", "''") & "'")
                    rs = dbs.Execute
                End Using

                If rs.HasData("item") Then
                    ID = CLng(rs.GetValue("item", "Item_ID"))
                    Me.m_GUID2IDCache(sGUID) = ID
                    ' The BOID from the same row is cached as well, so a following GetItemBOID for
                    ' this ID needs no query.
                    Me.m_BOIDCache(ID) = CLng(rs.GetValue("item", "Item_BOID"))
                    Return ID
                Else
                    ' Records the miss so repeated lookups of the same GUID throw without querying
                    ' until the marker expires.
                    Me.m_GUID2IDCache(sGUID) = New CacheException("item not found")
                End If

            End If
        End If
        Throw New System.ArgumentException("item not found: " & sGUID)
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Function IsBOIDInGroup(ByVal BOID As Long, BOGroupGuid As String) As Boolean
        If Me.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
            Return Me.ConfigurationInfo.BusinessObjectInfos(BOID)(BOGroupGuid)
        Else
            Return False
        End If
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Function GetItemBOID(ID As Long) As Long
        If ID = 0 Then
            Return 0
        End If
        If Me.Cache.IsCached(ID) Then
            Return Me.Cache.GetItemBOID(ID)
        End If
        If Me.m_BOIDCache.ContainsKey(ID) Then
            ' CLng fails when the entry is a CacheException marker. The Catch then either rethrows
            ' the miss or, once the marker has expired, falls through to a fresh query.
            Try
                Return CLng(Me.m_BOIDCache(ID))
            Catch ex As Exception
                If Not (CType(Me.m_BOIDCache(ID), Portal.CacheException).IsExpired) Then
                    Throw New System.ArgumentException("item not found")
                End If
            End Try
        End If

        Dim BOID As Long
        Dim rs As ResultSet
        Using dbs As DBScript = Me.CreateDBScript()
            dbs.AutomaticCacheUpdate = False
            dbs.AddSelect("item", "SELECT Item_BOID FROM tbw2Items WHERE Item_ID=" & CStr(ID))
            rs = dbs.Execute
        End Using

        If rs.HasData("item") Then
            ' GetValue without a column name reads the single selected column, Item_BOID.
            BOID = CLng(rs.GetValue("item"))
            Me.m_BOIDCache(ID) = BOID
            Return BOID
        Else
            Me.m_BOIDCache(ID) = New CacheException("item not found")
            Throw New System.ArgumentException("item not found")
        End If
    End Function

    ''' <summary>Get item BOId for given IDs</summary>
    ''' <remarks>throws error if ID is not found</remarks>
    Public Function GetItemsBOIDs(IDs As Long()) As Long()
        ' For an empty array, GetUpperBound(0) is -1, so ResultBOID is also empty and is returned
        ' at once.
        Dim ResultBOID(IDs.GetUpperBound(0)) As Long
        If IDs.Length = 0 Then Return ResultBOID

        'prepare list of idMissing
        Dim idsMissing(IDs.GetUpperBound(0)) As String
        Dim iMissing As Integer = 0
        Dim hIDValue As New Hashtable
        Dim i As Integer

        For i = 0 To IDs.GetUpperBound(0)
            If Me.Cache.IsCached(IDs(i)) Then
                ResultBOID(i) = Me.Cache.GetItemBOID(IDs(i))
            ElseIf Me.m_BOIDCache.ContainsKey(IDs(i)) Then
                ' A CacheException marker fails the CLng, so that ID is treated as missing and
                ' queried again.
                Try
                    ResultBOID(i) = CLng(Me.m_BOIDCache(IDs(i)))
                Catch
                    idsMissing(iMissing) = CStr(IDs(i))
                    hIDValue(IDs(i)) = i
                    iMissing = iMissing + 1
                End Try
            Else
                idsMissing(iMissing) = CStr(IDs(i))
                hIDValue(IDs(i)) = i
                iMissing = iMissing + 1
            End If
        Next

        If iMissing > 0 Then
            Dim rs As ResultSet
            Using dbs As DBScript = Me.CreateDBScript()
                dbs.AutomaticCacheUpdate = False
                ' Trims idsMissing to the filled count so Join produces no trailing empty entries.
                ReDim Preserve idsMissing(iMissing - 1)
                dbs.AddSelect("item", "SELECT Item_ID,Item_BOID FROM tbw2Items WHERE Item_ID IN (" & Join(idsMissing, ",") & ")")
                rs = dbs.Execute
            End Using
            If rs.HasData("item") Then
                Dim table As Table = rs.GetTable("item")
                For i = 0 To table.RowCount - 1
                    Dim id As Long = CLng(table.GetValue(i, 0))
                    Dim boid As Long = CLng(table.GetValue(i, 1))
                    Dim index As Integer = CInt(hIDValue(id))
                    ResultBOID(index) = boid
                    Me.m_BOIDCache(id) = boid
                Next
            End If
        End If

        Return ResultBOID
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Function GetItemBusinessObjectInfo(ItemID As Long) As BusinessObjectInfo
        Dim BOID As Long = Me.GetItemBOID(ItemID)
        If BOID <> 0 AndAlso Me.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
            Return Me.ConfigurationInfo.BusinessObjectInfos(BOID)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' When sID is empty, the start is the item's own ID. Otherwise sID is an expression resolved
    ''' through ReplaceSQL and read from the item's properties. The method walks the inherit-from
    ''' chain breadth-first using cached values, and hash both collects the result and stops cycles.
    ''' An ID whose cache item has BOID 0 is still added but not followed. The start ID appears only
    ''' if the chain leads back to it. Order follows Hashtable enumeration, and an empty result
    ''' becomes "0".
    ''' </summary>
    Friend Function GetInheritanceIDs(ByVal item As BusinessItem, ByVal sID As String) As String
        Dim hash As New Hashtable
        Dim list As New ArrayList

        If sID = "" Then
            sID = CStr(item.ID)
        Else
            sID = CStr(item.Properties(item.ReplaceSQL(sID, False, Nothing, False)).Value)
        End If

        list.Add(CLng(sID))
        While list.Count > 0
            Dim id As Long = CLng(list(0))
            list.RemoveAt(0)
            Dim cii As Cache.CacheItem = Me.Cache.GetCacheItem(id)
            If cii.BOID <> 0 Then
                Dim props() As String = Split(Me.ConfigurationInfo.BusinessObjectInfos(cii.BOID).CachedProperties.ToLower(CultureInfo.InvariantCulture), ";")
                Dim index As Integer = Array.IndexOf(props, "inheritance_inheritfrom_inheritance_id")
                Dim inheritedID As Long = CLng(cii.Values(index))
                If Not (hash.ContainsKey(inheritedID)) Then
                    list.Add(inheritedID)
                    hash.Add(inheritedID, 1)
                End If
            End If
        End While

        Dim strInher As String = ""

        For Each de As DictionaryEntry In hash
            If strInher <> "" Then strInher = strInher & ","
            strInher = strInher & CStr(de.Key)
        Next

        If strInher = "" Then strInher = "0"

        Return strInher
    End Function

    ''' <summary>
    ''' Returns "0" when the cached item has BOID 0, when its business object lacks the inherit-from
    ''' cached property, or on any exception, including a failed CLng of sID.
    ''' </summary>
    Friend Function GetDependentIDs(ByVal item As BusinessItem, ByVal sID As String) As String
        Dim htDependent As New Hashtable
        Dim list As New ArrayList
        Dim strDepdendent As String = ""

        Try
            If sID = "" Then
                sID = CStr(item.ID)
            Else
                sID = CStr(item.Properties(item.ReplaceSQL(sID, False, Nothing, False)).Value)
            End If
            list.Add(CLng(sID))
            htDependent.Add(CLng(sID), 1)
            Dim cii As Cache.CacheItem = Me.Cache.GetCacheItem(CLng(sID))
            If (cii.BOID = 0) Then Return "0"
            Dim props() As String = Split(Me.ConfigurationInfo.BusinessObjectInfos(cii.BOID).CachedProperties.ToLower(CultureInfo.InvariantCulture), ";")

            If Array.IndexOf(props, "inheritance_inheritfrom_inheritance_id") < 0 Then Return "0"

            While (list.Count > 0)
                Dim id As Long = CLng(list(0))
                list.RemoveAt(0)
            End While
            htDependent.Remove(CLng(sID))
            For Each de As DictionaryEntry In htDependent
                If strDepdendent <> "" Then strDepdendent = strDepdendent & ","
                strDepdendent = strDepdendent & CStr(de.Key)
            Next
        Catch
            Return "0"
        End Try

        If strDepdendent = "" Then strDepdendent = "0"

        Return strDepdendent
    End Function

    ''' <summary>
    ''' Queues SQL into dbs only when the business object tracks mutations. itemID is inserted into
    ''' the SQL exactly as passed.
    ''' </summary>
    Friend Sub WriteDeleteMutation(ByVal dbs As DBScript, itemID As String, boid As Long, guid As String)
        Dim boi As BusinessObjectInfo = Me.ConfigurationInfo.BusinessObjectInfos(boid)
        Dim bIsNumeric As Boolean = IsNumeric(itemID)
        Dim bCacheRelated As Boolean = boi.CachedProperties.Length > 0

        If boi.TrackMutations Then
            Dim dbmutationtype As DBMutationType = DBMutationType.Delete
            Dim mutationBOTypes As TrackMutationType = boi.TrackMutations
            ' An empty guid becomes SQL NULL. A guid starting with "[{" is wrapped in quotes
            ' without escaping. Any other guid goes through CDBStr.
            If guid = "" Then
                guid = "NULL"
            ElseIf Not (guid.StartsWith("[{")) Then
                guid = CDBStr(guid)
            Else
                guid = "'" & guid & "'"
            End If
            ' A VB True converts to -1 under CInt, so Math.Abs makes the CacheRelated column 1 for
            ' true and 0 for false.
            dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_Item_Guid, Mutation_User_ID ) VALUES (" _
               & itemID & "," _
               & CStr(boid) & "," _
               & CStr(Me.SessionID) & "," _
               & CStr(Math.Abs(CInt(bCacheRelated))) & "," _
               & CStr(CByte(dbmutationtype)) & "," _
               & guid & "," _
               & CStr(Me.User.ID) & ")")
            ' A cache update row is queued only for business objects that have cached properties.
            If (bCacheRelated) Then
                dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates " & _
                       "(CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & _
                       itemID & ", " & CStr(boid) & ", " & CStr(CByte(dbmutationtype)) & ")")
            End If
        End If
    End Sub


#End Region

End Class
