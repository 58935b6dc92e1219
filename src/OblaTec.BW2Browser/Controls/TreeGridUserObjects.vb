Imports OblaTec.BW2Browser.Interfaces
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Controls.Grid

Namespace Controls

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' 	This class provides easy access to all columns in the treegrid.
	''' </summary>
	''' -----------------------------------------------------------------------------
	Partial Public Class TreeGridColumns

		''' <summary>
		''' This object holds no column state of its own. Every member reads the grid's header
		''' collections at call time.
		''' </summary>
		Private m_TG As TreeGrid

		Friend Sub New(ByVal TG As TreeGrid)
			m_TG = TG
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Retrieves a treegrid column object based on the specified index.
		''' </summary>
		''' <param name="Index">The column index to retrieve.</param>
		''' -----------------------------------------------------------------------------
		Default Public ReadOnly Property Item(ByVal Index As Integer) As TreeGridColumn
			Get
				' Valid range is 0 to Count - 1, and Count covers visible columns only. Anything
				' outside it throws ArgumentException.
				If (Index < 0) OrElse (Index >= m_TG.m_ColumnHeaders.Count) Then Throw New System.ArgumentException("invalid index")

				Dim h As Controls.Grid.TGHeaders.TGHeader
				h = m_TG.m_ColumnHeaders(Index)

				' Every call builds a new wrapper around the same header. Two wrappers for one
				' column are therefore different objects, but their setters change the same
				' header.
				Return New TreeGridColumn(h)
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Retrieves a treegrid column object based on the specified column name.
		''' </summary>
		''' <param name="Name">The column name to retrieve.</param>
		''' -----------------------------------------------------------------------------
		Default Public ReadOnly Property Item(ByVal Name As String) As TreeGridColumn
			Get
				' An unknown name throws instead of returning Nothing. Call Exists first when the
				' column may be absent.
				If Not m_TG.m_ColumnHeaders.Exists(Name) Then Throw New System.ArgumentException("column doesn't exist: " & Name)
				Dim h As Controls.Grid.TGHeaders.TGHeader
				h = m_TG.m_ColumnHeaders(Name)

				Return New TreeGridColumn(h)
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Retrieves the first column header with the specified GUID.
		''' </summary>
		''' <param name="GUID">GUID of the column header to get.</param>
		''' <returns>The column header.</returns>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property GetItemByGUID(ByVal GUID As String) As TreeGridColumn
			Get
				Dim h As Controls.Grid.TGHeaders.TGHeader

				' Only visible columns are searched. A GUID found only in the hidden or pool lists
				' still throws here.
				h = m_TG.m_ColumnHeaders.GetHeaderByGUID(GUID)

				If h Is Nothing Then Throw New System.ArgumentException("column doesn't exist: " & GUID)

				Return New TreeGridColumn(h)
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     Gets the HiddenColumn(String Name) As TreeGridColumn
		''' </summary>
		''' <returns>TreeGridColumn</returns>
		''' -----------------------------------------------------------------------------
		Public Function GetHiddenColumn(ByVal Name As String) As TreeGridColumn
			' Hidden headers are checked before pool headers. A name present in both returns the
			' hidden one.
			If m_TG.m_HiddenHeaders.Exists(Name) Then
				Return New TreeGridColumn(m_TG.m_HiddenHeaders(Name))
			ElseIf m_TG.m_PoolHeaders.Exists(Name) Then
				Return New TreeGridColumn(m_TG.m_PoolHeaders(Name))
			Else : Throw New System.ArgumentException("hidden column doesn't exist: " & Name)
			End If
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     returns a hidden or pool column
		''' </summary>
		''' <returns>TreeGridColumn</returns>
		''' -----------------------------------------------------------------------------
		Public Function GetHiddenColumnByGUID(ByVal GUID As String) As TreeGridColumn
			Dim h As Controls.Grid.TGHeaders.TGHeader

			' Same order as GetHiddenColumn: hidden headers first, then pool headers.
			h = m_TG.m_HiddenHeaders.GetHeaderByGUID(GUID)

			If Not h Is Nothing Then
				Return New TreeGridColumn(h)
			End If

			h = m_TG.m_PoolHeaders.GetHeaderByGUID(GUID)

			If Not h Is Nothing Then
				Return New TreeGridColumn(h)
			End If

			Throw New System.ArgumentException("hidden column doesn't exist: " & GUID)
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     checks if the column exists in the control
		''' </summary>
		''' <returns>Boolean</returns>
		''' -----------------------------------------------------------------------------
		Public Function Exists(ByVal Name As String) As Boolean
			' Looks only at visible columns. Use ExistsHiddenColumn for hidden or pool columns.
			Return m_TG.m_ColumnHeaders.Exists(Name)
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' checks if the hidden column exists in the control
		''' </summary>
		''' <param name="Name">fieldname</param>
		''' -----------------------------------------------------------------------------
		Public Function ExistsHiddenColumn(ByVal Name As String) As Boolean
			If m_TG.m_HiddenHeaders.Exists(Name) Then
				Return True
			ElseIf m_TG.m_PoolHeaders.Exists(Name) Then
				Return True
			End If

			Return False
		End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Returns the number of columns.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property Count() As Integer
            Get
                Return m_TG.m_ColumnHeaders.Count
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	Clears the entire layout and removes all column definitions from the
        ''' treegrid.  less code then the method with the same name in the treegrid
        ''' object.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub Clear()
			m_TG.ClearColumns()
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Removes a single column from the treegrid
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Sub RemoveFromLayout(ByVal ColumnName As String)
			' Acts on visible columns only. Hidden and pool headers with the same name are left
			' alone.
			m_TG.m_ColumnHeaders.Remove(m_TG.m_ColumnHeaders(ColumnName))
		End Sub


		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     removes the columns that have been defined in code
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Sub RemoveCodeGeneratedColumns()
			' Code-generated headers may sit in any of the three lists, so all of them are
			' cleared.
			RemoveCodeGeneratedColumns(m_TG.m_ColumnHeaders)
			RemoveCodeGeneratedColumns(m_TG.m_PoolHeaders)
			RemoveCodeGeneratedColumns(m_TG.m_HiddenHeaders)
		End Sub


		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     removes the columns that have been defined in code
		''' </summary>
		''' -----------------------------------------------------------------------------
		Private Sub RemoveCodeGeneratedColumns(ByVal FromHeaders As TGHeaders)
			' An empty collection is left untouched.
			If FromHeaders.Count > 0 Then

				' Matches are collected first and removed afterwards. Removing while walking
				' forward by index would shift later headers down and skip one. For example, if
				' headers 1 and 2 both match, removing 1 moves the old 2 into slot 1 and the loop
				' moves on to slot 2.
				Dim list As New ArrayList

				Dim i As Integer
				For i = 0 To FromHeaders.Count - 1
					Dim h As TGHeaders.TGHeader
					h = FromHeaders(i)

					If h.IsHandledByCode Then
						list.Add(h)
					End If
				Next

				For i = 0 To list.Count - 1
					FromHeaders.Remove(DirectCast(list(i), TGHeaders.TGHeader))
				Next
			End If
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Adds columns based on the defaults TreeGrid.DefaultColumns property.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Sub AddDefaultColumns()
			m_TG.AddDefaultColumns(True)
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     Moves to pos.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Sub MoveToPos(ByVal index As Integer, ByVal col As TreeGridColumn)
			' The move happens inside the collection that owns the header, which is not
			' necessarily the visible column list.
			col.Header.m_Headers.MoveToPos(index, col.Header)
		End Sub
	End Class

	''' -----------------------------------------------------------------------------
	''' Project	 : BW2Browser
	''' Class	 : Controls.TreeGridColumn
	''' 
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This class represents a treegrid column.
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Class TreeGridColumn

		''' <summary>
		''' Thin view over one header. Setters write straight to it, and the grid sees the change
		''' immediately.
		''' </summary>
		Private m_h As Controls.Grid.TGHeaders.TGHeader

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Constructor.  Never create an instance of this object yourself.
		'''    you should always create instances through the 
		'''    TreeGridColumns object.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Friend Sub New(ByVal h As Controls.Grid.TGHeaders.TGHeader)
			m_h = h
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     Gets a reference to the internal header object.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Friend ReadOnly Property Header() As OblaTec.BW2Browser.Controls.Grid.TGHeaders.TGHeader
			Get
				Return m_h
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets and sets the current caption para.  The current caption of
		'''    non-compiled columns cannot be changed.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Property CurrentCaption() As String
			Get
				Return m_h.Caption
			End Get
			Set(ByVal value As String)
				' Only headers flagged IsHandledByCode accept a new caption. Any other header
				' throws BW2Exception.
				If m_h.IsHandledByCode Then
					m_h.Caption = value
				Else
					Throw New OblaTec.BW2Global.BW2Exception("Only code generated columns can be changed.")
				End If
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets and sets the caption key.  This is the untranslated caption and it
		'''    can only be changed for code generated columns.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Property CaptionKey() As String
			Get
				Return m_h.CaptionKey
			End Get
			Set(ByVal value As String)
				If m_h.IsHandledByCode Then
					m_h.CaptionKey = value
				Else
					Throw New OblaTec.BW2Global.BW2Exception("Only code generated columns can be changed.")
				End If
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets the DBFieldName of a column
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property FieldName() As String
			Get
				Return m_h.FieldName
			End Get
		End Property

		''' <summary>
		''' Returns the header's stored field index unchanged.
		''' </summary>
		Public ReadOnly Property FieldIndex() As Integer
			Get
				Return m_h.m_FieldIndex
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Get Property to return the translated name of a column.
		''' Translated name is for figuring out totals.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property TranslatedFieldName() As String
			Get
				' An empty translated name falls back to the field name, so a name is always
				' available for totals.
				If m_h.m_TranslatedName = "" Then
					Return m_h.FieldName
				Else
					Return m_h.m_TranslatedName
				End If
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets the translation property tied to the column.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property Translation() As String
			Get
				Return m_h.Translation
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets the translate format.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property TranslateFormat() As String
			Get
				Return m_h.m_TranslateFormat
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets and sets the alignment of the column
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Property Alignment() As TextAlignment
			Get
				Return m_h.m_Alignment
			End Get
			Set(ByVal value As TextAlignment)
				' Unlike Caption, CaptionKey and ValueFormat, alignment is written without the
				' IsHandledByCode check.
				m_h.m_Alignment = value
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' 	Gets and sets the valueformat
		''' </summary>
		''' <remarks>
		''' The valueformat cannot be changed for non-compiled columns.
		''' </remarks>
		''' -----------------------------------------------------------------------------
		Public Property ValueFormat() As String
			Get
				' The getter and setter both pass True to the header's ValueFormat.
				Return m_h.ValueFormat(True)
			End Get
			Set(ByVal value As String)
				If m_h.IsHandledByCode Then
					m_h.ValueFormat(True) = value
				Else
					Throw New OblaTec.BW2Global.BW2Exception("Only code generated columns can be changed.")
				End If

			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     Gets the check box.
		''' </summary>
		''' <returns>Boolean</returns>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property IsCheckBox() As Boolean
			Get
				Return (m_h.m_PictureBehaviour = TreeGrid.PictureBehaviour.TrueFalse)
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     Gets the picture.
		''' </summary>
		''' <returns>Boolean</returns>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property IsPicture() As Boolean
			Get
				' Any nonzero picture behaviour counts as a picture. IsCheckBox tests for
				' TrueFalse only.
				Return (m_h.m_PictureBehaviour <> 0)
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Determines if the column is visible or not.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property IsVisible() As Boolean
			Get
				Return m_h.IsVisible
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     Is read only.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Property IsReadOnly() As Boolean
			Get
				Return m_h.ReadOnly
			End Get
			Set(ByVal Value As Boolean)
				m_h.ReadOnly = Value
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     supports a mini part of RTF
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Property ConvertToRTF() As Boolean
			Get
				Return m_h.m_ConvertRTF
			End Get
			Set(ByVal Value As Boolean)
				m_h.m_ConvertRTF = Value
			End Set
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the width in pixels of a treegrid column.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Property Width() As Integer
			Get
				Return m_h.GetWidth()
			End Get
			Set(ByVal value As Integer)
				m_h.SetWidth(value)
			End Set
		End Property

	End Class

	''' -----------------------------------------------------------------------------
	''' Project	 : BW2Browser
	''' Class	 : Controls.TreeGridRules
	''' 
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' This class allows adding of TreeGridRule objects to the treegrid.
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public Class TreeGridRules

		''' <summary>
		''' Rules are stored in the grid's own rule list. This object only forwards to it.
		''' </summary>
		Private m_TG As TreeGrid

		''' <summary>
		''' Public copy of TGRules.RuleOperator. Add maps these members one by one, so a new member
		''' needs its own case there. Without it, the rule keeps whatever operator it was created
		''' with.
		''' </summary>
		Public Enum RuleOperator
			[Equal]
			[NotEqual]
			[Bigger]
			[Smaller]
			[BiggerEqual]
			[SmallerEqual]
			[Between]
			[NotBetween]
			[Contains]
			[NotContains]
		End Enum

		''' -----------------------------------------------------------------------------
		''' <summary>
		'''     constructor
		''' </summary>
		''' -----------------------------------------------------------------------------
		Friend Sub New(ByVal TG As TreeGrid)
			m_TG = TG
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' gets the number of rules defined in the treegrid.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public ReadOnly Property Count() As Integer
			Get
				Return m_TG.m_Rules.Count
			End Get
		End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' clears all rules defined in the treegrid.
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Sub Clear()
			m_TG.m_Rules.Clear()
		End Sub

		Public Sub TranslateValues()
			m_TG.m_Rules.ReplaceValues()
		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' adds a new rule to the list of rules
		''' </summary>
		''' -----------------------------------------------------------------------------
		Public Sub Add(ByVal Column As TreeGridColumn,
					   ByVal [Operator] As RuleOperator,
					   ByVal Value1 As String,
					   Optional ByVal BGColor As System.Drawing.Color = Nothing,
					   Optional ByVal FrameColor As System.Drawing.Color = Nothing,
					   Optional ByVal TextColor As System.Drawing.Color = Nothing,
					   Optional ByVal Value2 As String = "",
					   Optional ByVal Bold As TriState = TriState.UseDefault,
					   Optional ByVal Italic As TriState = TriState.UseDefault,
					   Optional ByVal Underline As TriState = TriState.UseDefault,
					   Optional ByVal Strikethrough As TriState = TriState.UseDefault)

			' The header is looked up again by field name, choosing the list according to
			' IsVisible. A hidden column is taken from the hidden list if present, otherwise from
			' the pool.
			Dim h As Controls.Grid.TGHeaders.TGHeader = Nothing

			If Column.IsVisible Then
				h = m_TG.m_ColumnHeaders(Column.FieldName)
			Else
				If m_TG.m_HiddenHeaders.Exists(Column.FieldName) Then
					h = m_TG.m_HiddenHeaders(Column.FieldName)
				Else
					h = m_TG.m_PoolHeaders(Column.FieldName)
				End If
			End If

			' Add returns the ID under which the new rule is indexed. The rule is set up through
			' that ID.
			Dim vID As Integer = m_TG.m_Rules.Add()
			With m_TG.m_Rules(vID)
				.Header(True) = h

				Select Case [Operator]
					Case TreeGridRules.RuleOperator.Between
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.Between
					Case TreeGridRules.RuleOperator.Bigger
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.Bigger
					Case TreeGridRules.RuleOperator.BiggerEqual
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.BiggerEqual
					Case TreeGridRules.RuleOperator.Contains
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.Contains
					Case TreeGridRules.RuleOperator.Equal
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.Equal
					Case TreeGridRules.RuleOperator.NotBetween
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.NotBetween
					Case TreeGridRules.RuleOperator.NotContains
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.NotContains
					Case TreeGridRules.RuleOperator.NotEqual
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.NotEqual
					Case TreeGridRules.RuleOperator.Smaller
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.Smaller
					Case TreeGridRules.RuleOperator.SmallerEqual
						.Operator = OblaTec.BW2Browser.Controls.Grid.TGRules.RuleOperator.SmallerEqual
				End Select

				.Value1 = Value1
				' Value2 is stored for every operator and is empty when the caller omits it.
				.Value2 = Value2

				.BackGroundColor = BGColor
				.FrameColor = FrameColor
				.TextColor = TextColor

				' Each TriState sets a value and a Defined flag. UseDefault clears the flag so the
				' grid's own font style is kept. False explicitly turns the style off. For
				' example, Bold = False with Italic = UseDefault forces non-bold text and leaves
				' italic to the grid.
				Select Case Bold
					Case TriState.False
						.FontBold = False
						.IsBoldDefined = True
					Case TriState.True
						.FontBold = True
						.IsBoldDefined = True
					Case TriState.UseDefault
						.FontBold = False
						.IsBoldDefined = False
				End Select

				Select Case Italic
					Case TriState.False
						.FontItalic = False
						.IsItalicDefined = True
					Case TriState.True
						.FontItalic = True
						.IsItalicDefined = True
					Case TriState.UseDefault
						.FontItalic = False
						.IsItalicDefined = False
				End Select

				' Strikethrough maps to the rule's Strikeout settings.
				Select Case Strikethrough
					Case TriState.False
						.FontStrikeout = False
						.IsStrikeoutDefined = True
					Case TriState.True
						.FontStrikeout = True
						.IsStrikeoutDefined = True
					Case TriState.UseDefault
						.FontStrikeout = False
						.IsStrikeoutDefined = False
				End Select

				Select Case Underline
					Case TriState.False
						.FontUnderline = False
						.IsUnderlineDefined = True
					Case TriState.True
						.FontUnderline = True
						.IsUnderlineDefined = True
					Case TriState.UseDefault
						.FontUnderline = False
						.IsUnderlineDefined = False
				End Select

			End With
		End Sub


	End Class

End Namespace
