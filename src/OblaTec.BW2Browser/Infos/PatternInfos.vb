' Keeps the collection of pattern infos, cached in the "Cache\Patterns" file under Path. It also
' maintains an index from business item ID to the patterns of that item. The base class's OnAdd
' and AfterInsert hooks add a pattern to this index, and BeforeInsert removes it first. That way a
' re-inserted pattern is indexed under the ID it has after insertion and is never added twice.
' GetItemPatterns reads the index.
Imports System.IO
Namespace Infos
Public Class PatternInfos
	Inherits StreamBasedInfos

	' Cache-version of pattern cache files
	Private Shared CacheVersion As Long = 3

	' Holds the patterns for a certain ITEM.Id
	Private m_ItemPatterns As New Hashtable

	' Constructor
	Friend Sub New(ByVal Portal As Portal)
		MyBase.New(Portal)
	End Sub

	' Dispose
	Protected Overrides Sub OnDispose()
		' The index is cleared and released when the collection is disposed.
		m_ItemPatterns.Clear()
		m_ItemPatterns = Nothing
	End Sub


	' Version of caches
	Protected Overrides ReadOnly Property CacheVersionRequired() As Long
		Get
			Return CacheVersion
		End Get
	End Property

	Default Overloads ReadOnly Property Item(ByVal ID As Long) As PatternInfo
		Get
			Return DirectCast(MyBase.Item(ID), PatternInfo)
		End Get
	End Property


	Default Overloads ReadOnly Property Item(ByVal GUID As String) As PatternInfo
		Get
			Return DirectCast(MyBase.Item(GUID), PatternInfo)
		End Get
	End Property


	Public Shadows Function GetItem(ByVal Index As Integer) As PatternInfo
		Return DirectCast(MyBase.GetItem(Index), PatternInfo)
	End Function

	' Define filenames
	Protected Overrides ReadOnly Property Filename() As String
		Get
			Return Path & "Cache\Patterns"
		End Get
	End Property

	' Create objects
	Protected Overrides Function CreateItem(ByVal ID As Long, ByVal GUID As String, ByVal Version As Long) As StreamBasedInfo
		Return New PatternInfo(Me, ID, GUID, Version)
	End Function

	Protected Overrides Sub OnAdd(ByVal SBI As StreamBasedInfo)
		AddToItemPatterns(DirectCast(SBI, PatternInfo))
	End Sub

	Protected Overrides Sub BeforeInsert(ByVal SBI As StreamBasedInfo)
		RemoveFromItemPatterns(DirectCast(SBI, PatternInfo))
	End Sub

	Protected Overrides Sub AfterInsert(ByVal SBI As StreamBasedInfo)
		AddToItemPatterns(DirectCast(SBI, PatternInfo))
	End Sub

	' Add this pattern to the "item-patterns"
	Private Sub AddToItemPatterns(ByVal PI As PatternInfo)
		' Patterns with no business item are not indexed.
		If PI.m_BusinessItemID = 0 Then Exit Sub
		If Not (m_ItemPatterns.ContainsKey(PI.m_BusinessItemID)) Then
			Dim i As New Hashtable
			i.Add(PI.GUID, PI)
			m_ItemPatterns.Add(PI.m_BusinessItemID, i)
		Else
			' Hashtable.Add throws on a duplicate GUID. This is why BeforeInsert must remove the
			' pattern before AfterInsert adds it again.
			DirectCast(m_ItemPatterns(PI.m_BusinessItemID), Hashtable).Add(PI.GUID, PI)
		End If
	End Sub

	' Remove this pattern from the "item-patterns"
	Private Sub RemoveFromItemPatterns(ByVal PI As PatternInfo)
		If PI.m_BusinessItemID = 0 Then Exit Sub
		Dim T As Hashtable = DirectCast(m_ItemPatterns(PI.m_BusinessItemID), Hashtable)
		T.Remove(PI.GUID)
		' Empty inner tables are dropped, so GetItemPatterns returns Nothing instead of an empty
		' table.
		If T.Count = 0 Then m_ItemPatterns.Remove(PI.m_BusinessItemID)
	End Sub

	''' <summary>
	''' The key must be a Long, to match the boxed Long keys. Returns Nothing when the item has no
	''' patterns.
	''' </summary>
	Friend Function GetItemPatterns(ByVal ItemID As Long) As Hashtable
		If m_ItemPatterns.ContainsKey(ItemID) Then
			Return DirectCast(m_ItemPatterns(ItemID), Hashtable)
		End If
		Return Nothing
	End Function

End Class
End Namespace
