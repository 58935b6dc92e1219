' Keeps the table's column list. A case-insensitive dictionary maps names to Column views, while
' metadata and values live in the table structure's Columns array. The add, refresh and delete
' methods keep both in step, along with each column's Parent and Children links. Related columns
' are filled at once through TranslateColumn over all base rows. The ToString overloads compute
' and cache per-column widths, and FormatAndAlign pads or cuts values to those widths.
' FormatAndAlign therefore needs a ToString call after each structural change, because every such
' change resets the cache.
Option Compare Text

Imports OblaTec.BW2Global

Namespace Tools

	Public Class Columns

		Friend m_Table As Table

		Friend m_HT As New Dictionary(Of String, Column)(StringComparer.InvariantCultureIgnoreCase)
		''' <summary>
		''' Cached display widths per column; a negative width means right-aligned. Every method
		''' that changes the columns sets it to Nothing, and ToString rebuilds it.
		''' </summary>
		Private m_widths() As Integer = Nothing

		Friend Sub New(ByRef Table As Table)
			m_Table = Table
		End Sub

		Public ReadOnly Property Count() As Integer
			<DebuggerStepThrough()> _
			Get
				Return m_Table.m_T.ColumnCount
			End Get
		End Property

		''' <summary>
		''' As the default property, cols("Name") returns whether the column exists; a Nothing name
		''' gives False rather than an exception.
		''' </summary>
		Default Public Overloads ReadOnly Property Exists(ByVal Name As String) As Boolean
			<DebuggerStepThrough()> _
			Get
				If Name Is Nothing Then Return False Else Return m_HT.ContainsKey(Name)
			End Get
		End Property

		Public ReadOnly Property GetColumnName(ByVal StartsWith As String) As String
			Get
				' Under Option Compare Text, an empty or Nothing prefix matches here and returns
				' an empty string.
				If StartsWith = "" Then Return ""
				' Returns the first key, in dictionary order, whose trimmed text starts with the
				' trimmed prefix, ignoring case. When none matches, the property falls through and
				' returns Nothing.
				For Each n As String In m_HT.Keys()
					If (n + "").Trim().StartsWith(StartsWith.Trim(), StringComparison.InvariantCultureIgnoreCase) Then Return n
				Next
			End Get
		End Property

		Public ReadOnly Property Column(ByVal Name As String) As Column
			<DebuggerStepThrough()> _
			Get
				Try
					' Any lookup failure, including a Nothing name, is turned into an
					' ArgumentException naming the column.
					Return m_HT(Name)
				Catch
					Throw New ArgumentException("Column '" & Name & "' does not exist!")
				End Try
			End Get
		End Property

		Public ReadOnly Property Column(ByVal Index As Integer) As Column
			<DebuggerStepThrough()> _
			Get
				Try
					' Resolves the slot's name back through the dictionary. An index outside the
					' array, or an unused slot, therefore also ends as an ArgumentException.
					Return m_HT(m_Table.m_T.Columns(Index).Name)
				Catch
					Throw New ArgumentException("ColumnIndex '" & Index & "' does not exist!")
				End Try
			End Get
		End Property

		Public Overloads Function Add(ByVal Name As String, Optional ByVal DataType As DataTypeEnum = DataTypeEnum.tString) As Column
			Dim t As TableStructure = m_Table.m_T

			If m_HT.ContainsKey(Name) Then
				Throw New Exception("a column with this name already exists !")
			End If

			m_widths = Nothing
			' Grows the slot array by ten entries once every slot is in use, so capacity rises in
			' steps of ten rather than one column at a time.
			If t.ColumnCount >= t.Columns.Length Then
				ReDim Preserve t.Columns(t.Columns.GetUpperBound(0) + 10)
			End If

			' Any tUniqueID column, or a name ending in "_id" or "_boid" in any case such as
			' "Customer_ID", is marked as an ID column and can later serve as a parent in
			' AddRelated.
			If (DataType = DataTypeEnum.tUniqueID OrElse Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase)) Then t.Columns(t.ColumnCount).IDColumn = True


			t.Columns(t.ColumnCount).Name = Name
			t.Columns(t.ColumnCount).DataType = DataType
			' Sizes the new column's storage to the table's current row capacity so it lines up
			' with the existing columns.
			t.Columns(t.ColumnCount).SetCapacity(t.RowCapacity)

			' The count is raised before the Column is built so that its index is the slot just
			' filled.
			t.ColumnCount += 1
			Dim ret As New Column(Me)
			ret.m_Index = t.ColumnCount - 1
			ret.m_Name = Name
			m_HT.Add(Name, ret)

			Return ret
		End Function

		Public Function AddRelated(ByVal Name As String, ByVal Parent As String, ByVal TranslateFormat As String, ByVal Translation As String, ByVal Portal As Portal, Optional ByVal FullTranslateStatement As String = "", Optional ByVal DataType As DataTypeEnum = DataTypeEnum.tString) As Column
			Dim t As TableStructure = m_Table.m_T

			If m_HT.ContainsKey(Name) Then Throw New Exception("a column with this name already exists !")
			If Not m_HT.ContainsKey(Parent) Then Throw New Exception("the parentcolumn doesn't exist !")
			If Portal Is Nothing Then Throw New ArgumentNullException("Portals")
			m_widths = Nothing
			Dim parix As Integer = m_HT(Parent).Index
			' A parent passes if it is an ID column or of type tString; any other non-ID type is
			' rejected.
			If Not t.Columns(parix).IDColumn AndAlso t.Columns(parix).DataType <> DataTypeEnum.tString Then Throw New Exception("Parent is not an IDColumn")
			If t.ColumnCount >= t.Columns.Length Then ReDim Preserve t.Columns(t.Columns.GetUpperBound(0) + 10)
			t.Columns(t.ColumnCount).Name = Name
			t.Columns(t.ColumnCount).DataType = DataType
			t.Columns(t.ColumnCount).SetCapacity(t.RowCapacity)
			t.Columns(t.ColumnCount).Parent = parix
			t.Columns(t.ColumnCount).RelationType = RelationTypeEnum.Translate
			t.Columns(t.ColumnCount).Portal = Portal
			t.Columns(t.ColumnCount).TranslateFormat = TranslateFormat
			t.Columns(t.ColumnCount).Translation = Translation
			t.Columns(t.ColumnCount).FullTranslateStatement = FullTranslateStatement

			' Appends the new slot's index to the parent's child list. The array is grown ahead of
			' ChildCount, which marks how many entries are in use.
			If t.Columns(parix).Children Is Nothing Then
				ReDim t.Columns(parix).Children(0)
			Else
				ReDim Preserve t.Columns(parix).Children(t.Columns(parix).Children.Length + 1)
			End If
			t.Columns(parix).Children(t.Columns(parix).ChildCount) = t.ColumnCount
			t.Columns(parix).ChildCount += 1

			' Fills the new column for every base row before ColumnCount is raised, so translation
			' works on slot ColumnCount while that slot is not yet counted.
			m_Table.m_T.TranslateColumn(t.ColumnCount, 0, t.BaseRowCount - 1, m_Table)
			t.ColumnCount += 1
			Dim ret As New Column(Me)
			ret.m_Index = t.ColumnCount - 1
			ret.m_Name = Name
			m_HT.Add(Name, ret)

			Return ret
		End Function

		Public Sub RefreshRelated(ByVal Name As String, ByVal Parent As String, ByVal ColumnIndex As Integer, ByVal TranslateFormat As String, ByVal Translation As String, ByVal Portal As Portal, Optional ByVal FullTranslateStatement As String = "", Optional ByVal DataType As DataTypeEnum = DataTypeEnum.tString)
			m_widths = Nothing
			Dim t As TableStructure = m_Table.m_T

			If Not m_HT.ContainsKey(Parent) Then Throw New Exception("the parentcolumn doesn't exist !")
			If Portal Is Nothing Then Throw New ArgumentNullException("Portals")
			Dim parix As Integer = m_HT(Parent).Index
			If Not t.Columns(parix).IDColumn AndAlso t.Columns(parix).DataType <> DataTypeEnum.tString Then Throw New Exception("Parent is not an IDColumn")
			' Reuses an existing slot. DataType is left as it was, and the m_HT key follows the name.
			If ColumnIndex < 0 OrElse ColumnIndex >= t.ColumnCount Then Throw New Exception("Index out of range")

			Dim oldName As String = t.Columns(ColumnIndex).Name
			' Under Option Compare Text, a change only in letter case counts as equal, so the
			' dictionary, which also ignores case, is not re-keyed. A real rename adds the new key
			' before removing the old one and keeps the same Column object.
			If oldName <> Name Then
				Dim col As Column = m_HT(oldName)
				m_HT.Add(Name, col)
				m_HT.Remove(oldName)
				col.m_Name = Name
			End If
			t.Columns(ColumnIndex).Name = Name
			t.Columns(ColumnIndex).SetCapacity(t.RowCapacity)
			t.Columns(ColumnIndex).Parent = parix
			t.Columns(ColumnIndex).RelationType = RelationTypeEnum.Translate
			t.Columns(ColumnIndex).Portal = Portal
			t.Columns(ColumnIndex).TranslateFormat = TranslateFormat
			t.Columns(ColumnIndex).Translation = Translation
			t.Columns(ColumnIndex).FullTranslateStatement = FullTranslateStatement

			' Removes ColumnIndex from every column's child list by compacting the kept entries to
			' the front. For example, children {3, 5, 7} with ColumnIndex 5 become {3, 7} with
			' ChildCount 2.
			For i As Integer = 0 To t.ColumnCount - 1
				Dim n As Integer = 0
				For j As Integer = 0 To t.Columns(i).ChildCount - 1
					If t.Columns(i).Children(j) <> ColumnIndex Then
						t.Columns(i).Children(n) = t.Columns(i).Children(j)
						n += 1
					End If
				Next
				t.Columns(i).ChildCount = n
			Next

			If t.Columns(parix).Children Is Nothing Then
				ReDim t.Columns(parix).Children(0)
			Else
				ReDim Preserve t.Columns(parix).Children(t.Columns(parix).Children.Length + 1)
			End If

			' Then registers the column under its new parent and retranslates all base rows.
			t.Columns(parix).Children(t.Columns(parix).ChildCount) = ColumnIndex
			t.Columns(parix).ChildCount += 1
			m_Table.m_T.TranslateColumn(ColumnIndex, 0, t.BaseRowCount - 1, m_Table)

		End Sub

		Public Sub UpdateChildren(ByVal ColumnIndex As Integer, ByVal Parent As String, ByVal LastColumnIndex As Integer)
			m_widths = Nothing
			Dim t As TableStructure
			' Swaps LastColumnIndex for ColumnIndex in the parent's child list, first match only.
			' Nothing happens when the two are equal or when the parent has no children.
			If Not ColumnIndex = LastColumnIndex Then
				If Not m_HT.ContainsKey(Parent) Then Throw New Exception("the parentcolumn doesn't exist !")
				Dim parix As Integer = m_HT(Parent).Index
				t = m_Table.m_T
				If t.Columns(parix).ChildCount > 0 Then
					If Not t.Columns(parix).IDColumn AndAlso t.Columns(parix).DataType <> DataTypeEnum.tString Then Throw New Exception("Parent is not an IDColumn")
					If ColumnIndex < 0 OrElse ColumnIndex >= t.ColumnCount Then Throw New Exception("Index out of range")
					For i As Integer = 0 To t.Columns(parix).ChildCount - 1
						If t.Columns(parix).Children(i) = LastColumnIndex Then
							t.Columns(parix).Children(i) = ColumnIndex
							Exit For
						End If
					Next
				End If
			End If
		End Sub


		Public Sub Delete(ByVal c As Column)
			' Only a Column created by this collection is accepted.
			If Not c.m_Columns Is Me Then Throw New ArgumentException("unknown column")
			m_widths = Nothing
			' Clears the table's index first when this column is used by it.
			If c.IsIndexed Then m_Table.ClearIndex()
			Dim t As TableStructure = m_Table.m_T

			' Builds a new slot array holding every column except the deleted one, and renumbers
			' each surviving Column's m_Index to its new position. The array keeps the old column
			' count as its length, leaving one spare slot.
			Dim ncols(0 To t.ColumnCount - 1) As ColumnStructure
			Dim cix As Integer = 0
			For i As Integer = 0 To t.ColumnCount - 1
				If i <> c.m_Index Then
					ncols(cix) = t.Columns(i)
					Me.m_HT(t.Columns(i).Name).m_Index = cix
					cix += 1
				Else
					Me.m_HT.Remove(c.Name)
				End If
			Next
			Dim dix As Integer = c.m_Index
			' Rewrites child lists against the new numbering: the deleted index is dropped, higher
			' indexes shift down by one, and each child's Parent is set to its parent's new index.
			' For example, deleting column 2 turns a child at 4 into 3.
			For i As Integer = 0 To cix - 1
				Dim n As Integer = 0
				For j As Integer = 0 To ncols(i).ChildCount - 1
					Dim ch As Integer = ncols(i).Children(j)
					If ch <> dix Then
						If ch > dix Then ch -= 1
						ncols(ch).Parent = i
						ncols(i).Children(n) = ch
						n += 1
					End If
				Next
				ncols(i).ChildCount = n
			Next
			t.ColumnCount = cix
			t.Columns = ncols
		End Sub


		Public Overrides Function ToString() As String
			If m_widths Is Nothing Then
				ReDim m_widths(m_Table.m_T.ColumnCount - 1)
				For i As Integer = 0 To m_widths.GetUpperBound(0)
					' The width is the type's default widened to the column name's length, keeping
					' the sign. For example, a tInteger column named "CustomerNumber" gets -1 *
					' Max(13, 14) = -14, so it is right-aligned over 14 characters.
					m_widths(i) = Math.Sign(GetColumnWidth(i)) * Math.Max(Math.Abs(GetColumnWidth(i)), m_Table.m_T.Columns(i).Name.Length)
				Next
			End If
			Dim s As String = ""
			With m_Table.m_T
				For i As Integer = 0 To m_widths.GetUpperBound(0)
					If i > 0 Then s &= "|"
					s &= FormatAndAlign(i, .Columns(i).Name)
				Next
			End With
			Return s
		End Function

		Public Overloads Function ToString(ByVal columnNames As String) As String
			If m_widths Is Nothing Then
				ReDim m_widths(m_Table.m_T.ColumnCount - 1)
				For i As Integer = 0 To m_widths.GetUpperBound(0)
					m_widths(i) = Math.Sign(GetColumnWidth(i)) * Math.Max(Math.Abs(GetColumnWidth(i)), m_Table.m_T.Columns(i).Name.Length)
				Next
			End If

			Dim s As String
			s = ""
			With m_Table.m_T
				' Column names are separated by semicolons; an unknown name raises the
				' ArgumentException from Column.
				Dim aCols() As String = Split(columnNames, ";")
				For i As Integer = 0 To aCols.GetUpperBound(0)
					If i > 0 Then s &= "|"
					Dim cix As Integer = m_Table.Columns.Column(aCols(i)).Index
					s &= FormatAndAlign(cix, m_Table.Columns.Column(cix).Name)
				Next
			End With
			Return s
		End Function

		Friend Function ToStringColumnWidth(ByVal ix As Integer) As Integer
			' Relies on m_widths having been built by a ToString call; after any column change it
			' stays Nothing until ToString runs again.
			Return m_widths(ix)
		End Function

		Friend Function FormatAndAlign(ByVal ix As Integer, ByVal val As Object) As String
			Dim s As String
			If TypeOf val Is String Then
				s = val
			ElseIf val Is Nothing Then
				s = ""
			ElseIf TypeOf val Is Byte() Then
				' Byte arrays show only their length, for example "byte[16]".
				s = "byte[" & CType(val, Byte()).Length & "]"
			Else
				s = val.ToString()
			End If
			Dim w As Integer = ToStringColumnWidth(ix)
			' Text longer than the width is cut to width - 1 characters plus "~", so "abcdefg" at
			' width 5 becomes "abcd~". Negative widths pad on the left, which right-aligns the
			' text.
			If s.Length > Math.Abs(w) Then
				s = s.Substring(0, Math.Abs(w) - 1) & "~"
			ElseIf w < 0 Then
				s = s.PadLeft(-w)
			Else
				s = s.PadRight(w)
			End If
			Return s
		End Function

		Private Function GetColumnWidth(ByVal ix As Integer) As Integer
			' Default widths by type, with negative values right-aligning numbers. Types not
			' listed, such as tByte and tByteArray, get 10.
			Select Case m_Table.m_T.Columns(ix).DataType
				Case DataTypeEnum.tBoolean
					Return 5
				Case DataTypeEnum.tDate
					Return 20
				Case DataTypeEnum.tDouble, DataTypeEnum.tDecimal
					Return -16
				Case DataTypeEnum.tLong, DataTypeEnum.tInteger, DataTypeEnum.tShort
					Return -13
				Case DataTypeEnum.tUniqueID
					Return 36
				Case DataTypeEnum.tString
					Return 36
				Case Else
					Return 10
			End Select
		End Function

	End Class

End Namespace
