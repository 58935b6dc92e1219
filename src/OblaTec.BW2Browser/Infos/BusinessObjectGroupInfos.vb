' Keeps the collection of business object group infos, cached in the "Cache\ObjectGroups" file
' under Path. The typed indexers and GetItem cast the base class's results to
' BusinessObjectGroupInfo. CreateItem is the factory the base class uses to build each group.
Imports System.IO


Namespace Infos
Public Class BusinessObjectGroupInfos
	Inherits StreamBasedInfos

	''' <summary>
	''' The base class compares this value with the cache, so raise it whenever the stream layout of
	''' BusinessObjectGroupInfo changes.
	''' </summary>
	Private Shared CacheVersion As Long = 4

	Friend Sub New(ByVal Portal As Portal)
		MyBase.New(Portal)
	End Sub

	Protected Overrides ReadOnly Property CacheVersionRequired() As Long
		Get
			Return CacheVersion
		End Get
	End Property

	Default Overloads ReadOnly Property Item(ByVal ID As Long) As BusinessObjectGroupInfo
		<Diagnostics.DebuggerStepThrough()> Get
			Return DirectCast(MyBase.Item(ID), BusinessObjectGroupInfo)
		End Get
	End Property


	Default Overloads ReadOnly Property Item(ByVal GUID As String) As BusinessObjectGroupInfo
		<Diagnostics.DebuggerStepThrough()> Get
			Return DirectCast(MyBase.Item(GUID), BusinessObjectGroupInfo)
		End Get
	End Property

	Public Shadows Function GetItem(ByVal Index As Integer) As BusinessObjectGroupInfo
		Return DirectCast(MyBase.GetItem(Index), BusinessObjectGroupInfo)
	End Function

	Protected Overrides ReadOnly Property Filename() As String
		Get
			Return Path & "Cache\ObjectGroups"
		End Get
	End Property

	Protected Overrides Function CreateItem(ByVal ID As Long, ByVal GUID As String, ByVal Version As Long) As StreamBasedInfo
		Return New BusinessObjectGroupInfo(Me, ID, GUID, Version)
	End Function

	''' <summary>
	''' Groups keep no secondary index, so the add and insert hooks do nothing.
	''' </summary>
	Protected Overrides Sub OnAdd(ByVal SBI As StreamBasedInfo)

	End Sub

	Protected Overrides Sub BeforeInsert(ByVal SBI As StreamBasedInfo)

	End Sub

	Protected Overrides Sub AfterInsert(ByVal SBI As StreamBasedInfo)

	End Sub

End Class
End Namespace
