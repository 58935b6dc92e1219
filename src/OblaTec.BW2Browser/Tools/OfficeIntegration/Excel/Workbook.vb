' Wraps one Excel workbook reached through late-bound COM calls and adds sheet access, search,
' formatting, CSV import, pivot tables, printing and placeholder filling on top of it. The Friend
' constructors reuse an Application supplied by the caller and mark it external. The Public
' constructors build their own Application from a Portal and later dispose it in Close. Close is
' the usual end of life: it saves a pending target file, closes the book, disposes an owned
' Application and then calls Release to free the COM references. The nested Sheet and Range types
' hold COM objects from this book and fill placeholders through a TagReplacer in a fixed order of
' passes.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global

Namespace Tools.OfficeIntegration.Excel

	Public Class Workbook
		''' <summary>
		''' The COM wrapper this book lives in. It is disposed or released by this class only when
		''' m_ExternalApplication is False.
		''' </summary>
		Private m_App As Application
		Private m_XLBook As Object
		Private m_ExternalApplication As Boolean = False
		''' <summary>
		''' Path to save a newly created book to when Close runs; an empty string means the book was
		''' opened from an existing file, or nothing is pending.
		''' </summary>
		Private m_CreatedFileName As String = ""

		Friend Sub New(Application As Application, WorkBook As Object)
			m_ExternalApplication = True
			m_App = Application
			m_XLBook = WorkBook
		End Sub
		''' <summary>
		''' Opens or creates the book inside a caller-owned Application, so Close and Release leave
		''' that Application running.
		''' </summary>
		Friend Sub New(Application As Application, File As String, Access As AccessMethod)
			m_ExternalApplication = True
			m_App = Application
			NewInnerCreateOrOpen(File, Access)
		End Sub
		''' <summary>
		''' Creates an owned Application through Init and adds an empty workbook to it.
		''' </summary>
		Public Sub New(Portal As Portal)
			MyBase.New()
			Init(Portal)
			m_XLBook = m_App.InnerApplication.Workbooks.Add()
		End Sub
		''' <summary>
		''' Workbooks.Add with a template path starts a new book based on that template. On failure
		''' the owned Application is released before the error is rethrown as BW2IOException, so no
		''' Excel instance is left behind.
		''' </summary>
		Public Sub New(Portal As Portal, Template As String)
			MyBase.New()
			Init(Portal)
			Try
				m_XLBook = m_App.InnerApplication.Workbooks.Add(Template)
			Catch ex As Exception
				Me.Application.Release()
				Throw New BW2IOException(Template, ex)
			End Try
		End Sub
		Public Sub New(Portal As Portal, File As String, Access As AccessMethod)
			MyBase.New()
			Init(Portal)
			Try
				NewInnerCreateOrOpen(File, Access)
			Catch ex As Exception
				Me.Application.Release()
				Throw
			End Try
		End Sub

		''' <summary>
		''' For a path ending in .xlt (spaces trimmed, any case), Editable is passed as the tenth
		''' Open argument, so the template file itself opens for editing rather than as a new copy.
		''' CreateOrOpen opens an existing file, or else adds a blank book and remembers the path.
		''' CreateOrOverride deletes the file first, ignoring delete errors, and always starts
		''' blank. In both create paths the file is written only by Close.
		''' </summary>
		Private Sub NewInnerCreateOrOpen(File As String, Access As AccessMethod)
			Dim Editable = File.Trim().EndsWith(".xlt", StringComparison.InvariantCultureIgnoreCase)
			Select Case Access
				Case AccessMethod.Open
					m_XLBook = m_App.InnerApplication.Workbooks.Open(File, , , , , , , , , Editable)
				Case AccessMethod.CreateOrOpen
					If IO.File.Exists(File) Then
						m_XLBook = m_App.InnerApplication.Workbooks.open(File, , , , , , , , , Editable)
					Else
						m_XLBook = m_App.InnerApplication.Workbooks.add()
						m_CreatedFileName = File
					End If
				Case AccessMethod.CreateOrOverride
					Try
						FileFunctions.DeleteFile(File)
					Catch
					End Try
					m_XLBook = m_App.InnerApplication.Workbooks.Add()
					m_CreatedFileName = File
			End Select
		End Sub
		''' <summary>
		''' m_App is still Nothing whenever a Public constructor calls this, so each of those
		''' constructors gets its own Application.
		''' </summary>
		Private Sub Init(Portal As Portal)
			If (m_App Is Nothing) Then
				m_App = New Application(Portal)
			End If
		End Sub

		''' <summary>
		''' On Error Resume Next lets every cleanup step run even if an earlier one fails. Only a
		''' failure of the pending SaveAs is kept and rethrown once cleanup has finished. Errors
		''' from Close, Dispose or Release are dropped.
		''' </summary>
		Public Sub Close(Optional SaveChanges As Boolean = True)
			Dim SaveError As Exception = Nothing
			On Error Resume Next
			If (m_XLBook IsNot Nothing) Then
				If (m_CreatedFileName <> "") Then
					Err.Clear()
					SaveAs(m_CreatedFileName)
					If Err.Number <> 0 Then SaveError = Err.GetException()
				End If

				' SaveChanges only affects books that already have a file; a book created here was
				' written just above through SaveAs.
				m_XLBook.Close(SaveChanges)
			End If

			If (m_App IsNot Nothing) AndAlso Not m_ExternalApplication Then
				m_App.Dispose()
			End If

			Release()
			If SaveError IsNot Nothing Then
				On Error GoTo 0
				Throw SaveError
			End If
		End Sub

		''' <summary>
		''' Frees the book's COM reference and, for an owned Application, that Application's
		''' reference as well. GC.Collect runs so that runtime callable wrappers still held
		''' elsewhere are finalized and Excel can exit. Errors are ignored, so calling it twice is
		''' harmless.
		''' </summary>
		Public Sub Release()
			On Error Resume Next
			If (m_XLBook IsNot Nothing) Then
				Marshal.ReleaseComObject(m_XLBook)
				m_XLBook = Nothing
			End If

			If (m_App IsNot Nothing) AndAlso Not m_ExternalApplication Then
				m_App.Release()
			End If

			GC.Collect()
		End Sub

		Public ReadOnly Property Application() As Application
			Get
				Return m_App
			End Get
		End Property
		Public ReadOnly Property InnerWorkbook() As Object
			Get
				Return m_XLBook
			End Get
		End Property

		''' <summary>
		''' Searches the given sheet's cells with Range.Find, passing fixed LookIn, LookAt and
		''' SearchOrder arguments and an empty After argument. It returns Nothing both when there is
		''' no match and when Text is empty, because the function ends without a Return.
		''' </summary>
		Protected Function FindInner(Sheet As Object, Text As String) As Object
			If Text <> "" Then
				Return Sheet.Cells.Find(Text, , -4163, 2, 1)
			End If
		End Function

		''' <summary>
		''' Loads FileName from the portal's temp folder into the sheet, with its first cell at
		''' StartRow/StartColumn. The file is parsed with tab as the only delimiter. DataTypes, when
		''' given, is handed to Excel unchanged as one entry per column.
		''' </summary>
		Public Sub ImportCSVData(ToSheet As Sheet, FileName As String, StartRow As Integer, StartColumn As Integer, Optional DataTypes As Integer() = Nothing)
			Dim Source = ToSheet.InnerSheet.Cells.Item(StartRow, StartColumn)

			With ToSheet.InnerSheet.QueryTables.Add("TEXT;" & m_App.Portal.TempPath & FileName, Source)
				.Name = FileName
				.FieldNames = True
				.RowNumbers = True
				.FillAdjacentFormulas = False
				.PreserveFormatting = False
				.RefreshOnFileOpen = False
				.RefreshStyle = 0
				.SavePassword = False
				.SaveData = True
				.AdjustColumnWidth = True
				.RefreshPeriod = 0
				.TextFilePromptOnRefresh = False
				.TextFilePlatform = 2
				.TextFileStartRow = 1
				.TextFileParseType = 1
				.TextFileTextQualifier = 1
				.TextFileConsecutiveDelimiter = False
				.TextFileTabDelimiter = True
				.TextFileSemicolonDelimiter = False
				.TextFileCommaDelimiter = False
				.TextFileSpaceDelimiter = False
				If DataTypes IsNot Nothing Then .TextFileColumnDataTypes = DataTypes
				' Refresh(False) runs the import synchronously, so the data is already in the
				' cells when the query tables are deleted below.
				.Refresh(False)
			End With

			' Removes every query table on the sheet, including any added earlier. The imported
			' values stay in place, but the link to the text file is gone.
			For Each q In ToSheet.InnerSheet.QueryTables
				q.Delete()
			Next
		End Sub
		''' <summary>
		''' Returns the 1-based index of the first worksheet containing FindText, or -1 when none
		''' does or FindText is empty.
		''' </summary>
		Friend Function FindSheetIndex(FindText As String) As Integer
			For i As Integer = 1 To m_XLBook.Worksheets.Count
				If (FindInner(m_XLBook.Worksheets(i), FindText) IsNot Nothing) Then
					Return i
				End If
			Next
			Return -1
		End Function
		''' <summary>
		''' Adds worksheets until Index exists, but adds at most 10. For example, with 3 sheets and
		''' Index 5, two sheets are added. With 3 sheets and Index 20 the loop stops at 13, and the
		''' Worksheets(Index) lookup then fails.
		''' </summary>
		Public Function GetSheet(Index As Integer) As Sheet
			Dim CountOfTries As Integer = 10
			While Index > SheetCount AndAlso CountOfTries > 0
				m_XLBook.Worksheets.Add()
				CountOfTries -= 1
			End While
			Return New Sheet(Me, m_XLBook.Worksheets(Index))
		End Function
		Public ReadOnly Property SheetCount() As Integer
			Get
				Return m_XLBook.Worksheets.Count
			End Get
		End Property
		''' <summary>
		''' Member values are the Excel alignment constants, passed to Excel unchanged by
		''' RowsVerticalAlignment.
		''' </summary>
		Public Enum VerticalAlignment As Integer
			Bottom = -4107
			Center = -4108
			Distributes = -4117
			Justify = -4130
			Top = -4160
		End Enum

		''' <summary>
		''' Builds a pivot table at ToRow/ToColumn from FromSheet's used range. The order of Columns
		''' and Rows sets each field's 1-based Position. Every measure gets the same -4157 function
		''' and a caption of "Sum of " plus the field name. An empty array skips its loop, because
		''' GetUpperBound returns -1.
		''' </summary>
		Public Sub CreatePivot(FromSheet As Sheet, ToSheet As Sheet, ToRow As Integer, ToColumn As Integer, Columns As String(), Rows As String(), Measures As String())
			Dim Source = ToSheet.InnerSheet.Cells(ToRow, ToColumn)
			Dim PivotTable = m_XLBook.PivotCaches.Add(1, FromSheet.InnerSheet.usedrange()).CreatePivotTable(Source)

			For i As Integer = 0 To Columns.GetUpperBound(0)
				With PivotTable.PivotFields(Columns(i))
					.Orientation = 2
					.Position = i + 1
				End With
			Next

			For i As Integer = 0 To Rows.GetUpperBound(0)
				With PivotTable.PivotFields(Rows(i))
					.Orientation = 1
					.Position = i + 1
				End With
			Next

			For Each Field As String In Measures
				With PivotTable.PivotFields(Field)
					.Orientation = 4
					.Position = 1
					.Name = "Sum of " & Field
					.Function = -4157
				End With
			Next
		End Sub
		''' <summary>
		''' Single-measure overload. It matches the array version except that it configures exactly
		''' one data field.
		''' </summary>
		Public Sub CreatePivot(FromSheet As Sheet, ToSheet As Sheet, ToRow As Integer, ToColumn As Integer, Columns As String(), Rows As String(), Measure As String)
			Dim Source = ToSheet.InnerSheet.Cells(ToRow, ToColumn)
			Dim PivotTable = m_XLBook.PivotCaches.Add(1, FromSheet.InnerSheet.usedrange()).CreatePivotTable(Source)

			For i As Integer = 0 To Columns.GetUpperBound(0)
				With PivotTable.PivotFields(Columns(i))
					.Orientation = 2
					.Position = i + 1
				End With
			Next

			For i As Integer = 0 To Rows.GetUpperBound(0)
				With PivotTable.PivotFields(Rows(i))
					.Orientation = 1
					.Position = i + 1
				End With
			Next

			With PivotTable.PivotFields(Measure)
				.Orientation = 4
				.Position = 1
				.Name = "Sum of " & Measure
				.Function = -4157
			End With
		End Sub

		Public Sub SaveAs(Filename As String)
			m_XLBook.SaveAs(Filename)
		End Sub
		''' <summary>
		''' Printing ignores Preview, which is always False in this branch. PrintToFile is set
		''' exactly when ToFileName is non-empty. The preview branch shows only the active sheet and
		''' ignores CopiesCount and ToFileName.
		''' </summary>
		Public Sub Print(Optional CopiesCount As Integer = 1, Optional Preview As Boolean = False, Optional ToFileName As String = "")
			If (Not Preview) Then
				m_XLBook.PrintOut(, , CopiesCount, Preview, , (ToFileName <> ""), , ToFileName)
			Else
				m_XLBook.ActiveSheet.PrintPreview(True)
			End If
		End Sub

		''' <summary>
		''' Gives access to one worksheet's cells and runs placeholder replacement on it.
		''' m_FoundRanges holds the cell addresses already visited in the current Find/FindNext
		''' walk, because Excel's FindNext wraps back to the first match.
		''' </summary>
		Public Class Sheet
			Private m_Sheet As Object = Nothing
			Private m_Book As Workbook = Nothing
			Private m_FoundRanges As New Hashtable()
			Public Sub New(Book As Workbook, Sheet As Object)
				m_Book = Book
				m_Sheet = Sheet
			End Sub
			''' <summary>
			''' Drops the sheet's COM reference and its link to the book; errors are ignored.
			''' </summary>
			Public Sub Release()
				On Error Resume Next
				m_Book = Nothing
				If (m_Sheet IsNot Nothing) Then
					Marshal.ReleaseComObject(m_Sheet)
					m_Sheet = Nothing
				End If
				GC.Collect()
			End Sub

			Public ReadOnly Property InnerSheet() As Object
				Get
					Return m_Sheet
				End Get
			End Property

			Public Property Name() As String
				Get
					Return m_Sheet.name
				End Get
				Set(Value As String)
					m_Sheet.name = Value
				End Set
			End Property
			Public Property RowsVerticalAlignment() As VerticalAlignment
				Get
					Return CType(m_Sheet.Rows.VerticalAlignment, VerticalAlignment)
				End Get
				Set(Value As VerticalAlignment)
					m_Sheet.Rows.VerticalAlignment = CInt(Value)
				End Set
			End Property

			Public Function GetColumn(Index As Integer) As Range
				Return New Range(m_Sheet.Cells(1, Index).EntireColumn())
			End Function
			Public Function GetRow(Index As Integer) As Range
				Return New Range(m_Sheet.Cells(Index, 1).Entirerow())
			End Function
			Public Sub SelectCell(Row As Integer, Column As Integer)
				m_Sheet.Cells(Row, Column).Select()
			End Sub

			''' <summary>
			''' Returns Nothing when Text is empty or not found.
			''' </summary>
			Public Function Find(Text As String) As Range
				Dim oFound As Object = m_Book.FindInner(m_Sheet, Text)
				If (oFound IsNot Nothing) Then
					Return New Range(oFound)
				End If
			End Function
			''' <summary>
			''' Continues the sheet-wide search after the given cell. Excel wraps around to earlier
			''' matches, so callers must detect repeats themselves.
			''' </summary>
			Public Function FindNext(After As Range) As Range
				Dim oFound As Object = m_Sheet.cells.findnext(After.InnerRange)
				If (oFound IsNot Nothing) Then
					Return New Range(oFound)
				End If
			End Function

			''' <summary>
			''' The getter returns the cell's displayed, formatted text, while Value returns the
			''' stored value. Appending "" turns an empty or Nothing result into "". Both setters
			''' assign the string to the cell in the same way.
			''' </summary>
			Default Public Property Text(ByVal Row As Integer, ByVal Column As Integer) As String
				Get
					Return m_Sheet.cells(Row, Column).Text & ""
				End Get
				Set(ByVal Value As String)
					m_Sheet.cells(Row, Column) = Value
				End Set
			End Property
			Public Property Value(ByVal Row As Integer, ByVal Column As Integer) As String
				Get
					Return m_Sheet.cells(Row, Column).Value & ""
				End Get
				Set(Value As String)
					m_Sheet.cells(Row, Column) = Value
				End Set
			End Property

			''' <summary>
			''' Replaces every occurrence of FindText inside each matching cell, ignoring case, and
			''' then searches onward from that cell.
			''' </summary>
			Public Sub ReplaceText(FindText As String, ReplaceText As String)
				Dim oFound As Object = m_Book.FindInner(m_Sheet, FindText)
				While Not oFound Is Nothing
					oFound.value = Replace(oFound.value, FindText, ReplaceText, 1, -1, CompareMethod.Text)
					oFound = m_Sheet.cells.findnext(oFound)
				End While
			End Sub
			Private Sub InsertPicture(File As String)
				m_Sheet.Pictures.Insert(File)
			End Sub
			''' <summary>
			''' Only tString changes anything: the "@" text format keeps entries such as leading
			''' zeros as typed. Other data types leave the column format unchanged.
			''' </summary>
			Public Sub FormatColumn(Index As Integer, DataType As BW2Global.DataTypeEnum)
				Dim Column = m_Sheet.Cells(1, Index).EntireColumn()

				Select Case DataType
					Case BW2Global.DataTypeEnum.tString
						Column.NumberFormat = "@"
				End Select
			End Sub
			Public Sub FormatHeaderRow(Index As Integer)
				With m_Sheet.Cells(Index, 1).EntireRow()
					.Font.Bold = True
				End With
			End Sub
			''' <summary>
			''' Sets the text format as in the two-argument overload, then maps each TextAlignment
			''' value to an Excel horizontal alignment constant. Other alignment values leave the
			''' alignment unchanged.
			''' </summary>
			Public Sub FormatColumn(Index As Integer, DataType As BW2Global.DataTypeEnum, Alignment As TextAlignment)
				Dim Column = m_Sheet.Cells(1, Index).EntireColumn()
				Select Case DataType
					Case BW2Global.DataTypeEnum.tString
						Column.NumberFormat = "@"
				End Select

				Select Case Alignment
					Case OblaTec.BW2Browser.Controls.TextAlignment.Center
						Column.HorizontalAlignment = -4108
					Case TextAlignment.Left
						Column.HorizontalAlignment = -4131
					Case TextAlignment.Right
						Column.HorizontalAlignment = -4152
				End Select
			End Sub
			Public Sub AutoSize()
				m_Sheet.Cells.EntireColumn.AutoFit()
			End Sub
			''' <summary>
			''' Fills placeholders from BItem in a fixed sequence of passes. Each pass searches the
			''' sheet again, so text written by an earlier pass is visible to the later ones.
			''' Properties are gathered by FindProperties before ReplaceProperties uses them. The
			''' replacer is attached to BItem only while this runs; Finally disposes it and detaches
			''' it even when a pass throws.
			''' </summary>
			Public Sub ReplaceBW2PlaceHolders(BItem As BusinessItem, Optional Prefix As String = "", Optional AdditionalFields As Hashtable = Nothing)
				Dim TR As TagReplacer = Nothing
				Try
					BItem.TagReplacer = New TagReplacer(BItem, Prefix, Application.StartTag, Application.EndTag)
					TR = BItem.TagReplacer
					ReplaceAdditionals(AdditionalFields)
					ReplaceConstants(TR)
					ReplaceTags(TR, TagReplacer.TagType.OpenItem)
					FindProperties(TR)
					ReplaceProperties(TR)
					ReplaceTags(TR, TagReplacer.TagType.Substring)
					ReplaceTags(TR, TagReplacer.TagType.Function)
					ReplaceTags(TR, TagReplacer.TagType.Translation)
					ReplaceTags(TR, TagReplacer.TagType.CacheTranslation)
					ReplaceTags(TR, TagReplacer.TagType.IfClause)
					ReplaceTags(TR, TagReplacer.TagType.Picture)
					ReplaceTags(TR, TagReplacer.TagType.Format)
				Finally
					If TR IsNot Nothing Then
						TR.Dispose()
						TR = Nothing
					End If
					BItem.TagReplacer = Nothing
				End Try
			End Sub

			''' <summary>
			''' Replaces every occurrence of the full placeholder (SearchTag, Tag, EndTag) in the
			''' cell's value, ignoring case.
			''' </summary>
			Private Sub SetNewValue(Cell As Range, SearchTag As String, Tag As String, NewValue As String)
				Cell.InnerRange.value = Replace(Cell.InnerRange.value, SearchTag & Tag & Application.EndTag, NewValue, 1, -1, CompareMethod.Text)
			End Sub
			''' <summary>
			''' Collects the text between each SearchTag and the following EndTag. For example, with
			''' delimiters { and } and SearchTag "{If:", the text "{If:a}x{If:b}" gives "a" (pos 1,
			''' nextpos 6, length 1) and then "b" from the rest "x{If:b}". A tag that contains
			''' StartTag again is skipped. A Nothing cell gives an empty list.
			''' </summary>
			Private Function GetTags(Cell As Range, SearchTag As String) As ArrayList
				Dim Tags As New ArrayList()
				If (Cell IsNot Nothing) Then
					Dim Text As String = Cell.InnerRange.value & ""
					Dim pos As Integer = InStr(Text, SearchTag, CompareMethod.Text)
					While pos > 0
						Dim nextpos = InStr(Text, Application.EndTag, CompareMethod.Text)
						If (nextpos > 0) Then
							Dim Tag As String = Text.Substring(pos - 1 + SearchTag.Length, nextpos - pos - SearchTag.Length)
							If Not InStr(Tag, Application.StartTag, CompareMethod.Text) > 0 Then
								Tags.Add(Tag)
							End If
							Text = Text.Substring(nextpos)
						Else
							Text = Text.Substring(pos - 1 + SearchTag.Length)
						End If
						pos = InStr(Text, SearchTag, CompareMethod.Text)
					End While
				End If
				Return Tags
			End Function
			''' <summary>
			''' Starts a new walk: clears the visited set and records the first match's address.
			''' </summary>
			Private Function GetFirst(SearchTag As String) As Range
				m_FoundRanges.Clear()
				Dim First As Range = Find(SearchTag)
				If (First IsNot Nothing) Then
					Dim Address As String = First.InnerRange.address
					m_FoundRanges.Add(Address, Address)
				End If
				Return First
			End Function
			''' <summary>
			''' Moves Cell to the next match and returns True only for a new address. It returns
			''' False when the search finds nothing or wraps back to a visited cell, and Cell may
			''' then be Nothing or a repeat.
			''' </summary>
			Private Function MoveNext(ByRef Cell As Range) As Boolean
				If (Cell IsNot Nothing) Then
					Cell = FindNext(Cell)
					If (Cell IsNot Nothing) Then
						Dim Address As String = Cell.InnerRange.address
						If Not m_FoundRanges.ContainsKey(Address) Then
							m_FoundRanges.Add(Address, Address)
							Return True
						End If
					End If
				End If
			End Function

			''' <summary>
			''' Row and column numbers of a range's top-left cell. Excel numbering starts at 1, so
			''' zero or negative values count as empty.
			''' </summary>
			Public Structure Cell
				Public RowIndex As Integer
				Public ColumnIndex As Integer
				Public Function IsEmpty() As Boolean
					Return RowIndex <= 0 OrElse ColumnIndex <= 0
				End Function
			End Structure
			''' <summary>
			''' Holds a COM range and stores its first row and column when it is created.
			''' </summary>
			Public Class Range
				Private m_Range As Object = Nothing
				Private m_Cell As Cell
				Public Sub New(Range As Object)
					m_Range = Range
					m_Cell.RowIndex = Range.row
					m_Cell.ColumnIndex = Range.column
				End Sub
				Public Property NumberFormat As String
					Get
						Return m_Range.NumberFormat
					End Get
					Set(Value As String)
						m_Range.NumberFormat = Value
					End Set
				End Property
				Public ReadOnly Property Cell As Sheet.Cell
					Get
						Return m_Cell
					End Get
				End Property
				Public ReadOnly Property InnerRange() As Object
					Get
						Return m_Range
					End Get
				End Property
			End Class

			''' <summary>
			''' Registers plain property placeholders (those with no colon) with the replacer,
			''' together with the cell each one is in. Errors are traced rather than thrown, so
			''' replacement goes on.
			''' </summary>
			Public Sub FindProperties(TR As TagReplacer)
				Try
					Dim SearchTag As String = Application.StartTag & TR.Prefix
					Dim Cell As Range = GetFirst(SearchTag)

					If (Cell IsNot Nothing) Then
						Do
							Dim Text As String = Cell.InnerRange.value & ""
							Dim pos As Integer = InStr(Text, SearchTag, CompareMethod.Text)
							While pos > 0
								Dim PropertyText As String = ""
								Dim nextpos = InStr(Text, Application.EndTag, CompareMethod.Text)
								If nextpos > 0 Then
									' Takes the whole placeholder, delimiters included, and
									' continues scanning after the first EndTag.
									PropertyText = Text.Substring(pos - 1, nextpos - pos + Application.EndTag.Length)
									Text = Text.Substring(nextpos)
								Else
									Text = Text.Substring(pos - 1 + SearchTag.Length)
								End If
								pos = InStr(Text, SearchTag, CompareMethod.Text)
								If Not (PropertyText = "") Then
									' Cuts off leading SearchTag segments while a colon remains.
									' For example, SearchTag plus "If:x" plus EndTag becomes
									' "If:x" plus EndTag, no SearchTag is left, the loop exits,
									' and the colon excludes it from AddField. A name such as
									' "Name" has no colon and keeps its full text.
									While InStr(PropertyText, ":") > 0
										Dim subpos = InStr(PropertyText, SearchTag, CompareMethod.Text)
										If subpos > 0 Then
											PropertyText = PropertyText.Substring(subpos - 1 + SearchTag.Length)
										Else
											If InStr(PropertyText, ":") > 0 Then
												Exit While
											End If
										End If
									End While
									If Not (InStr(PropertyText, ":") > 0) Then
										If Not (InStr(PropertyText, SearchTag, CompareMethod.Text) > 0) Then
											PropertyText = SearchTag & PropertyText
										End If
										TR.AddField(PropertyText, SearchTag, Application.EndTag, Cell)
									End If
								End If
							End While
						Loop While (MoveNext(Cell))
					End If
				Catch ex As Exception
					m_Book.Application.Portal.Trace.BW2Trace(ex, Me)
				End Try
			End Sub

			''' <summary>
			''' Each key is literal text, not wrapped in delimiters, and is replaced by its value
			''' anywhere on the sheet.
			''' </summary>
			Private Sub ReplaceAdditionals(Fields As Hashtable)
				If (Fields IsNot Nothing) AndAlso (Fields.Count > 0) Then
					Try
						Dim e = Fields.Keys.GetEnumerator()
						While e.MoveNext()
							ReplaceText(CStr(e.Current), CStr(Fields(e.Current)))
						End While
					Catch ex As Exception
						m_Book.Application.Portal.Trace.BW2Trace(ex, Me)
					End Try
				End If
			End Sub
			''' <summary>
			''' Fills the two fixed path placeholders, then one placeholder per key of the
			''' application's Environment table.
			''' </summary>
			Private Sub ReplaceConstants(TR As TagReplacer)
				Try
					ReplaceText(Application.StartTag + "BW2StartupPath" + Application.EndTag, TR.BusinessItem.Application.StartupPath)
					ReplaceText(Application.StartTag + "BW2UserPath" + Application.EndTag, TR.BusinessItem.Application.StartupPath)
					Dim Constants = TR.BusinessItem.Application.Environment

					For Each Key As String In Constants.Keys
						ReplaceText(Application.StartTag & Key & Application.EndTag, Constants(Key))
					Next
				Catch ex As Exception
					m_Book.Application.Portal.Trace.BW2Trace(ex, Me)
				End Try
			End Sub
			''' <summary>
			''' Maps the tag type to its keyword, then walks every cell containing StartTag, Prefix
			''' and keyword and handles each tag found in it. If nothing matches, Cell is Nothing,
			''' GetTags returns an empty list and MoveNext ends the loop.
			''' </summary>
			Private Sub ReplaceTags(RP As TagReplacer, Type As TagReplacer.TagType)
				Try
					Dim Tag As String = ""
					Select Case Type
						Case TagReplacer.TagType.OpenItem
							Tag = "OpenItem:"
						Case TagReplacer.TagType.Function
							Tag = "InvokeFunction:"
						Case TagReplacer.TagType.Translation
							Tag = "Translate:"
						Case TagReplacer.TagType.CacheTranslation
							Tag = "TranslateCache:"
						Case TagReplacer.TagType.Picture
							Tag = "Picture:"
						Case TagReplacer.TagType.Substring
							Tag = "Substring:"
						Case TagReplacer.TagType.IfClause
							Tag = "If:"
						Case TagReplacer.TagType.Format
							Tag = "Format:"
					End Select

					Dim SearchTag = Application.StartTag & RP.Prefix & Tag
					Dim Cell = GetFirst(SearchTag)

					Do
						Dim Tags = GetTags(Cell, SearchTag)
						For i As Integer = 0 To Tags.Count - 1
							Dim TagInfo As String = CStr(Tags(i))
							Select Case Type
								Case TagReplacer.TagType.OpenItem
									' An OpenItem tag is always removed after RP.OpenItem runs.
									RP.OpenItem(TagInfo)
									SetNewValue(Cell, SearchTag, TagInfo, "")
								Case TagReplacer.TagType.Function
									Dim NewValue1 As String = ""
									Try
										' A failing function call is traced, and its tag is
										' replaced with an empty string. Unless ToApply is set,
										' the tag is also cleared.
										Dim res As String = RP.InvokeFunction(TagInfo)
										If RP.ToApply Then NewValue1 = res
									Catch ex As Exception
										m_Book.Application.Portal.Trace.BW2Trace(ex, Me)
									End Try
									SetNewValue(Cell, SearchTag, TagInfo, NewValue1)
								Case TagReplacer.TagType.Translation
									Dim NewValue2 As String = RP.GetTranslation(TagInfo)
									' When ToApply is false, the tag text stays in the cell.
									If RP.ToApply Then SetNewValue(Cell, SearchTag, TagInfo, NewValue2)
								Case TagReplacer.TagType.CacheTranslation
									Dim NewValue3 As String = RP.GetCacheTranslation(TagInfo)
									If RP.ToApply Then SetNewValue(Cell, SearchTag, TagInfo, NewValue3)
								Case TagReplacer.TagType.Picture
									' Pictures are inserted on the sheet, but the Picture tag text
									' itself is not removed.
									Dim Pictures As ArrayList = RP.GetDocuments(TagInfo)
									If RP.ToApply Then
										For j As Integer = 0 To Pictures.Count - 1
											InsertPicture(CStr(Pictures(j)))
										Next
									End If
								Case TagReplacer.TagType.Substring
									Dim NewValue4 As String = RP.GetPartOfText(TagInfo)
									If RP.ToApply Then SetNewValue(Cell, SearchTag, TagInfo, NewValue4)
								Case TagReplacer.TagType.IfClause
									Dim NewValue5 As String = RP.EvaluateIfClause(TagInfo)
									If RP.ToApply Then SetNewValue(Cell, SearchTag, TagInfo, NewValue5)
								Case TagReplacer.TagType.Format
									Dim NewValue6 As String = RP.GetFormattedText(TagInfo)
									If (RP.ToApply) Then
										SetNewValue(Cell, SearchTag, TagInfo, NewValue6)
									End If
							End Select
						Next
					Loop While (MoveNext(Cell))
				Catch ex As Exception
					m_Book.Application.Portal.Trace.BW2Trace(ex, Me)
				End Try
			End Sub
			''' <summary>
			''' Writes values for the fields FindProperties stored under TagType.Property. When
			''' PropertyName is empty, the name is taken from the tag by removing Word.Application's
			''' start tag plus Prefix and its end tag, then removing the additional parts.
			''' </summary>
			Private Sub ReplaceProperties(RP As TagReplacer)
				If RP.Properties.ContainsKey(TagReplacer.TagType.Property) Then
					Try
						Dim Tags As ArrayList = CType(RP.Properties(TagReplacer.TagType.Property), ArrayList)
						For i As Integer = 0 To Tags.Count - 1
							Dim TInfo As TagReplacer.TagInfo = CType(Tags(i), TagReplacer.TagInfo)
							Dim BProperty As String = TInfo.PropertyName
							If BProperty = "" Then
								BProperty = Replace(TInfo.TagName, Word.Application.StartTag & RP.Prefix, "", 1, -1, CompareMethod.Text)
								BProperty = Replace(BProperty, Word.Application.EndTag, "", 1, -1, CompareMethod.Text)
								BProperty = Utilities.ExcludeAdditionals(BProperty, TInfo)
							End If
							Dim Item As BusinessItem = RP.GetBusinessItem(TInfo, BProperty)
							If (Item IsNot Nothing) Then
								If Item.Properties.Exists(BProperty) Then
									Dim Prop As BusinessProperty = Item.Properties(BProperty)
									Select Case Prop.DataType
										' Binary and byte values are left untouched, so their
										' placeholder text stays in the cell.
										Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, BusinessProperty.BusinessPropertyDataTypeEnum.tBinary, BusinessProperty.BusinessPropertyDataTypeEnum.tBytes
											' Nothing to replace.
										Case Else
											Dim NewText As String = CStr(Prop.Value)
											' AdditionalText is appended only to a non-empty
											' value. The cell's whole value is replaced, including
											' any text around the placeholder.
											If NewText <> "" Then
												NewText = NewText & TInfo.AdditionalText
											End If
											TInfo.TagRange.InnerRange.Value = NewText
									End Select
								End If
							End If
						Next
					Catch ex As Exception
						m_Book.Application.Portal.Trace.BW2Trace(ex, Me)
					End Try
				End If
			End Sub
		End Class

	End Class

End Namespace
