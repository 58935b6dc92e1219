Imports OblaTec.BW2Global

Namespace Tools

	''' <summary>
	''' A column of a table, by its name and its position in the table.
	''' </summary>
	Public Class Column
		Friend m_Columns As Columns
		Friend m_Name As String
		Friend m_Index As Integer

		Friend Sub New(ByVal Columns As Columns)
			m_Columns = Columns
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Return m_Name
			End Get
		End Property

		Public ReadOnly Property Index() As Integer
			Get
				Return m_Index
			End Get
		End Property

		Public ReadOnly Property DataType() As DataTypeEnum
			Get
				Return m_Columns.m_Table.m_T.Columns(m_Index).DataType
			End Get
		End Property

		Public ReadOnly Property IDColumn() As Boolean
			Get
				Return m_Columns.m_Table.m_T.Columns(m_Index).IDColumn
			End Get
		End Property
	End Class

End Namespace
