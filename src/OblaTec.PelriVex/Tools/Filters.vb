Namespace Tools

	''' <summary>
	''' The filters of a table.
	''' </summary>
	Public Class Filters
		Friend m_Table As Table

		Friend Sub New(ByVal Table As Table)
			m_Table = Table
		End Sub
	End Class

End Namespace
