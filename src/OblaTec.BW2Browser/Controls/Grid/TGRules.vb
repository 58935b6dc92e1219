' Holds the conditional formatting rules of a TreeGrid and tests grid cells against them. TGRules
' keeps an ArrayList of TGRule objects whose Index field is kept equal to their list position by
' Add, Insert, Remove and the move methods. Each TGRule carries an operator, one or two comparison
' values and a DataRowFormat style. CheckIfRuleMatched reads a cell through the rule's header
' column, converts it by the column's data type and calls the matching Compare overload. Values
' containing "[{" are kept as originals and only become comparable after ReplaceValues has
' resolved them through the grid's business item.
Imports Nortavex

Namespace Controls.Grid
	''' <summary>
	''' Collections of formatting rules
	''' </summary>
	Partial Friend Class TGRules
		Implements IDisposable

		''' <summary>
		''' Rules in display order; slots may hold Nothing, which RenumberFrom skips and CleanUp
		''' removes. ArrayList.IndexOf and Remove go through TGRule.Equals, which compares Index (or
		''' PriorityNumber when both are -1) rather than object identity.
		''' </summary>
		Private m_Rules As ArrayList
		''' <summary>
		''' Grid handed to every rule created here; rules read its InnerTable, current style colours
		''' and business item.
		''' </summary>
		Private m_TreeGrid As TreeGrid

		''' <summary>
		''' Read from the stream as Int16. Between and NotBetween also use Value2; Contains and
		''' NotContains can only match in the String overload of Compare.
		''' </summary>
		Friend Enum RuleOperator
			Equal = 0
			NotEqual = 1
			Bigger = 2
			Smaller = 3
			BiggerEqual = 4
			SmallerEqual = 5
			Between = 6
			NotBetween = 7
			Contains = 8
			NotContains = 9
		End Enum

		''' <summary>
		''' Per-font-attribute state in the stream: NotDefined leaves the rule's font flag unset,
		''' while Active and InActive both mark it defined, with the attribute on or off.
		''' </summary>
		Friend Enum RuleTriState As Byte
			NotDefined = 0
			Active = 1
			InActive = 2
		End Enum

		Public Sub New(TreeGrid As TreeGrid)
			m_TreeGrid = TreeGrid
			m_Rules = New ArrayList
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			DisposeRules()
			m_Rules = Nothing
		End Sub

		''' <summary>
		''' Shared by Dispose and Clear; the rule objects are disposed as well as removed, so
		''' references held elsewhere point to rules without a style.
		''' </summary>
		Private Sub DisposeRules()
			For Each Rule As TGRules.TGRule In m_Rules
				If Rule IsNot Nothing Then Rule.Dispose()
			Next

			m_Rules.Clear()
		End Sub

		''' <summary>
		''' Creates a rule bound to this grid, appends it and returns its position, which is also
		''' its Index.
		''' </summary>
		Public Overloads Function Add() As Integer
			Dim Rule As New TGRule(m_TreeGrid)
			Add(Rule)
			Return Rule.Index
		End Function

		''' <summary>
		''' ArrayList.Add returns the new slot, so Index equals the position; with 3 rules present
		''' the new one gets 3.
		''' </summary>
		Public Overloads Sub Add(r As TGRule)
			Dim i As Integer
			i = m_Rules.Add(r)
			r.Index = i
		End Sub

		''' <summary>
		''' Creates an empty rule for this grid and places it at the given position.
		''' </summary>
		Public Overloads Sub AddAt(Index As Integer)
			Dim r As New TGRule(m_TreeGrid)
			Me.Insert(Index, r)
		End Sub

		''' <summary>
		''' Inserting shifts later rules one slot up, so they are renumbered from Index + 1;
		''' inserting at 1 into A0, B1, C2 gives A0, new1, B2, C3.
		''' </summary>
		Public Overloads Sub Insert(Index As Integer, r As TGRule)
			m_Rules.Insert(Index, r)
			r.Index = Index
			RenumberFrom(Index + 1)
		End Sub

		''' <summary>
		''' Restores Index = position from Start to the end of the list, skipping empty slots.
		''' </summary>
		Private Sub RenumberFrom(Start As Integer)
			For i As Integer = Start To m_Rules.Count - 1
				If m_Rules(i) IsNot Nothing Then Item(i).Index = i
			Next
		End Sub

		''' <summary>
		''' Unlinks the rule from its header first so the header no longer lists it, then disposes
		''' it. The position is taken before removal so the rules that slide down can be renumbered;
		''' a rule not found gives -1 and no renumbering.
		''' </summary>
		Public Overloads Sub Remove(r As TGRule)
			If r.Header IsNot Nothing Then r.Header.RemoveRule(r)
			r.Dispose()
			Dim Position As Integer = m_Rules.IndexOf(r)
			m_Rules.Remove(r)
			If Position >= 0 Then RenumberFrom(Position)
		End Sub

		''' <summary>
		''' Unlike Dispose, keeps the emptied list so rules can be added again.
		''' </summary>
		Public Sub Clear()
			DisposeRules()
		End Sub

		''' <summary>
		''' Swaps the rule with its predecessor in the list and in their Index fields, so
		''' SortByIndex keeps the new order; a rule already at position 0 stays put.
		''' </summary>
		Friend Sub MoveUp(Rule As TGRule)
			Dim i As Integer
			Dim i1 As Integer
			Dim r As TGRule

			i = m_Rules.IndexOf(Rule)
			If i > 0 Then
				i1 = i - 1
				r = Item(i1)
				r.Index = i
				Rule.Index = i1
				m_Rules(i) = r
				m_Rules(i1) = Rule
			End If
		End Sub

		''' <summary>
		''' Mirror of MoveUp: swaps with the next rule and does nothing when the rule is last.
		''' </summary>
		Friend Sub MoveDown(Rule As TGRule)
			Dim i As Integer
			Dim i1 As Integer
			Dim r As TGRule

			i = m_Rules.IndexOf(Rule)
			If i < m_Rules.Count - 1 Then
				i1 = i + 1
				r = Item(i1)
				r.Index = i
				Rule.Index = i1
				m_Rules(i) = r
				m_Rules(i1) = Rule
			End If
		End Sub

		''' <summary>
		''' Casts the stored entry; an empty slot yields Nothing and an index outside the list
		''' throws.
		''' </summary>
		Default Public ReadOnly Property Item(Index As Integer) As TGRule
			Get
				Return CType(m_Rules(Index), TGRule)
			End Get
		End Property

		Public ReadOnly Property Count As Integer
			Get
				Return m_Rules.Count
			End Get
		End Property

		''' <summary>
		''' Walks backwards so each RemoveAt only shifts slots already visited.
		''' </summary>
		Public Sub CleanUp()
			' remove empty rules incorrectly saved in setup
			For i As Integer = m_Rules.Count - 1 To 0 Step -1
				If m_Rules(i) Is Nothing Then m_Rules.RemoveAt(i)
			Next
		End Sub

		''' <summary>
		''' ArrayList.Sort uses TGRule.CompareTo: rules with Index 0 or more by Index, then rules
		''' with Index -1 by PriorityNumber.
		''' </summary>
		Public Sub SortByIndex()
			m_Rules.Sort()
		End Sub

		''' <summary>
		''' Reads the cell at RowIndex in the rule's header column from the grid's InnerTable,
		''' converts it by the column's DataType and calls the matching Compare overload. Returns
		''' the rule on a match, and Nothing when it does not match, when the rule has no header,
		''' when the column index or row is out of range, or for a data type not listed.
		''' </summary>
		Public Function CheckIfRuleMatched(RowIndex As Integer, RuleIndex As Integer) As TGRule
			Dim Rule As TGRule
			Dim r As TGRule
			Dim ColumnIndex As Integer
			Dim innerTable As Tools.Table

			r = Me.Item(RuleIndex)
			If r.Header IsNot Nothing Then
				ColumnIndex = r.Header.m_FieldIndex
				innerTable = m_TreeGrid.InnerTable
				' Bounds are checked before GetValue so a header pointing past the table's columns
				' or a row past RowCount simply gives no match.
				If ColumnIndex >= 0 AndAlso ColumnIndex < innerTable.Columns.Count AndAlso innerTable.RowCount > RowIndex Then
					Select Case innerTable.Columns.Column(ColumnIndex).DataType
						' Double and Decimal columns are compared as Double; Integer and Long
						' columns as Int64 in the next case.
						Case BW2Global.DataTypeEnum.tDouble, BW2Global.DataTypeEnum.tDecimal
							If r.Compare(CDbl(innerTable.GetValue(RowIndex, ColumnIndex))) Then Rule = r
						Case BW2Global.DataTypeEnum.tInteger, BW2Global.DataTypeEnum.tLong, BW2Global.DataTypeEnum.tDouble, BW2Global.DataTypeEnum.tDecimal
							If r.Compare(CLng(innerTable.GetValue(RowIndex, ColumnIndex))) Then Rule = r
						Case BW2Global.DataTypeEnum.tBoolean
							If r.Compare(CBool(innerTable.GetValue(RowIndex, ColumnIndex))) Then Rule = r
						Case BW2Global.DataTypeEnum.tDate
							If r.Compare(CDate(innerTable.GetValue(RowIndex, ColumnIndex))) Then Rule = r
						Case BW2Global.DataTypeEnum.tString, BW2Global.DataTypeEnum.tString
							If r.Compare(CStr(innerTable.GetValue(RowIndex, ColumnIndex))) Then Rule = r
					End Select
				End If
			End If

			Return Rule
		End Function

		''' <summary>
		''' Compares a caller-supplied string against the rule with the String overload, without
		''' reading the grid; returns the rule on a match, otherwise Nothing.
		''' </summary>
		Public Function CheckIfRuleMatched(Key As String, RuleIndex As Integer) As TGRule
			Dim Rule As TGRule
			Dim r As TGRule

			r = Item(RuleIndex)
			If r.Compare(Key) Then Rule = r
			Return Rule
		End Function

		''' <summary>
		''' Resolves placeholder values of every rule; until this runs, a value set with "[{" text
		''' leaves the compared field at its previous contents.
		''' </summary>
		Friend Sub ReplaceValues()
			For i As Integer = 0 To m_Rules.Count - 1
				Item(i).ReplaceValue()
			Next
		End Sub

		Partial Friend Class TGRule
			Implements IDisposable
			Implements IComparable


			''' <summary>
			''' Resolved from the container for each rule instance; used for the translated words in
			''' GetDescription.
			''' </summary>
			Private ReadOnly translationService As ITranslationService = ContainerFactory.GetItem(Of ITranslationService)(Nothing)

			''' <summary>
			''' Header the rule is evaluated against; its m_FieldIndex selects the grid column in
			''' CheckIfRuleMatched.
			''' </summary>
			Private m_Header As TGHeaders.TGHeader

			Public [Operator] As RuleOperator
			''' <summary>
			''' Resolved values used by Compare and shown by DisplayValue1 and DisplayValue2; the
			''' Original fields hold text containing "[{" until ReplaceValue fills the resolved
			''' field.
			''' </summary>
			Friend m_Value1 As String = ""
			Friend m_Value1Original As String = ""
			Friend m_Value2 As String = ""
			Friend m_Value2Original As String = ""
			''' <summary>
			''' Position in the owning list, kept in step by TGRules; -1 makes the rule sort after
			''' indexed ones, by PriorityNumber.
			''' </summary>
			Public Index As Integer
			Public PriorityNumber As Integer = 0
			''' <summary>
			''' Formatting carried by the rule; colours left Empty mean the rule sets no colour of
			''' that kind.
			''' </summary>
			Friend m_Style As BW2Browser.Controls.Grid.Formatting.DataRowFormat
			Private m_ApplyColumn As TGHeaders.TGHeader
			Friend m_ApplyColumnGUID As String
			Private m_TreeGrid As TreeGrid
			''' <summary>
			''' Colours as assigned, before GetColor maps the alpha markers; the style holds the
			''' mapped value.
			''' </summary>
			Private m_OrigBGColor As Color
			Private m_OrigFrameColor As Color


			''' <summary>
			''' Starts with Empty font, background and border colours so a new rule overrides none
			''' of them, and flags the border as belonging to a rule.
			''' </summary>
			Public Sub New(TreeGrid As TreeGrid)
				m_TreeGrid = TreeGrid
				m_Style = New BW2Browser.Controls.Grid.Formatting.DataRowFormat(m_TreeGrid, "Rule")
				m_Style.Cell.Font.Fill.Color1 = Color.Empty
				m_Style.Cell.BackgroundFill.Color1 = Color.Empty
				m_Style.Cell.Border.Fill.Color1 = Color.Empty
				m_Style.Cell.Border.IsRule = True
			End Sub

			''' <summary>
			''' Disposes the style and drops the header and grid references; property accessors that
			''' touch the style need it, so the rule is not reusable afterwards.
			''' </summary>
			Public Sub Dispose() Implements IDisposable.Dispose
				m_Header = Nothing
				m_Style.Dispose()
				m_Style = Nothing
				m_TreeGrid = Nothing
			End Sub

			Public ReadOnly Property DisplayValue1 As String
				Get
					Return m_Value1
				End Get
			End Property

			Public ReadOnly Property DisplayValue2 As String
				Get
					Return m_Value2
				End Get
			End Property

			''' <summary>
			''' The getter prefers the unresolved original, so editing keeps the placeholder text.
			''' Text with "[{" is stored only as the original and m_Value1 keeps its last resolved
			''' value; plain text replaces m_Value1 and clears the original. Setting "[{X}]" then
			''' reading Value1 gives "[{X}]" while DisplayValue1 still shows the old value.
			''' </summary>
			Public Property Value1 As String
				Get
					If m_Value1Original = "" Then
						Return m_Value1
					Else
						Return m_Value1Original
					End If
				End Get
				Set(value As String)
					If InStr(value, "[{") > 0 Then
						m_Value1Original = value
					Else
						m_Value1 = value
						m_Value1Original = ""
					End If
				End Set
			End Property
			''' <summary>
			''' Same split as Value1, for the second operand of Between and NotBetween.
			''' </summary>
			Public Property Value2 As String
				Get
					If m_Value2Original = "" Then
						Return m_Value2
					Else
						Return m_Value2Original
					End If
				End Get
				Set(value As String)
					If InStr(value, "[{") > 0 Then
						m_Value2Original = value
					Else
						m_Value2 = value
						m_Value2Original = ""
					End If
				End Set
			End Property

			Public Property TextColor As Color
				Get
					Return m_Style.Cell.Font.Fill.Color1
				End Get
				Set(Value As Color)
					m_Style.Cell.Font.Fill.Color1 = Value
				End Set
			End Property

			''' <summary>
			''' The getter returns the mapped colour from the style, not the value last assigned.
			''' </summary>
			Public Property BackGroundColor As Color
				Get
					Return m_Style.Cell.BackgroundFill.Color1
				End Get
				Set(Value As Color)
					m_OrigBGColor = Value
					m_Style.Cell.BackgroundFill.Color1 = GetColor(m_OrigBGColor, False)
				End Set
			End Property

			''' <summary>
			''' Mapped with CellBorderAsGroupHeader = True, so a marker colour also switches on
			''' Draw3D for the border.
			''' </summary>
			Public Property FrameColor As Color
				Get
					Return m_Style.Cell.Border.Fill.Color1
				End Get
				Set(Value As Color)
					m_OrigFrameColor = Value
					m_Style.Cell.Border.Fill.Color1 = GetColor(m_OrigFrameColor, True)
				End Set
			End Property

			''' <summary>
			''' The Defined flags record whether the rule sets the attribute at all, matching
			''' RuleTriState NotDefined versus Active or InActive in ReadFromStream.
			''' </summary>
			Public Property IsBoldDefined As Boolean
				Get
					Return m_Style.Cell.Font.IsBoldDefined
				End Get
				Set(Value As Boolean)
					m_Style.Cell.Font.IsBoldDefined = Value
				End Set
			End Property

			Public Property IsItalicDefined As Boolean
				Get
					Return m_Style.Cell.Font.IsItalicDefined
				End Get
				Set(Value As Boolean)
					m_Style.Cell.Font.IsItalicDefined = Value
				End Set
			End Property

			Public Property IsUnderlineDefined As Boolean
				Get
					Return m_Style.Cell.Font.IsUnderlineDefined
				End Get
				Set(Value As Boolean)
					m_Style.Cell.Font.IsUnderlineDefined = Value
				End Set
			End Property

			Public Property IsStrikeoutDefined As Boolean
				Get
					Return m_Style.Cell.Font.IsStrikeoutDefined
				End Get
				Set(Value As Boolean)
					m_Style.Cell.Font.IsStrikeoutDefined = Value
				End Set
			End Property

			Public Property FontBold As Boolean
				Get
					Return m_Style.Cell.Font.Bold
				End Get
				Set(value As Boolean)
					m_Style.Cell.Font.Bold = value
				End Set
			End Property

			Public Property FontItalic As Boolean
				Get
					Return m_Style.Cell.Font.Italic
				End Get
				Set(value As Boolean)
					m_Style.Cell.Font.Italic = value
				End Set
			End Property

			Public Property FontUnderline As Boolean
				Get
					Return m_Style.Cell.Font.Underline
				End Get
				Set(value As Boolean)
					m_Style.Cell.Font.Underline = value
				End Set
			End Property

			Public Property FontStrikeout As Boolean
				Get
					Return m_Style.Cell.Font.Strikeout
				End Get
				Set(value As Boolean)
					m_Style.Cell.Font.Strikeout = value
				End Set
			End Property

			''' <summary>
			''' Also records in the border style whether an apply column is set.
			''' </summary>
			Public Property ApplyColumn As TGHeaders.TGHeader
				Get
					Return m_ApplyColumn
				End Get
				Set(Value As TGHeaders.TGHeader)
					m_ApplyColumn = Value

					m_Style.Cell.Border.IsApplyColumn = (m_ApplyColumn IsNot Nothing)
				End Set
			End Property

			''' <summary>
			''' Keeps the two-way link with the header: with AddRuleToHeader True the rule leaves
			''' the old header's list and joins the new one. Passing False only stores the
			''' reference, for callers that update the header themselves. Assigning the same header
			''' does nothing.
			''' </summary>
			Public Property Header(Optional AddRuleToHeader As Boolean = True) As TGHeaders.TGHeader
				Get
					Return m_Header
				End Get
				Set(Value As TGHeaders.TGHeader)
					If m_Header IsNot Value Then
						If AddRuleToHeader AndAlso m_Header IsNot Nothing Then
							m_Header.RemoveRule(Me)
						End If

						m_Header = Value

						If AddRuleToHeader AndAlso m_Header IsNot Nothing Then m_Header.AddRule(Me)
					End If
				End Set
			End Property

			''' <summary>
			''' Fully transparent black (ToArgb 0) becomes Color.Empty. Alpha 254, 253 and 252
			''' select the current style's BaseColor, GroupLevel2 and GroupLevel3 colours and, for
			''' borders, also turn on Draw3D; any other colour is returned unchanged, so an ARGB of
			''' (253, 0, 0, 0) resolves to GroupLevel2.
			''' </summary>
			Private Function GetColor(Color As Color, CellBorderAsGroupHeader As Boolean) As Color
				If (Color.ToArgb = 0) Then Return Color.Empty

				Select Case Color.A
					Case 254
						If CellBorderAsGroupHeader Then m_Style.Cell.Border.Draw3D = True
						Return m_TreeGrid.m_App.CurrentStyle.Colors.BaseColor
					Case 253
						If CellBorderAsGroupHeader Then m_Style.Cell.Border.Draw3D = True
						Return m_TreeGrid.m_App.CurrentStyle.Colors.GetColor("GroupLevel2")
					Case 252
						If CellBorderAsGroupHeader Then m_Style.Cell.Border.Draw3D = True
						Return m_TreeGrid.m_App.CurrentStyle.Colors.GetColor("GroupLevel3")
					Case Else
						Return Color
				End Select
			End Function


			''' <summary>
			''' Builds readable text: the header caption (through the business item when the header
			''' has a translation, else the field name), then the operator symbol or translated
			''' word, then the resolved values. Header "Amount", Between, 10 and 20 gives "Amount",
			''' translated Between, "10", translated And, "20". Without a header only the translated
			''' "Rule" is returned.
			''' </summary>
			Public Function GetDescription() As String
				Dim s As String = ""
				Dim v1 As String = DisplayValue1
				Dim v2 As String = DisplayValue2

				If m_Header Is Nothing Then Return translationService.GetTranslationByKey("Rule")

				If m_Header.Translation <> "" Then
					s = m_TreeGrid.Container.BusinessItem.GetCaptionByKey(m_Header.CaptionKey, m_Header.FieldName, m_Header.Translation, m_Header.m_TranslateFormat)
				Else
					s = m_Header.FieldName
				End If
				Select Case [Operator]
					Case RuleOperator.Equal
						s = s & " = " & v1
					Case RuleOperator.NotEqual
						s = s & " not = " & v1
					Case RuleOperator.Bigger
						s = s & " > " & v1
					Case RuleOperator.Smaller
						s = s & " < " & v1
					Case RuleOperator.BiggerEqual
						s = s & " >= " & v1
					Case RuleOperator.SmallerEqual
						s = s & " <= " & v1
					Case RuleOperator.Between
						s = s & " " & translationService.GetTranslationByKey("Between") & " " & v1 & " " & translationService.GetTranslationByKey("And") & " " & v2
					Case RuleOperator.NotBetween
						s = s & " " & translationService.GetTranslationByKey("NotBetween") & " " & v1 & " " & translationService.GetTranslationByKey("And") & " " & v2
					Case RuleOperator.Contains
						s = s & " " & translationService.GetTranslationByKey("Contains") & " " & v1
					Case RuleOperator.NotContains
						s = s & " " & translationService.GetTranslationByKey("NotContains") & " " & v1
				End Select
				Return s
			End Function

			''' <summary>
			''' An empty or non-numeric Value1 never matches. Between excludes both ends: with 10
			''' and 20, 15 is between while 10 and 20 are not. An unreadable Value2 makes both range
			''' operators false; Contains operators never match numbers.
			''' </summary>
			Public Function Compare(Value As Int64) As Boolean
				Dim v1 As Int64
				Dim v2 As Int64

				If m_Value1 = "" Then Return False
				Try
					v1 = CLng(m_Value1)
				Catch ex As Exception
					Return False
				End Try

				Select Case [Operator]
					Case RuleOperator.Equal
						Return (Value = v1)

					Case RuleOperator.NotEqual
						Return (Not Value = v1)

					Case RuleOperator.Bigger
						Return (Value > v1)

					Case RuleOperator.Smaller
						Return (Value < v1)

					Case RuleOperator.BiggerEqual
						Return (Value >= v1)

					Case RuleOperator.SmallerEqual
						Return (Value <= v1)

					Case RuleOperator.Between
						Try
							v2 = CLng(m_Value2)
						Catch ex As Exception
							Return False
						End Try
						Return (Value > v1 AndAlso Value < v2)

					Case RuleOperator.NotBetween
						Try
							v2 = CLng(m_Value2)
						Catch ex As Exception
							Return False
						End Try
						Return (Value <= v1 OrElse Not Value < v2)

					Case RuleOperator.Contains, RuleOperator.NotContains
						Return False
				End Select
			End Function


			''' <summary>
			''' Same rules as the Int64 overload, with CDbl conversion, which reads numbers in the
			''' current culture's format.
			''' </summary>
			Public Function Compare(Value As Double) As Boolean
				Dim v1 As Double
				Dim v2 As Double

				If m_Value1 = "" Then Return False
				Try
					v1 = CDbl(m_Value1)
				Catch ex As Exception
					Return False
				End Try

				Select Case [Operator]
					Case RuleOperator.Equal
						Return (Value = v1)

					Case RuleOperator.NotEqual
						Return (Not Value = v1)

					Case RuleOperator.Bigger
						Return (Value > v1)

					Case RuleOperator.Smaller
						Return (Value < v1)

					Case RuleOperator.BiggerEqual
						Return (Value >= v1)

					Case RuleOperator.SmallerEqual
						Return (Value <= v1)

					Case RuleOperator.Between
						Try
							v2 = CDbl(m_Value2)
						Catch ex As Exception
							Return False
						End Try
						Return (Value > v1 AndAlso Value < v2)

					Case RuleOperator.NotBetween
						Try
							v2 = CDbl(m_Value2)
						Catch ex As Exception
							Return False
						End Try
						Return (Not Value > v1 OrElse Not Value < v2)

					Case RuleOperator.Contains, RuleOperator.NotContains
						Return False
				End Select
			End Function

			''' <summary>
			''' An empty or unreadable Value1 never matches. For every operator except Equal and
			''' NotEqual a value with zero Ticks, the default DateTime, is rejected, so blank cells
			''' only take part in equality tests.
			''' </summary>
			Public Function Compare(Value As DateTime) As Boolean
				Dim v1 As DateTime
				Dim v2 As DateTime

				If m_Value1 = "" Then Return False
				Try
					v1 = CDate(m_Value1)
				Catch
					If m_Value1 = "" Then
						v1 = Nothing
					Else
						Return False
					End If
				End Try

				If [Operator] <> RuleOperator.Equal AndAlso [Operator] <> RuleOperator.NotEqual AndAlso Value.Ticks = 0 Then
					Return False
				End If

				Select Case [Operator]
					Case RuleOperator.Equal
						Return (Value = v1)

					Case RuleOperator.NotEqual
						Return (Not Value = v1)

					Case RuleOperator.Bigger
						Return (Value > v1)

					Case RuleOperator.Smaller
						Return (Value < v1)

					Case RuleOperator.BiggerEqual
						Return (Value >= v1)

					Case RuleOperator.SmallerEqual
						Return (Value <= v1)

					' An unreadable Value2 falls back to the default DateTime, which no date is
					' below, so Between then matches nothing.
					Case RuleOperator.Between
						Try
							v2 = CDate(m_Value2)
						Catch
							v2 = Nothing
						End Try
						Return (Value > v1 AndAlso Value < v2)

					Case RuleOperator.NotBetween
						Try
							v2 = CDate(m_Value2)
						Catch
							v2 = Nothing
						End Try
						Return (Value <= v1 OrElse Not Value < v2)

					Case RuleOperator.Contains, RuleOperator.NotContains
						Return False
				End Select
			End Function

			''' <summary>
			''' Treats False as below True: Bigger matches only True against False, SmallerEqual
			''' everything except True against False. An empty Value1 counts as False; text CBool
			''' cannot read gives False. Range and contains operators never match.
			''' </summary>
			Public Function Compare(Value As Boolean) As Boolean
				Dim v1 As Boolean

				If m_Value1 = "" Then
					v1 = False
				Else
					Try
						v1 = CBool(m_Value1)
					Catch ex As Exception
						Return False
					End Try
				End If
				Select Case [Operator]
					Case RuleOperator.Equal
						Return (Value = v1)

					Case RuleOperator.NotEqual
						Return (Value <> v1)

					Case RuleOperator.Bigger
						Return (Value AndAlso Not v1)

					Case RuleOperator.BiggerEqual
						Return (Value OrElse Not v1)

					Case RuleOperator.Smaller
						Return (Not Value AndAlso v1)

					Case RuleOperator.SmallerEqual
						Return (Not Value OrElse v1)

					Case RuleOperator.Between, RuleOperator.NotBetween, RuleOperator.Contains, RuleOperator.NotContains
						Return False
				End Select
			End Function

			''' <summary>
			''' Uses VB string operators; Between and NotBetween use m_Value2 directly. Contains and
			''' NotContains search case-insensitively through CompareMethod.Text, so "Total"
			''' contains "tot".
			''' </summary>
			Public Function Compare(Value As String) As Boolean
				Dim v1 As String

				v1 = If(m_Value1, "")

				Select Case [Operator]
					Case RuleOperator.Equal
						Return Value = v1

					Case RuleOperator.NotEqual
						Return Value <> v1

					Case RuleOperator.Bigger
						Return Value > v1

					Case RuleOperator.Smaller
						Return Value < v1

					Case RuleOperator.BiggerEqual
						Return Value >= v1

					Case RuleOperator.SmallerEqual
						Return Value <= v1

					Case RuleOperator.Between
						Return (Value > v1 AndAlso Value < m_Value2)

					Case RuleOperator.NotBetween
						Return (Value <= v1 OrElse Not Value < m_Value2)

					Case RuleOperator.Contains
						Return (InStr(Value, v1, CompareMethod.Text) > 0)

					Case RuleOperator.NotContains
						Return (InStr(Value, v1, CompareMethod.Text) <= 0)
				End Select
			End Function

			''' <summary>
			''' Reads in a fixed order: Index (only for version above 14), Int16 operator, Value1
			''' and Value2 through their setters so placeholder text lands in the originals, the
			''' text colour, then four RuleTriState bytes for bold, italic, underline and strikeout.
			''' Version above 25 adds background and frame colours, above 26 the apply-column GUID.
			''' The order must match whatever wrote the stream.
			''' </summary>
			Public Sub ReadFromStream(Version As Integer, Reader As IO.BinaryReader)
				If Version > 14 Then Index = Reader.ReadInt32
				[Operator] = Reader.ReadInt16
				Value1 = Reader.ReadString
				Value2 = Reader.ReadString
				' Arguments are evaluated left to right, so the first byte read is alpha, then
				' red, green and blue.
				Dim Color As Color = Color.FromArgb(Reader.ReadByte, Reader.ReadByte, Reader.ReadByte, Reader.ReadByte)

				If Color.ToArgb = 0 Then
					m_Style.Cell.Font.Fill.Color1 = Color.Empty
				Else
					m_Style.Cell.Font.Fill.Color1 = Color
				End If

				Dim bo, it, un, st As Boolean
				Dim b0, b1, b2, b3 As Byte
				b0 = Reader.ReadByte
				b1 = Reader.ReadByte
				b2 = Reader.ReadByte
				b3 = Reader.ReadByte

				' A stored 255 is read as Active.
				If b0 = 255 Then b0 = 1
				If b1 = 255 Then b1 = 1
				If b2 = 255 Then b2 = 1
				If b3 = 255 Then b3 = 1

				' A byte outside 0 to 2 matches no case, leaving the defined flag as it was and
				' the attribute off.
				Select Case b0
					Case RuleTriState.NotDefined
						m_Style.Cell.Font.IsBoldDefined = False
						bo = False

					Case RuleTriState.Active
						m_Style.Cell.Font.IsBoldDefined = True
						bo = True

					Case RuleTriState.InActive
						m_Style.Cell.Font.IsBoldDefined = True
						bo = False
				End Select
				Select Case b1
					Case RuleTriState.NotDefined
						m_Style.Cell.Font.IsItalicDefined = False
						it = False

					Case RuleTriState.Active
						m_Style.Cell.Font.IsItalicDefined = True
						it = True

					Case RuleTriState.InActive
						m_Style.Cell.Font.IsItalicDefined = True
						it = False
				End Select
				Select Case b2
					Case RuleTriState.NotDefined
						m_Style.Cell.Font.IsUnderlineDefined = False
						un = False

					Case RuleTriState.Active
						m_Style.Cell.Font.IsUnderlineDefined = True
						un = True

					Case RuleTriState.InActive
						m_Style.Cell.Font.IsUnderlineDefined = True
						un = False
				End Select
				Select Case b3
					Case RuleTriState.NotDefined
						m_Style.Cell.Font.IsStrikeoutDefined = False
						st = False

					Case RuleTriState.Active
						m_Style.Cell.Font.IsStrikeoutDefined = True
						st = True

					Case RuleTriState.InActive
						m_Style.Cell.Font.IsStrikeoutDefined = True
						st = False
				End Select
				' Rebuilds the font with its current name and size and the four attributes
				' gathered above.
				m_Style.Cell.Font.SetStyle(m_Style.Cell.Font.FontName, m_Style.Cell.Font.Size, bo, it, un, st)

				'Next Fields not defined in rules dialog frm_FormatRule
				'But added to create a perfect clone
				If Version > 25 Then
					' Set through the properties so alpha markers are mapped by GetColor.
					BackGroundColor = Color.FromArgb(Reader.ReadByte, Reader.ReadByte, Reader.ReadByte, Reader.ReadByte)
					FrameColor = Color.FromArgb(Reader.ReadByte, Reader.ReadByte, Reader.ReadByte, Reader.ReadByte)
				End If
				If Version > 26 Then
					m_ApplyColumnGUID = Reader.ReadString
				Else
					m_ApplyColumnGUID = ""
				End If
			End Sub

			''' <summary>
			''' Orders rules with an Index of 0 or more first, ascending, then rules with Index -1
			''' by PriorityNumber: indexes 2, -1 (priority 5), 0, -1 (priority 1) sort as 0, 2, then
			''' priority 1, then priority 5. Any object that is not a TGRule compares as equal.
			''' </summary>
			Public Function CompareTo(Rule As Object) As Integer Implements IComparable.CompareTo
				Dim r As TGRule

				If TypeOf Rule Is TGRule Then
					r = Rule
					If Index = -1 AndAlso r.Index = -1 Then
						If PriorityNumber > r.PriorityNumber Then
							Return 1
						ElseIf PriorityNumber < r.PriorityNumber Then
							Return -1
						Else
							Return 0
						End If
					ElseIf Index > -1 AndAlso r.Index = -1 Then
						Return -1
					ElseIf Index = -1 AndAlso r.Index > -1 Then
						Return 1
					ElseIf Index > r.Index Then
						Return 1
					ElseIf Index < r.Index Then
						Return -1
					Else
						Return 0
					End If
				Else
					Return 0
				End If
			End Function

			''' <summary>
			''' Two rules with the same Index are therefore equal, which is what ArrayList.IndexOf
			''' and Remove rely on.
			''' </summary>
			Public Overloads Overrides Function Equals(obj As Object) As Boolean
				Return CompareTo(obj) = 0
			End Function

			''' <summary>
			''' Resolves the originals through the business item's ReplaceSQL. When Value1's
			''' original mentions getitemidbyguid in any case and the header has a translation, a
			''' non-zero result is taken as an item id and replaced by the cache's item text in the
			''' header's format; otherwise the replaced text is used as is. Value2 is always used as
			''' returned.
			''' </summary>
			Friend Sub ReplaceValue()
				If m_Value1Original <> "" Then
					Dim NewValue = m_TreeGrid.Container.BusinessItem.ReplaceSQL(m_Value1Original, False, Nothing, False)
					If m_Value1Original.IndexOf("getitemidbyguid", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
						If m_Header IsNot Nothing AndAlso CLng(NewValue) <> 0 AndAlso Me.m_Header.Translation <> "" Then
							m_Value1 = m_TreeGrid.m_Portal.Cache.GetItemText(CLng(NewValue), Me.m_Header.m_TranslateFormat)
						Else
							m_Value1 = NewValue
						End If
					Else
						m_Value1 = NewValue
					End If
				End If
				If m_Value2Original <> "" Then m_Value2 = m_TreeGrid.Container.BusinessItem.ReplaceSQL(m_Value2Original, False, Nothing, False)
			End Sub
		End Class
	End Class
End Namespace
