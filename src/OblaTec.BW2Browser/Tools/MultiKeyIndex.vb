' Indexes table rows by the values of one or more columns. A SortedList ordered by
' MultiKeyComparer maps each key array to a base row index. GetRowIndex then converts that base
' index to its position in the table's current sort order.
Namespace Tools

	Public Class MultiKeyIndex : Inherits SortedList

		Public ReadOnly ColIxs() As Integer
		Private m_Table As Table

		<DebuggerStepThrough()> _
		Public Sub New(ByVal t As Table, ByVal colIndexes() As Integer, ByVal BaseRowCount As Integer)
			' The initial capacity is the base row count, one entry per row.
			MyBase.New(New MultiKeyComparer(), BaseRowCount)
			ColIxs = colIndexes
			m_Table = t
		End Sub

		Public Function GetBaseRowIndex(ByVal ParamArray Keys() As Object) As Integer
			If ColIxs.Length <> Keys.Length Then Throw New ArgumentException("Column count mismatch", "Keys,Columns")
			Dim v As Object = Me(Keys)
			' The SortedList indexer gives Nothing for a missing key, which is reported as -1.
			If v Is Nothing Then Return -1 Else Return v
		End Function

		Public Function GetRowIndex(ByVal ParamArray Keys() As Object) As Integer
			If ColIxs.Length <> Keys.Length Then
				' Also accepts the whole key array passed as a single argument.
				If Keys.Length = 1 AndAlso Keys(0) IsNot Nothing AndAlso Keys(0).GetType().IsArray Then
					Keys = Keys(0)
				Else
					Throw New ArgumentException("Column count mismatch", "Keys,Columns")
				End If
			End If
			Dim v As Object = Me(Keys)
			If v Is Nothing Then Return -1
			Dim bix As Integer = v
			' Built lazily by inverting SortOrder: SortOrder {2, 0, 1} gives ReverseSort {1, 2,
			' 0}, so base row 0 sits at position 1.
			If m_Table.m_ReverseSort Is Nothing Then
				ReDim m_Table.m_ReverseSort(m_Table.BaseRowCount - 1)
				For rix As Integer = 0 To (m_Table.RowCount - 1)
					m_Table.m_ReverseSort(m_Table.m_T.SortOrder(rix)) = rix
				Next
			End If
			Dim ret As Integer = m_Table.m_ReverseSort(bix)
			' Base rows outside the first RowCount sorted rows keep the default 0. A result of 0
			' therefore counts only when SortOrder(0) is that row; otherwise -1 is returned.
			If ret = 0 AndAlso m_Table.m_T.SortOrder(0) <> bix Then Return -1
			Return ret
		End Function

		Public ReadOnly Property Table() As Table
			<DebuggerStepThrough()> _
			Get
				Return m_Table
			End Get
		End Property

	End Class

End Namespace
