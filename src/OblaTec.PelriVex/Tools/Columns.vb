Option Compare Text

Imports OblaTec.BW2Global

Namespace Tools

	''' <summary>
	''' The columns of a table. Names are looked up without regard to case.
	''' </summary>
	Public Class Columns

		Friend m_Table As Table
		Friend m_HT As New Dictionary(Of String, Column)(StringComparer.InvariantCultureIgnoreCase)

		Friend Sub New(ByVal Table As Table)
			m_Table = Table
		End Sub

		Public ReadOnly Property Count() As Integer
			Get
				Return m_Table.m_T.ColumnCount
			End Get
		End Property

		''' <summary>
		''' Whether a column of this name exists.
		''' </summary>
		Default Public ReadOnly Property Exists(ByVal Name As String) As Boolean
			Get
				If Name Is Nothing Then Return False
				Return m_HT.ContainsKey(Name)
			End Get
		End Property

		Public ReadOnly Property Column(ByVal Name As String) As Column
			Get
				If Name Is Nothing OrElse Not m_HT.ContainsKey(Name) Then Throw New ArgumentException("Column '" & Name & "' does not exist!")
				Return m_HT(Name)
			End Get
		End Property

		Public ReadOnly Property Column(ByVal Index As Integer) As Column
			Get
				If Index < 0 OrElse Index >= m_Table.m_T.ColumnCount Then Throw New ArgumentException("ColumnIndex '" & Index & "' does not exist!")
				For Each c As Column In m_HT.Values
					If c.m_Index = Index Then Return c
				Next
				Throw New ArgumentException("ColumnIndex '" & Index & "' does not exist!")
			End Get
		End Property

		''' <summary>
		''' Adds a column with storage for the rows the table can hold. A column of unique
		''' identifiers, or one named "..._id" or "..._boid", is an ID column.
		''' </summary>
		Public Function Add(ByVal Name As String, ByVal DataType As DataTypeEnum) As Column
			If m_HT.ContainsKey(Name) Then Throw New Exception("a column with this name already exists !")
			With m_Table.m_T
				If .Columns Is Nothing Then ReDim .Columns(-1)
				If .ColumnCount >= .Columns.Length Then ReDim Preserve .Columns(.Columns.GetUpperBound(0) + 10)
				.Columns(.ColumnCount).Name = Name
				.Columns(.ColumnCount).DataType = DataType
				If DataType = DataTypeEnum.tUniqueID OrElse Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then
					.Columns(.ColumnCount).IDColumn = True
				End If
				.Columns(.ColumnCount).SetCapacity(.RowCapacity)
				.ColumnCount += 1
				Dim ret As New Column(Me)
				ret.m_Index = .ColumnCount - 1
				ret.m_Name = Name
				m_HT.Add(Name, ret)
				Return ret
			End With
		End Function
	End Class

End Namespace
