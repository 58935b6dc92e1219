' Keeps an in-memory map from "SQLTemplate."-prefixed keys to text for the business object with a
' fixed GUID, and hands that map to business items as SQL replacements. Load fills it from the
' portal cache and then overrides texts with the column for the current SQL template index. The
' application's create, update, delete and cache-change events keep it current afterwards. Three
' dictionaries share state: id to key, key to id, and key to text. Key lookups ignore case, and
' the first two dictionaries mirror each other.
Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Public Class TextElementCache

#Region "Class Fields"
  Private WithEvents m_App As Application
  Private m_Portal As Portal
  Private m_TextElementCacheKeys As Dictionary(Of String, Long) = New Dictionary(Of String, Long)(StringComparer.InvariantCultureIgnoreCase)
  Private m_TextElementCacheIDs As Dictionary(Of Long, String) = New Dictionary(Of Long, String)
  Private m_BOID As Long
  Private m_TextElementCacheKeyValue As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
#End Region

  Friend Sub New(ByVal portal As Portal)
    Me.m_Portal = portal
    Me.m_App = Me.m_Portal.Application
  End Sub

#Region "SQL Management"
  Friend Sub GetSQLReplacements(ByVal bi As BusinessObjects.BusinessItem)
    ' Assigns the live dictionary, so later cache updates are visible to the item without calling
    ' this again.
    bi.m_SqlReplacements = Me.m_TextElementCacheKeyValue
  End Sub

  Friend Function GetSortedSQLReplacements(ByVal boi As BusinessObjectInfo) As System.Collections.IDictionary
    Return Me.m_TextElementCacheKeyValue
  End Function

  Public Function HasSQLReplacement(ByVal key As String) As Boolean
    Return Me.m_TextElementCacheKeyValue.ContainsKey(key)
  End Function
  Public Function SQLReplacement(ByVal key As String) As String
    Return Me.m_TextElementCacheKeyValue(key)
  End Function
#End Region

