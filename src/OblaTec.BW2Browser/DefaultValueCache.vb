Imports System.Collections
Imports System.Globalization

Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Application


Public Class DefaultValueCache

    ''' <summary>
    ''' Declared WithEvents so the handlers at the end keep both lookup tables in step with item
    ''' changes.
    ''' </summary>
    Private WithEvents m_App As Application

    Private m_Portal As Portal

    'DefaultValueCacheKeys(lower(BusinessObject_Guid)) -> Item_ID
    Private m_DefaultValueCacheKeys As New Hashtable
    ''' <summary>
    ''' Maps Item_ID to the lower-case business object GUID. DeleteItem uses it to find the forward
    ''' key from an item ID alone.
    ''' </summary>
    Private m_DefaultValueReverseCache As New Hashtable

    Private m_DefaultCachedIDs As New Hashtable
    Private m_BOID As Long

    ''' <summary>
    ''' GUID of the business object type whose items hold the default-value mapping. The event
    ''' handlers ignore items of any other type.
    ''' </summary>
    Private m_BOGuid As String = "617c0b0a-d1b2-4add-a27f-da0e2416721e"

#Region " Constructors "

    Friend Sub New(ByVal portal As Portal)
        m_Portal = portal
        m_App = m_Portal.Application
    End Sub

#End Region


    ''' <summary>
    ''' Matches the GUID case-insensitively to its mapping item, then reads that item's
    ''' DefaultValue_Item_ID. Returns 0 when no mapping item is known.
    ''' </summary>
    Public Function GetItemDefaultValue(BOGuid As String) As Long
        Dim Key As String = BOGuid.ToLower(CultureInfo.InvariantCulture)
        If m_DefaultValueCacheKeys.ContainsKey(Key) Then
            Return GetValue(CLng(m_DefaultValueCacheKeys.Item(Key)))
        End If
        Return 0
    End Function

    Private Function GetCachedString(ByVal Values() As String, ByVal CachedProps() As String, ByVal prop As String, Optional ByVal defVal As String = "") As String
        Dim Idx As Integer = Array.IndexOf(CachedProps, prop)
        ' Also returns defVal when Values is shorter than the property list. A Nothing value gives
        ' an empty string, not defVal.
        If Idx < 0 OrElse Idx > Values.GetUpperBound(0) Then Return defVal
        Return If(Values(Idx), "")
    End Function

    Private Function GetCachedValue(ByVal Values() As String, ByVal CachedProps() As String, ByVal prop As String, Optional ByVal defVal As Integer = 0) As Integer
        Dim Idx As Integer = Array.IndexOf(CachedProps, prop)
        If Idx < 0 OrElse Idx > Values.GetUpperBound(0) Then Return defVal
        Return CInt(Values(Idx))
    End Function


    Private Function GetValue(ByVal CachedID As Long) As Long
        Dim ci As Cache.CacheItem = m_Portal.Cache.GetCacheItem(CachedID)
        ' CachedProperties names the entries of Values in the same order. For example,
        ' "Name;DefaultValue_Item_ID" with Values {"A","42"} gives index 1 and the result 42.
        Dim CachedProps() As String = Split(m_Portal.ConfigurationInfo.BusinessObjectInfos(ci.BOID).CachedProperties, ";")
        Return GetCachedValue(ci.Values, CachedProps, "DefaultValue_Item_ID", 0)
    End Function

    Friend Sub Load()
        ' If the mapping type is not configured, this returns at once and leaves m_BOID at 0.
        If Not m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(m_BOGuid) Then Exit Sub
        m_BOID = m_Portal.ConfigurationInfo.BusinessObjectInfos(m_BOGuid).ID

        ' If two items carry the same GUID, the later one wins the forward entry.
        For Each ItemID As Long In m_Portal.Cache.GetCachedIDs(m_BOID)
            Dim bo_guid As String = m_Portal.Cache.GetItemText(ItemID, "[{DefaultValue_BusinessObject_Guid}]").ToLower(CultureInfo.InvariantCulture)
            m_DefaultValueCacheKeys.Item(bo_guid) = ItemID
            m_DefaultValueReverseCache.Item(ItemID) = bo_guid
        Next

    End Sub

    Private Sub DeleteItem(ByVal ItemID As Long)
        Dim Key As Object = m_DefaultValueReverseCache(ItemID)

        If Not Key Is Nothing Then
            m_DefaultValueCacheKeys.Remove(Key)
            m_DefaultValueReverseCache.Remove(ItemID)
        End If

    End Sub


    Private Sub UpdateItem(ByVal ItemID As Long)

        Try
            ' Resolves the type here in case Load ran before the type was configured.
            If m_BOID = 0 AndAlso m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(m_BOGuid) Then
                m_BOID = m_Portal.ConfigurationInfo.BusinessObjectInfos(m_BOGuid).ID
            End If
            ' Removes the old entry first so that a changed GUID leaves no stale key. The item is
            ' added back only if it is still cached and belongs to the mapping type. Any error is
            ' swallowed and leaves the item unmapped.
            DeleteItem(ItemID)

            If m_Portal.Cache.CacheExists(ItemID) AndAlso m_Portal.Cache.GetItemBOID(ItemID) = m_BOID Then

                Dim bo_guid As String = m_Portal.Cache.GetItemText(ItemID, "[{DefaultValue_BusinessObject_Guid}]").ToLower(CultureInfo.InvariantCulture)

                m_DefaultValueCacheKeys.Item(bo_guid) = ItemID
                m_DefaultValueReverseCache.Item(ItemID) = bo_guid

            End If

        Catch
        End Try

    End Sub


#Region " Cache Maintenance Events "

    Private Sub m_App_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemCreated
        If boi.GUID = m_BOGuid Then UpdateItem(ItemID)
    End Sub

    Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemUpdated
        If boi.GUID = m_BOGuid Then UpdateItem(ItemID)
    End Sub

    Private Sub m_App_ItemDelete(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemDelete
        If boi.GUID = m_BOGuid Then DeleteItem(ItemID)
    End Sub

    Private Sub m_App_CacheChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal Delete As Boolean) Handles m_App.CacheChanged
        If boi.GUID = m_BOGuid Then
            ' The Delete flag chooses between removing the entry and refreshing it from the cache.
            If Delete Then DeleteItem(ItemID) Else UpdateItem(ItemID)
        End If
    End Sub

#End Region

End Class
