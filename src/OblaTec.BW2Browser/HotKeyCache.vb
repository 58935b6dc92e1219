''' <summary>
''' Indexes hotkey records two ways. m_HotKeys maps shortcut text to a list of record IDs, since
''' several records may share one shortcut. m_ID_Keys maps a record ID back to its shortcut.
''' </summary>
Public Class HotKeyCache
	Inherits CacheBasedOptimizer

#Region "Members"
	Private m_HotKeys As Hashtable
	Private m_ID_Keys As Hashtable
	Private m_BOID As Long

#End Region
	Public Sub New()
		MyBase.New()
		m_HotKeys = New Hashtable
		m_ID_Keys = New Hashtable
		m_BOID = 0
	End Sub

	''' <summary>
	''' Returns the live table, not a copy.
	''' </summary>
	Public ReadOnly Property HotKeyIDs() As Hashtable
		Get
			Return m_ID_Keys
		End Get
	End Property

	''' <summary>
	''' Returns the first record for this object whose Create status equals Creator, or 0 if
	''' there is none.
	''' </summary>
	Friend Function GetMatchingHotKeyID(ByVal hk As OblaTec.BW2Browser.Forms.HotKey, ByVal BOID As Long, Optional ByVal Creator As Boolean = True) As Long
		Dim bo As Infos.BusinessObjectInfo
		Dim action_match As Boolean
		Dim hks As Long()
		Dim HotKey As String

		bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOID)
		HotKey = hk.GetString


		hks = GetHotKeyList(HotKey)
		For Each key As Long In hks
			If GetHotKeyProperty(key, "HotKey_BusinessObject_Guid") = bo.GUID Then
				action_match = GetHotKeyProperty(key, "HotKey_ActionKey") = "Create"
				If Creator = action_match Then
					Return key
				End If
			End If
		Next
		Return 0

	End Function

	''' <summary>
	''' Matches on action key alone, whatever the business object.
	''' </summary>
	Friend Function GetMatchingHotKeyID(ByVal hk As OblaTec.BW2Browser.Forms.HotKey, ByVal actionkey As String) As Long

		Dim hks As Long()
		Dim HotKey As String

		HotKey = hk.GetString

		hks = GetHotKeyList(HotKey)

		For Each key As Long In hks
			If GetHotKeyProperty(key, "HotKey_ActionKey") = actionkey Then
				Return key
			End If
		Next
		Return 0
	End Function

	''' <summary>
	''' Returns a copy, so callers can iterate while the cache changes. An unknown shortcut
	''' yields an empty array.
	''' </summary>
	Public Function GetHotKeyList(ByVal hotkey As String) As Long()
		'get a reference to the array list...
		Dim ids As ArrayList

		ids = CType(m_HotKeys.Item(hotkey), ArrayList)
		If ids Is Nothing Then
			Return New Long() {}
		Else
			Dim ret As Long()
			'create a new array and copy
			ReDim ret(ids.Count - 1)
			ids.CopyTo(ret)

			Return ret
		End If
	End Function

	Public Function GetHotKeyProperty(ByVal id As Long, ByVal key As String) As String
		Dim ci As Cache.CacheItem
		Dim pi As Integer

		' ID 0 is the unset value used by callers, so it reads as empty rather than failing.
		If id = 0 Then Return ""

		ci = Portal.Cache.GetCacheItem(id)
		If ci.ID = 0 Then
			Throw New ArgumentOutOfRangeException("No such HotKey property: " & key)
		End If

		pi = Portal.Cache.GetCacheFieldIndex(ci.BOID, key)

		If pi < 0 Then
			Throw New ArgumentOutOfRangeException("No such HotKey property: " & key)
		End If

		Return CType(ci.Values(pi), String)
	End Function

	''' <summary>
	''' Drops the old index entry first, so a changed shortcut moves the ID to its new list.
	''' </summary>
	Protected Overrides Sub OnCacheItemChanged(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
		If m_ID_Keys.ContainsKey(ItemID) = True Then
			Dim keys As ArrayList
			keys = CType(m_HotKeys.Item(CType(m_ID_Keys.Item(ItemID), String)), ArrayList)
			If Not keys Is Nothing Then
				keys.Remove(ItemID)
			End If
		End If

		If m_BOID = 0 Then
			Try
				m_BOID = Portal.GetItemIDbyGUID("6f145672-c656-41f7-8c58-2e8e9458e05d")
			Catch
				'Silently swallow. This is important when the account id is not yet checked.
			End Try
			'God forbids the fact that the error is not a 404 Not found but a permission error. In this case we don't wont to ask for the BOID again. BOID is set to -1 to avoid any further check.
			If m_BOID = 0 Then
				' A value of -1 stops further lookups until the next OnInit, and no business
				' object matches it, so nothing gets indexed.
				m_BOID = -1
			End If
		End If

		If boi.ID = m_BOID Then
			Dim HotKey As String

			HotKey = GetHotKeyProperty(ItemID, "HotKey_Shortcut")
			' hotkey table...
			Dim keys As ArrayList
			keys = CType(m_HotKeys.Item(HotKey), ArrayList)
			If keys Is Nothing Then
				keys = New ArrayList
				m_HotKeys.Item(HotKey) = keys
			End If

			keys.Add(ItemID)
			m_ID_Keys.Item(ItemID) = HotKey
		End If
	End Sub

	Protected Overrides Sub OnCacheItemRemoved(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
		If m_ID_Keys.ContainsKey(ItemID) = True Then
			Dim keys As ArrayList
			keys = CType(m_HotKeys.Item(CType(m_ID_Keys(ItemID), String)), ArrayList)
			If Not keys Is Nothing Then
				keys.Remove(ItemID)
				If keys.Count = 0 Then
					m_HotKeys.Remove(CType(m_ID_Keys(ItemID), String))
				End If
			End If
			m_ID_Keys.Remove(ItemID)
		End If
	End Sub

	''' <summary>
	''' Rebuilds both maps from the cached records. Any error leaves them empty or partly
	''' filled.
	''' </summary>
	Protected Overrides Sub OnInit()
		Dim boi As Infos.BusinessObjectInfo

		m_BOID = 0
		m_ID_Keys.Clear()
		m_HotKeys.Clear()
		Try
			If Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists("6f145672-c656-41f7-8c58-2e8e9458e05d") Then
				boi = Portal.ConfigurationInfo.BusinessObjectInfos.Item("6f145672-c656-41f7-8c58-2e8e9458e05d")
				For Each id As Long In Portal.Cache.GetCachedIDs(boi.ID)
					OnCacheItemChanged(id, boi)
				Next
			End If
		Catch
		End Try
	End Sub
End Class
