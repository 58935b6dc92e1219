Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls


Namespace Infos
''' <summary>
''' Cache of business solutions kept under Cache\Solutions; every item is a BusinessSolutionInfo.
''' </summary>
Public Class BusinessSolutionInfos
	Inherits StreamBasedInfos

	''' <summary>
	''' Keep in step with the field order written by BusinessSolutionInfo.OnWriteToStream.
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

	Default Overloads ReadOnly Property Item(ByVal ID As Long) As BusinessSolutionInfo
		Get
			Return DirectCast(MyBase.Item(ID), BusinessSolutionInfo)
		End Get
	End Property

	Default Overloads ReadOnly Property Item(ByVal GUID As String) As BusinessSolutionInfo
		Get
			Return DirectCast(MyBase.Item(GUID), BusinessSolutionInfo)
		End Get
	End Property

	Public Shadows Function GetItem(ByVal Index As Integer) As BusinessSolutionInfo
		Return DirectCast(MyBase.GetItem(Index), BusinessSolutionInfo)
	End Function

	Protected Overrides ReadOnly Property Filename() As String
		Get
			Return Path & "Cache\Solutions"
		End Get
	End Property

	Protected Overrides Function CreateItem(ByVal ID As Long, ByVal GUID As String, ByVal Version As Long) As StreamBasedInfo
		Return New BusinessSolutionInfo(Me, ID, GUID, Version)
	End Function

	''' <summary>
	''' Solutions keep no side index, so these hooks stay empty.
	''' </summary>
	Protected Overrides Sub OnAdd(ByVal SBI As StreamBasedInfo)

	End Sub

	Protected Overrides Sub BeforeInsert(ByVal SBI As StreamBasedInfo)

	End Sub

	Protected Overrides Sub AfterInsert(ByVal SBI As StreamBasedInfo)

	End Sub
End Class
End Namespace
