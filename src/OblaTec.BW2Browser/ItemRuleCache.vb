' Keeps an index from records and columns to the formatting rules stored as cached items of one
' business object, which is found by its GUID. Load scans every cached item of that object once
' and files each rule under either the record ID it targets or the column name that begins its
' expression. After that, the application's create, update, delete and cache-change events keep
' both indexes current through UpdateItem and DeleteItem. The indexes hold only cache item IDs, so
' GetRule builds a new Rule from that item's cached values on each lookup. Lookups find rules from
' the existing cache only after Load has run.
Imports System.Globalization
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Public Class ItemRuleCache

    ''' <summary>
    ''' Event source; the handlers at the end of the class keep the indexes in step with item
    ''' changes for this object's GUID.
    ''' </summary>
    Private WithEvents m_App As Application
    Private m_Portal As Portal
    ''' <summary>
    ''' Maps a column name, taken as the lower-cased prefix of an expression, to every rule cache
    ''' item ID for it, because several rules may share a column.
    ''' </summary>
    Private m_ItemRuleCacheKeys As New MultiValueHashtable(True)
    ''' <summary>
    ''' Maps a target record ID to a single rule cache item ID; a later rule for the same record
    ''' replaces the earlier one.
    ''' </summary>
    Private m_ItemRuleCacheIDs As New Hashtable
    ''' <summary>
    ''' Maps a rule cache item ID back to its key, either a Long record ID or a String column name,
    ''' so DeleteItem knows which index to clean.
    ''' </summary>
    Private m_ItemRuleReverseCache As New Hashtable
    ''' <summary>
    ''' Set from m_BOGuid by Load, or later by UpdateItem; 0 means it has not been resolved yet.
    ''' </summary>
    Private m_BOID As Long
    Private m_BOGuid As String

    Friend Sub New(ByVal portal As Portal, ByVal BOGUID As String)
        Me.m_Portal = portal
        Me.m_BOGuid = BOGUID
        Me.m_App = Me.m_Portal.Application
    End Sub

#Region " Classes "
    ''' <summary>
    ''' Formatting read from one rule item; a TriState field is UseDefault when the item has no
    ''' value for it.
    ''' </summary>
    Public Class Rule
        Public Bold As TriState
        Public Italic As TriState
        Public Underline As TriState
        Public Strikethrough As TriState
        Public FontColor As Color
        Public BackColor As Color
        Public BorderColor As Color

        Public Expression As String
        Public PriorityNumber As Integer

    End Class
#End Region

#Region " Properties "
#End Region

#Region " Methods "
    ''' <summary>
    ''' Record-level lookup: returns Nothing when no rule targets ItemID, otherwise a newly built
    ''' Rule.
    ''' </summary>
    Public Function GetItemRule(ByVal ItemID As Long) As Rule
        If Me.m_ItemRuleCacheIDs.ContainsKey(ItemID) Then
            Return Me.GetRule(CType(Me.m_ItemRuleCacheIDs(ItemID), Long))
        Else
            Return Nothing
        End If
    End Function

    Public Function GetColumnRule(ByVal ColumnName As String) As Rule
        ' Keys were stored lower-cased with the invariant culture, so Status and STATUS both match
        ' status.
        ColumnName = ColumnName.ToLower(CultureInfo.InvariantCulture)
        If Me.m_ItemRuleCacheKeys.ContainsKey(ColumnName) Then
            ' When several rules share a column, this returns only the one LastItem picks, while
            ' GetColumnRules returns all of them.
            Return Me.GetRule(Me.m_ItemRuleCacheKeys.LastItem(ColumnName))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the column has no rules.
    ''' </summary>
    Public Function GetColumnRules(ByVal ColumnName As String) As Rule()
        ColumnName = ColumnName.ToLower(CultureInfo.InvariantCulture)
        If Me.m_ItemRuleCacheKeys.ContainsKey(ColumnName) Then
            Dim rules As ArrayList = Me.m_ItemRuleCacheKeys.ItemArrayList(ColumnName)
            If rules.Count > 0 Then
                Dim res(rules.Count - 1) As Rule
                For i As Integer = 0 To rules.Count - 1
                    res(i) = Me.GetRule(rules(i))
                Next i
                Return res
            End If
        End If
        Return Nothing
    End Function

    Private Function GetCachedString(ByVal Values() As String, ByVal CachedProps() As String, ByVal prop As String, Optional ByVal defVal As String = "") As String
        Dim pos As Integer = Array.IndexOf(CachedProps, prop)
        ' A property missing from the configured list, or a position past the values the item
        ' holds, yields defVal.
        If pos < 0 OrElse pos > Values.GetUpperBound(0) Then Return defVal
        ' A Nothing value comes back as an empty string.
        Return If(CStr(Values(pos)), "")
    End Function

    Private Function GetCachedValue(ByVal Values() As String, ByVal CachedProps() As String, ByVal prop As String, Optional ByVal defVal As Integer = 0) As Integer
        Dim pos As Integer = Array.IndexOf(CachedProps, prop)
        If pos < 0 OrElse pos > Values.GetUpperBound(0) Then Return defVal
        ' A non-numeric string throws here through the Integer conversion.
        Return CType(Values(pos), Integer)
    End Function

    Private Function GetRule(ByVal CachedID As Long) As Rule
        Dim CacheItem As BW2Browser.Cache.CacheItem = Me.m_Portal.Cache.GetCacheItem(CachedID)
        ' CachedProperties is a semicolon list that gives the order of CacheItem.Values; for
        ' example, A;ItemRule_Bold puts the bold value at index 1.
        Dim CachedProps() As String = Split(Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(CacheItem.BOID).CachedProperties, ";")
        ' Stored flags are negated into TriState: 1 gives -1 (True), 0 gives 0 (False), and a
        ' missing value defaults to 2, which gives -2 (UseDefault). Colors are ARGB integers, so a
        ' missing color is 0, which is fully transparent black.
        Return New Rule With {.Bold = -GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_Bold", 2), _
            .Italic = -GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_Italic", 2), _
            .Underline = -GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_Underline", 2), _
            .Strikethrough = -GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_Strikethrough", 2), _
            .FontColor = Color.FromArgb(GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_FontColor", 0)), _
            .BackColor = Color.FromArgb(GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_BackColor", 0)), _
            .BorderColor = Color.FromArgb(GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_BorderColor", 0)), _
            .Expression = GetCachedString(CacheItem.Values, CachedProps, "ItemRule_Expression", ""), _
            .PriorityNumber = GetCachedValue(CacheItem.Values, CachedProps, "ItemRule_PriorityNumber", 0)}
    End Function

#End Region

#Region " Friend Methods "
    Friend Sub Load()

        ' If the GUID is not configured, nothing is loaded and m_BOID stays 0.
        If Me.m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.m_BOGuid) Then
            Me.m_BOID = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(Me.m_BOGuid).ID
            Dim itemIDs() As Long = Me.m_Portal.Cache.GetCachedIDs(Me.m_BOID)
            Dim rulekey As String
            For Each ItemID As Long In itemIDs
                ' check if we have a value
                rulekey = Me.m_Portal.Cache.GetItemText(ItemID, "[{ItemRule_Expression}]").ToLower(CultureInfo.InvariantCulture)

                ' try to find the link separator
                Dim pos As Integer = rulekey.IndexOfAny(" =<>".ToCharArray)

                Dim ruleItemText As String = Me.m_Portal.Cache.GetItemText(ItemID, "[{ItemRule_Item_ID}]")
                Dim ruleItemID As Long
                ' An expression with a separator is a column rule unless it has a nonzero record
                ' ID. Any other rule is read as a record rule, and CLng throws on a non-numeric
                ' ItemRule_Item_ID, ending the load.
                If pos >= 0 AndAlso Not (Long.TryParse(ruleItemText, ruleItemID) AndAlso ruleItemID <> 0) Then
                    ' For example, the expression Status = 'Open' is lower-cased, its first
                    ' separator is at index 6, and the key becomes status.
                    rulekey = rulekey.Substring(0, pos)
                    Me.m_ItemRuleCacheKeys.Add(rulekey, ItemID)
                    Me.m_ItemRuleReverseCache(ItemID) = rulekey
                Else
                    ' For example, an ItemRule_Item_ID of 1234 maps record 1234 to this rule item
                    ' and replaces any earlier rule for that record.
                    ruleItemID = CLng(ruleItemText)
                    Me.m_ItemRuleCacheIDs(ruleItemID) = ItemID
                    Me.m_ItemRuleReverseCache(ItemID) = ruleItemID
                End If
            Next ItemID
        End If

    End Sub

#End Region

#Region " Private Methods "
    Private Sub DeleteItem(ByVal ItemID As Long)
        ' An ID that was never indexed finds no key, so the call has no effect.
        Dim key As Object = Me.m_ItemRuleReverseCache(ItemID)
        If key Is Nothing Then Return
        ' The stored key's type tells which index holds the entry: Long means a record rule and
        ' String means a column rule.
        If TypeOf key Is Long Then
            Me.m_ItemRuleCacheIDs.Remove(CType(key, Long))
        Else
            ' Only this item's ID is removed from the column's list; other rules for the same
            ' column stay in place.
            Me.m_ItemRuleCacheKeys.Remove(CType(key, String), ItemID)
        End If
        Me.m_ItemRuleReverseCache.Remove(ItemID)
    End Sub

    Private Sub UpdateItem(ByVal ItemID As Long)
        ' Any exception is swallowed; because DeleteItem has already run, a failed update leaves
        ' the item out of both indexes.
        Try
            ' Resolves the object ID here when Load found no matching configuration.
            If Me.m_BOID = 0 AndAlso Me.m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.m_BOGuid) Then
                Me.m_BOID = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(Me.m_BOGuid).ID
            End If
            ' Removing the old entry first keeps a rule whose target or expression changed from
            ' staying under its previous key.
            Me.DeleteItem(ItemID)
            ' If the item is no longer cached, it stays out of both indexes.
            If Me.m_Portal.Cache.CacheExists(ItemID) Then
                If Me.m_Portal.Cache.GetItemBOID(ItemID) = Me.m_BOID Then
                    ' This is our ItemRule. Update our cache for it.
                    Dim ruleItemID As Long = CLng(Me.m_Portal.Cache.GetItemText(ItemID, "[{ItemRule_Item_ID}]"))
                    ' Unlike Load, an expression with a zero target and no separator is not
                    ' indexed at all, and the expression is lower-cased only after it is cut.
                    If ruleItemID = 0 Then
                        Dim rulekey As String = Me.m_Portal.Cache.GetItemText(ItemID, "[{ItemRule_Expression}]")
                        If Not rulekey Is Nothing Then
                            Dim pos As Integer = rulekey.IndexOfAny(" =<>".ToCharArray())
                            If pos >= 0 Then
                                rulekey = rulekey.Substring(0, pos).ToLower(CultureInfo.InvariantCulture)
                                Me.m_ItemRuleCacheKeys.Add(rulekey, ItemID)
                                Me.m_ItemRuleReverseCache(ItemID) = rulekey
                            End If
                        End If
                    Else
                        Me.m_ItemRuleCacheIDs(ruleItemID) = ItemID
                        Me.m_ItemRuleReverseCache(ItemID) = ruleItemID
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

#End Region

#Region " Events "

    Private Sub m_App_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemCreated
        ' Events for other business objects are ignored; a creation takes the same path as an
        ' update.
        If boi.GUID = Me.m_BOGuid Then Me.UpdateItem(ItemID)
    End Sub

    Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUpdated
        If boi.GUID = Me.m_BOGuid Then Me.UpdateItem(ItemID)
    End Sub

    Private Sub m_App_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemDelete
        If boi.GUID = Me.m_BOGuid Then Me.DeleteItem(ItemID)
    End Sub

    ''' <summary>
    ''' The Delete flag decides between removing the item and re-indexing it from the current cache.
    ''' </summary>
    Private Sub m_App_CacheChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal Delete As Boolean) Handles m_App.CacheChanged
        If boi.GUID = Me.m_BOGuid Then
            If Delete Then
                Me.DeleteItem(ItemID)
            Else
                Me.UpdateItem(ItemID)
            End If
        End If
    End Sub

#End Region


End Class
