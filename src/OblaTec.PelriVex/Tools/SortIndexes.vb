Namespace Tools

	''' <summary>
	''' The sort keys of a table.
	''' </summary>
	Public Class SortIndexes
		Friend m_Table As Table

		Friend Sub New(ByVal Table As Table)
			m_Table = Table
		End Sub
	End Class

End Namespace