#Region "Cache Management"
  ''' <summary>
  ''' Round-trips through the id and returns the key with its stored spelling, so
  ''' "sqltemplate.orders" yields "SQLTemplate.Orders". solutionGuid is not used, and an unknown key
  ''' throws KeyNotFoundException.
  ''' </summary>
  Friend Function GetKey(ByVal key As String, ByVal solutionGuid As String) As String
    Return Me.m_TextElementCacheIDs(Me.m_TextElementCacheKeys(key))
  End Function
  Friend Function GetSolutionGuid(ByVal key As String) As String
    Dim itemId As Long = Me.m_TextElementCacheKeys(key)
    Return Me.m_Portal.Cache.GetItemText(itemId, "[{TextElement_BusinessSolution_Guid}]")
  End Function
#End Region

#Region "Private Functions"
  Friend Sub Load()
    Dim BOIs = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos
    Dim boiKey As String = "dd3f09c5-bf99-41eb-8e80-1abd57dc6680"
    If BOIs.Exists(boiKey) Then
      Me.m_BOID = BOIs(boiKey).ID
      ' The column suffix is the template index padded to two digits, so index 3 reads
      ' TextElement_Text03; rows with empty text in that column are excluded.
      Dim Table As Table = Me.m_Portal.GetTableNoCacheUpdate("SELECT TextElement_ID, TextElement_Text" & Format(m_Portal.DBHelper.SQLTemplateIndex, "00") & " FROM tbw2TextElements WHERE TextElement_Text" & Format(m_Portal.DBHelper.SQLTemplateIndex, "00") & " NOT LIKE ''")

      Dim ids = Me.m_Portal.Cache.GetCachedIDs(Me.m_BOID)
      For Each id In ids
        ' Keys are prefixed, so the text-element key Orders becomes SQLTemplate.Orders.
        Dim templateKey As String = "SQLTemplate." & Me.m_Portal.Cache.GetItemText(id, "[{TextElement_Key}]")
        Dim templateText As String = Me.m_Portal.Cache.GetItemText(id, "[{TextElement_Text}]")
        Dim index As Integer = Table.GetRowIndex(id, 0)
        ' A found row means the template-specific column has text for this item, and that text
        ' replaces the cached one.
        If index >= 0 Then
          templateText = CStr(Table.GetValue(index, 1))
        End If
        Me.m_TextElementCacheKeyValue(templateKey) = templateText
        ' When two items share a key, the later text overwrites the value, but the id mappings
        ' stay with the first item.
        If Not Me.m_TextElementCacheKeys.ContainsKey(templateKey) Then
          Me.m_TextElementCacheIDs.Add(id, templateKey)
          Me.m_TextElementCacheKeys.Add(templateKey, id)
        End If
      Next
    End If
  End Sub
#End Region

#Region "Cache Maintenance"
  Private Sub m_App_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemDelete
    If boi.GUID = "dd3f09c5-bf99-41eb-8e80-1abd57dc6680" AndAlso Me.m_TextElementCacheIDs.ContainsKey(ItemID) Then
      ' The key is read from the id map before that entry is removed, so removing from the id map
      ' has to stay last.
      Me.m_TextElementCacheKeyValue.Remove(Me.m_TextElementCacheIDs(ItemID))
      Me.m_TextElementCacheKeys.Remove(Me.m_TextElementCacheIDs(ItemID))
      Me.m_TextElementCacheIDs.Remove(ItemID)
    End If
  End Sub

  Private Sub m_App_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemCreated
    Try
      ' Items already known by id, or whose key is already taken by another item, are ignored; any
      ' exception is swallowed so event handling continues.
      If boi.GUID = "dd3f09c5-bf99-41eb-8e80-1abd57dc6680" AndAlso Me.m_Portal.Cache.CacheExists(ItemID) AndAlso Not Me.m_TextElementCacheIDs.ContainsKey(ItemID) Then
        Dim templateKey As String = "SQLTemplate." & Me.m_Portal.Cache.GetItemText(ItemID, "[{TextElement_Key}]")
        If Not Me.m_TextElementCacheKeys.ContainsKey(templateKey) Then
          Dim templateText As String = Me.m_Portal.Cache.GetItemText(ItemID, "[{TextElement_Text}]")
          Me.m_TextElementCacheKeyValue(templateKey) = templateText
          Me.m_TextElementCacheIDs.Add(ItemID, templateKey)
          Me.m_TextElementCacheKeys.Add(templateKey, ItemID)
        End If
      End If
    Catch
    End Try
  End Sub

  Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUpdated
    If boi.GUID = "dd3f09c5-bf99-41eb-8e80-1abd57dc6680" Then
      Me.UpdateItem(ItemID)
    End If
  End Sub

  Private Sub UpdateItem(ByVal ItemID As Long)
    Try
      ' Resolves the business object id here if Load did not set it.
      If Me.m_BOID = 0 AndAlso Me.m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists("dd3f09c5-bf99-41eb-8e80-1abd57dc6680") Then
        Me.m_BOID = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos("dd3f09c5-bf99-41eb-8e80-1abd57dc6680").ID
      End If
      If Me.m_Portal.Cache.CacheExists(ItemID) AndAlso Me.m_Portal.Cache.GetItemBOID(ItemID) = Me.m_BOID Then
        Dim TextElementKey As String = "SQLTemplate." & Me.m_Portal.Cache.GetItemText(ItemID, "[{TextElement_Key}]")
        Dim TextElementValue As String = Me.m_Portal.Cache.GetItemText(ItemID, "[{TextElement_Text}]")
        ' The text is refreshed before the checks below, so even an early return keeps the value
        ' current.
        Me.m_TextElementCacheKeyValue(TextElementKey) = TextElementValue
        Dim oldKey As String = Nothing
        If Me.m_TextElementCacheIDs.TryGetValue(ItemID, oldKey) AndAlso oldKey = TextElementKey Then Return
        If Me.m_TextElementCacheKeys.ContainsKey(TextElementKey) Then Return
        If Not Me.m_TextElementCacheIDs.ContainsKey(ItemID) Then 'for brand new item or if there is no reference in the cache for this ID
          Me.m_TextElementCacheIDs.Add(ItemID, TextElementKey)
          Me.m_TextElementCacheKeys.Add(TextElementKey, ItemID)
        ElseIf Not Me.m_TextElementCacheKeys.ContainsKey(TextElementKey) Then 'Key Changed
          Me.m_TextElementCacheKeyValue.Remove(Me.m_TextElementCacheIDs(ItemID))
          Me.m_TextElementCacheKeys.Remove(Me.m_TextElementCacheIDs(ItemID))
          Me.m_TextElementCacheIDs(ItemID) = TextElementKey
          Me.m_TextElementCacheKeys.Add(TextElementKey, ItemID)
        End If
      Else 'item is deleted
        If Me.m_TextElementCacheIDs.ContainsKey(ItemID) Then 'item was previously cached
          Me.m_TextElementCacheKeyValue.Remove(Me.m_TextElementCacheIDs(ItemID))
          Me.m_TextElementCacheKeys.Remove(Me.m_TextElementCacheIDs(ItemID))
          Me.m_TextElementCacheIDs.Remove(ItemID)
        End If
      End If
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Deletes reuse the delete handler; everything else goes through UpdateItem, which also adds
  ''' unknown items.
  ''' </summary>
  Private Sub m_App_CacheChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal delete As Boolean) Handles m_App.CacheChanged
    If boi.GUID = "dd3f09c5-bf99-41eb-8e80-1abd57dc6680" Then
      If delete Then
        Me.m_App_ItemDelete(ItemID, boi)
      Else
        Me.UpdateItem(ItemID)
      End If
    End If
  End Sub
#End Region

End Class
