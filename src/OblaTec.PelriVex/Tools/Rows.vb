Namespace Tools

	''' <summary>
	''' The rows of a table.
	''' </summary>
	Public Class Rows
		Friend m_Table As Table

		Friend Sub New(ByVal Table As Table)
			m_Table = Table
		End Sub

		''' <summary>
		''' Appends Count empty rows, visible after the rows already visible.
		''' </summary>
		Public Sub Add(ByVal Count As Integer)
			If Count <= 0 Then Return
			With m_Table.m_T
				Dim newBase As Integer = .BaseRowCount + Count
				If newBase > .RowCapacity Then
					.RowCapacity = newBase + 10
					For cn As Integer = 0 To .ColumnCount - 1
						.Columns(cn).SetCapacity(.RowCapacity)
					Next
					ReDim Preserve .m_RowInfos(.RowCapacity - 1)
				End If
				' visible rows, then the new rows, then the rows the filters hide
				Dim order(.RowCapacity - 1) As Integer
				If .SortOrder IsNot Nothing Then Array.Copy(.SortOrder, order, Math.Min(.RowCount, .SortOrder.Length))
				For i As Integer = 0 To Count - 1
					order(.RowCount + i) = .BaseRowCount + i
				Next
				For i As Integer = .RowCount To .BaseRowCount - 1
					order(i + Count) = .SortOrder(i)
				Next
				.SortOrder = order
				.RowCount += Count
				.BaseRowCount = newBase
			End With
		End Sub
	End Class

End Namespace
