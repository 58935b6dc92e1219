' Keeps the ordered series of a chart in m_Data and indexes them by internal name in m_SerieNames.
' Add, Remove and Clear keep both collections in step. Streams hold version 0, a count and then
' each Serie in order.
Option Explicit On
Option Strict On

Imports System.IO

Namespace Controls
	Partial Public Class ChartSeries
		Implements IDisposable
        Private m_DefaultSerieName As String = "Serie"
        Friend m_Chart As Chart
		Dim m_Container As Forms.ControlContainer
		Dim m_Data As ArrayList = New ArrayList
		Dim m_SerieNames As Hashtable = New Hashtable
		Friend Sub Dispose() Implements IDisposable.Dispose
			Clear()
			m_Data = Nothing : m_SerieNames = Nothing
		End Sub
		Sub New(ByVal Chart As Chart)
			m_Chart = Chart
			m_Container = m_Chart.Container
		End Sub
		Friend Sub WriteToStream(ByVal Writer As BinaryWriter)
			Writer.Write(CInt(0))
			Writer.Write(CInt(m_Data.Count))
			For Each Serie As Serie In m_Data : Serie.WriteToStream(Writer) : Next
		End Sub
		Friend Sub ReadFromStream(ByVal Reader As BinaryReader)
			Dim Version As Integer = Reader.ReadInt32
			' The For bound is evaluated once, so the count is read before the first Serie
			' consumes its own data.
			Clear() : For Index As Integer = 0 To Reader.ReadInt32 - 1 : Add(New Serie(Me, Version, Reader)) : Next
		End Sub
		''' <summary>
		''' Generates a unique name, selects the new series, and returns its index in the list.
		''' </summary>
		Public Function Add() As Integer
            Dim Serie As Serie = New Serie(Me)
			Serie.m_InternalName = CreateInternalName() : Serie.m_AddedByCode = True
			m_Chart.SelectedSerie = Serie
			Return Add(Serie)
		End Function
		Friend Function Add(ByVal Serie As Serie) As Integer
			' Hashtable.Add throws if the internal name is already present.
			m_SerieNames.Add(Serie.m_InternalName, Serie) : Return m_Data.Add(Serie)
		End Function
		Friend Function Add(ByVal InternalName As String, Optional ByVal AtIndex As Integer = -1) As Serie
            Dim Serie As Serie = New Serie(Me)
			' An AtIndex at or past the end appends instead.
			If AtIndex >= m_Data.Count Then AtIndex = -1 'so won't crash when adding missing command
			Serie.m_InternalName = InternalName
			If AtIndex = -1 Then m_Data.Add(Serie) Else m_Data.Insert(AtIndex, Serie)
			m_SerieNames.Add(Serie.m_InternalName, Serie) : Return Serie
		End Function
		Public Sub Remove(ByVal Index As Integer)
			If Index >= 0 AndAlso Index < m_Data.Count Then
                Dim Serie As Serie = CType(m_Data(Index), Serie)
				' Clears the selection before the series is disposed.
				If Serie Is m_Chart.SelectedSerie Then m_Chart.SelectedSerie = Nothing
				Remove(Serie)
			End If
		End Sub
		Friend Sub Remove(ByVal Serie As Serie)
			m_Data.Remove(Serie) : m_SerieNames.Remove(Serie.m_InternalName) : Serie.Dispose()
		End Sub
		Public Sub Clear()
			For Each Serie As Serie In m_Data : Serie.Dispose() : Next
			m_SerieNames.Clear() : m_Data.Clear()
		End Sub

		Friend ReadOnly Property IndexOf(ByVal Serie As Serie) As Integer
			Get
				Return m_Data.IndexOf(Serie)
			End Get
		End Property
		Public ReadOnly Property Count() As Integer
			Get
				Return m_Data.Count
			End Get
		End Property
		''' <summary>
		''' Swaps the series with its neighbour. MoveUp does nothing at the first position, MoveDown
		''' at the last, and neither does anything when the series is not in the list.
		''' </summary>
		Friend Sub MoveUp(ByVal Serie As Serie)
			Dim Index As Integer = m_Data.IndexOf(Serie)
			If Index > 0 Then
				Dim NewIndex As Integer = Index - 1
				Dim PreviousSerie As Serie = Me.Item(NewIndex)
				m_Data.Item(Index) = PreviousSerie
				m_Data.Item(NewIndex) = Serie
			End If
		End Sub
		Friend Sub MoveDown(ByVal Serie As Serie)
			Dim Index As Integer = m_Data.IndexOf(Serie)
			If Index >= 0 AndAlso Index < m_Data.Count - 1 Then
				Dim NewIndex As Integer = Index + 1
				Dim NextSerie As Serie = Me.Item(NewIndex)
				m_Data.Item(Index) = NextSerie
				m_Data.Item(NewIndex) = Serie
			End If
		End Sub
		''' <summary>
		''' Builds "N." plus the localized default caption, taking the first N not yet used. If 1 is
		''' taken, the result uses 2.
		''' </summary>
		Friend Function CreateInternalName() As String
            Dim DefaultName As String = m_Container.BusinessItem.GetCaptionByKey(m_DefaultSerieName)
			Dim Count As Integer = 1
            While m_SerieNames.ContainsKey(CStr(Count) & "." & DefaultName)
                Count += 1
            End While
            Return CStr(Count) & "." & DefaultName
		End Function
		''' <summary>
		''' Returns Nothing for an out-of-range index or an unknown name.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Index As Integer) As Serie
			Get
				If Index >= 0 AndAlso Index < m_Data.Count Then Return CType(m_Data(Index), Serie)
			End Get
		End Property
		Default Friend ReadOnly Property Item(ByVal InternalName As String) As Serie
			Get
				If m_SerieNames.ContainsKey(InternalName) Then Return CType(m_SerieNames.Item(InternalName), Serie)
			End Get
		End Property
	End Class
End Namespace
