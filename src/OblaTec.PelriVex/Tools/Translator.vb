Namespace Tools

	''' <summary>
	''' Fills the values of a column that are derived from another column, for a range of rows,
	''' and marks those rows as translated. The server's tables relate no column to another, so
	''' no value is looked up here: only the marks are set.
	''' </summary>
	Friend Class Translator
		Private m_Columns() As ColumnStructure
		Private m_ColumnIndex As Integer
		Private m_StartRow As Integer
		Private m_EndRow As Integer

		Friend Sub New(ByVal Columns() As ColumnStructure, ByVal ColumnIndex As Integer, ByVal StartRow As Integer, ByVal EndRow As Integer)
			m_Columns = Columns
			m_ColumnIndex = ColumnIndex
			m_StartRow = StartRow
			m_EndRow = EndRow
		End Sub

		Friend Sub Start()
			Dim flags() As Byte = m_Columns(m_ColumnIndex).Storage.IsTranslated
			If flags Is Nothing Then Return
			For r As Integer = Math.Max(m_StartRow, 0) To Math.Min(m_EndRow, flags.Length - 1)
				flags(r) = 1
			Next
		End Sub
	End Class

End Namespace
