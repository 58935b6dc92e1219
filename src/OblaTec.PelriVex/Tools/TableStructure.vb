' Keeps an in-memory table as parallel typed arrays per column, with SortOrder mapping view
' positions to base row indexes so rows can be filtered and sorted without moving column data.
' DoSorting first calls DoFiltering, which rebuilds SortOrder from rows that pass FilterRow
' (FilterRow to FilterColumn to Compare). It then quicksorts the first RowCount entries with
' SortCompare, which picks CompareAsNormal, CompareAsNumber or an inline conversion for each sort
' key. CurrentRowIndex is a view position whose base row is remembered so it survives re-sorting,
' and WriteToBinaryWriter and CreateFromBinaryReader share one byte layout. Option Compare Text
' makes every String =, < and > in this file a case-insensitive text comparison.
Option Compare Text

Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports OblaTec.BW2Global

Namespace Tools

    ''' <summary>
    ''' As a value type, assigning this structure copies its counters and CurrentRowIndex but shares
    ''' its arrays. RemoveRow on one copy therefore shifts array contents that another copy still
    ''' indexes with its old BaseRowCount and RowCount. Callers must work on the stored variable,
    ''' not on a copy of it.
    ''' </summary>
    Friend Structure TableStructure
        ''' <summary>
        ''' BaseRowCount counts the rows held in column storage; RowCount counts the visible rows,
        ''' which are the first RowCount entries of SortOrder after filtering.
        ''' </summary>
        Public BaseRowCount As Integer
        Public RowCount As Integer

        ''' <summary>
        ''' m_CurrentRowIndex is a position in SortOrder, while m_CurrentRowIndexReal is the base
        ''' row index found there; DoSorting uses the latter to find the same row again after
        ''' reordering.
        ''' </summary>
        Private m_CurrentRowIndex As Integer
        Private m_CurrentRowIndexReal As Integer
        ''' <summary>
        ''' The setter maps a view position to its base row through SortOrder, and any value outside
        ''' 0 to RowCount - 1 resets both fields to -1. Example: with RowCount 5 and SortOrder(2) =
        ''' 9, setting 2 stores 2 and 9, while setting 7 stores -1 and -1. SortOrder must already
        ''' hold at least RowCount entries.
        ''' </summary>
        Public Property CurrentRowIndex As Integer
            Get
                Return m_CurrentRowIndex
            End Get
            Set(value As Integer)
                m_CurrentRowIndex = value
                If m_CurrentRowIndex >= 0 AndAlso m_CurrentRowIndex < RowCount Then
                    m_CurrentRowIndexReal = SortOrder(m_CurrentRowIndex)
                Else
                    m_CurrentRowIndex = -1
                    m_CurrentRowIndexReal = -1
                End If
            End Set
        End Property
        ''' <summary>
        ''' Number of slots allocated per storage array; CreateFromBinaryReader sets it to
        ''' BaseRowCount + 10, which is also the length of SortOrder and m_RowInfos after loading.
        ''' </summary>
        Public RowCapacity As Integer

        ''' <summary>
        ''' Only the first ColumnCount elements are in use; CreateFromBinaryReader allocates extra
        ''' slots beyond them.
        ''' </summary>
        Public Columns() As ColumnStructure
        Public ColumnCount As Integer
        ''' <summary>
        ''' Holds base row indexes; entries 0 to RowCount - 1 are the filtered and sorted view, and
        ''' later entries are not part of it.
        ''' </summary>
        Public SortOrder() As Integer
        ''' <summary>
        ''' Sort keys applied in array order by SortCompare; each one names a column Index, a
        ''' comparison mode and a descending flag.
        ''' </summary>
        Public SortFields() As SortkeyStructure
        ''' <summary>
        ''' All filters must match a row (AND); a filter whose Index is -1 matches when any searched
        ''' column matches.
        ''' </summary>
        Public Filters() As FilterStructure
        Public FiltersOR As Boolean
        ''' <summary>
        ''' When set, its values are the column indexes searched by filters with Index -1; when
        ''' Nothing, all columns are searched.
        ''' </summary>
        Public FilterIndexes As Hashtable
        ''' <summary>
        ''' Per-row records kept aligned with base row indexes, so RemoveRow shifts them together
        ''' with the column data.
        ''' </summary>
        Friend m_RowInfos() As RowInfo

        ''' <summary>
        ''' One pending SortOrder range, from l to r inclusive, on the explicit stack that DoSorting
        ''' uses instead of recursion.
        ''' </summary>
        Private Structure EqualStructure
            Public l As Integer
            Public r As Integer
        End Structure

        ''' <summary>
        ''' translate values from Translates or stream extractions asynchronous
        ''' </summary>
        ''' <param name="ColumnIndex">the index of the column to translate</param>
        ''' <param name="StartRow">the start row index</param>
        ''' <param name="EndRow">the last row index</param>
        ''' <remarks></remarks>
        Private Sub TranslateColumnAsynchronous(ByVal ColumnIndex As Integer, ByVal StartRow As Integer, ByVal EndRow As Integer)
            ' With this flag set, SortCompare checks IsTranslated for each row it reads and
            ' translates rows still marked 0 on the calling thread before comparing them.
            Columns(ColumnIndex).Asynchronous = True

            ' A missing or empty flag array is allocated for the whole capacity, with every
            ' element starting at 0 (untranslated). Otherwise the flags in the range starting at
            ' StartRow are zeroed, so those rows are treated as untranslated again.
            If Columns(ColumnIndex).Storage.IsTranslated Is Nothing OrElse Columns(ColumnIndex).Storage.IsTranslated.Length <= 0 Then
                ReDim Columns(ColumnIndex).Storage.IsTranslated(0 To RowCapacity - 1)
            Else
                Array.Copy(New Byte(0 To EndRow - StartRow) {}, 0, Columns(ColumnIndex).Storage.IsTranslated, StartRow, EndRow - StartRow)
            End If

            ' The Translator is given the Columns array reference, so the background thread and
            ' this structure work on the same column elements. The method returns as soon as the
            ' thread starts, without waiting for it to finish.
            Dim t As New Translator(Columns, ColumnIndex, StartRow, EndRow)
            Dim translatorThread As Thread
            translatorThread = New Thread(New ThreadStart(AddressOf t.Start))
            translatorThread.Name = "Table Translator Thread"
            translatorThread.Start()
        End Sub

        ''' <summary>
        ''' translate values from Translates or stream extractions synchronous
        ''' </summary>
        ''' <param name="ColumnIndex">the index of the column to translate</param>
        ''' <param name="StartRow">the start row index</param>
        ''' <param name="EndRow">the last row index</param>
        ''' <remarks></remarks>
        Friend Sub TranslateColumn(ByVal ColumnIndex As Integer, ByVal StartRow As Integer, ByVal EndRow As Integer)
            ' Clearing the flag stops SortCompare from translating rows on demand, because the
            ' whole range is translated here before this method returns.
            Columns(ColumnIndex).Asynchronous = False
            ' ReDim with upper bound -1 leaves an empty array rather than Nothing;
            ' TranslateColumnAsynchronous treats that like a missing array and reallocates it.
            ReDim Columns(ColumnIndex).Storage.IsTranslated(-1)

            Dim t As New Translator(Columns, ColumnIndex, StartRow, EndRow)
            ' Runs on the calling thread, so the translation of StartRow to EndRow is finished
            ' when this call returns.
            t.Start()
        End Sub

        ''' <summary>
        ''' removes a given row from table
        ''' </summary>
        ''' <param name="RowIndex">the row index (not the sortorder array row index)</param>
        ''' <remarks></remarks>
        Public Sub RemoveRow(ByVal RowIndex As Integer)
            ' RowIndex is a base storage index, not a view position; anything outside 0 to
            ' BaseRowCount - 1 throws before any array is touched.
            If RowIndex < 0 OrElse RowIndex > BaseRowCount - 1 Then
                Throw New Exception("invalid RowIndex: " & RowIndex)
            End If

            ' Each column shifts the values after RowIndex down by one slot. The last used slot,
            ' which now holds a duplicate, is reset to its type's default. Example: BaseRowCount 4
            ' and RowIndex 1 copy slots 2 and 3 to slots 1 and 2, then clear slot 3.
            For cn As Integer = 0 To ColumnCount - 1
                With Columns(cn).Storage
                    Select Case Columns(cn).DataType
                        Case DataTypeEnum.tBoolean
                            Array.Copy(.Booleans, RowIndex + 1, .Booleans, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Booleans(BaseRowCount - 1) = False
                        Case DataTypeEnum.tByte
                            Array.Copy(.Bytes, RowIndex + 1, .Bytes, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Bytes(BaseRowCount - 1) = 0
                        Case DataTypeEnum.tDate
                            Array.Copy(.Dates, RowIndex + 1, .Dates, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Dates(BaseRowCount - 1) = New Date
                        Case DataTypeEnum.tDecimal
                            Array.Copy(.Decimals, RowIndex + 1, Columns(cn).Storage.Decimals, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Decimals(BaseRowCount - 1) = 0
                        Case DataTypeEnum.tDouble
                            Array.Copy(.Doubles, RowIndex + 1, .Doubles, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Doubles(BaseRowCount - 1) = 0
                        Case DataTypeEnum.tInteger
                            Array.Copy(.Integers, RowIndex + 1, .Integers, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Integers(BaseRowCount - 1) = 0
                        Case DataTypeEnum.tLong
                            Array.Copy(.Longs, RowIndex + 1, .Longs, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Longs(BaseRowCount - 1) = 0
                        Case DataTypeEnum.tByteArray
                            Array.Copy(.ByteArrays, RowIndex + 1, .ByteArrays, RowIndex, BaseRowCount - 1 - RowIndex)
                            .ByteArrays(BaseRowCount - 1) = Nothing
                        Case DataTypeEnum.tShort
                            Array.Copy(.Shorts, RowIndex + 1, .Shorts, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Shorts(BaseRowCount - 1) = 0
                        Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                            Array.Copy(.Strings, RowIndex + 1, .Strings, RowIndex, BaseRowCount - 1 - RowIndex)
                            .Strings(BaseRowCount - 1) = ""
                    End Select
                End With
            Next

            ' Row infos are shifted the same way so they stay aligned with the column data.
            Array.Copy(m_RowInfos, RowIndex + 1, m_RowInfos, RowIndex, BaseRowCount - 1 - RowIndex)

            ' b records whether the removed row was in the visible part of SortOrder, so RowCount
            ' only shrinks when it was. bIsValid is the position where the row was found, or -1.
            Dim b As Boolean = False
            Dim bIsValid As Integer = -1
            For i As Integer = 0 To BaseRowCount - 1
                If SortOrder(i) = RowIndex Then
                    bIsValid = i
                    If i < RowCount Then b = True
                    Exit For
                End If
            Next

            If bIsValid <> -1 Then
                ' Removes the found entry from SortOrder by moving every later entry one position
                ' down.
                Array.Copy(SortOrder, bIsValid + 1, SortOrder, bIsValid, BaseRowCount - 1 - bIsValid)
            End If

            ' Base indexes above the removed row are decremented to follow the shifted storage.
            ' Example: SortOrder 3,1,2,0 with RowIndex 1 becomes 3,2,0,0 once the gap is closed,
            ' then 2,1,0,0. The first three entries now map the old rows 3, 2 and 0 to their new
            ' indexes 2, 1 and 0.
            For i As Integer = 0 To BaseRowCount - 1
                If SortOrder(i) > RowIndex Then SortOrder(i) -= 1
            Next

            ' Decremented last because the loops above rely on the old count.
            BaseRowCount -= 1
            If b Then
                RowCount -= 1
            End If
        End Sub

        ''' <summary>
        ''' applies filters to base data and creates a new sort order array
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DoFiltering()
            ' With no filters, every base row is visible in base order. Example: BaseRowCount 3
            ' gives SortOrder 0,1,2 and RowCount 3. This array has BaseRowCount entries, not
            ' RowCapacity.
            If Filters Is Nothing OrElse Filters.Length = 0 Then
                ReDim SortOrder(0 To BaseRowCount - 1)
                For i As Integer = 0 To BaseRowCount - 1
                    SortOrder(i) = i
                Next
                RowCount = BaseRowCount
                Return
            End If

            Dim num As Integer
            ' Matching rows are packed to the front in ascending base order, and entries from num
            ' on keep 0. Example: 5 rows where rows 1 and 3 pass give 1,3,0,0,0 with RowCount 2.
            Dim FilteredSortOrder(0 To BaseRowCount - 1) As Integer
            num = 0
            For i As Integer = 0 To BaseRowCount - 1
                If FilterRow(i) Then
                    FilteredSortOrder(num) = i
                    num += 1
                End If
            Next
            ' Any earlier sort order is replaced, so DoSorting sorts again after filtering.
            SortOrder = FilteredSortOrder
            RowCount = num
        End Sub

        ''' <summary>
        ''' applies filters to one row
        ''' </summary>
        ''' <param name="RowIndex">the row to check</param>
        ''' <returns>true if row matches filter, false otherwise</returns>
        ''' <remarks></remarks>
        Private Function FilterRow(ByVal RowIndex As Integer) As Boolean
            Dim IntV As Object = Nothing

            ' Filters are combined with AND: the first filter that does not match returns False,
            ' and True is returned only after all of them have matched.
            For f As Integer = 0 To Filters.GetUpperBound(0)
                Dim index As Integer = Filters(f).Index
                ' Index -1 searches several columns and is satisfied by the first column that
                ' matches. InvalidAsFalse is True here, so a column whose value cannot be judged
                ' counts as no hit.
                If index = -1 Then
                    Dim hit As Boolean = False
                    If FilterIndexes Is Nothing Then
                        For i2 As Integer = 0 To ColumnCount - 1
                            If FilterColumn(RowIndex, i2, Filters(f).Value, Filters(f).Operator, Filters(f).Complement, Filters(f).UseValueFormat, True) Then
                                hit = True
                                Exit For
                            End If
                        Next
                    Else
                        For Each FilterKey As Object In FilterIndexes.Keys
                            If FilterColumn(RowIndex, FilterIndexes.Item(FilterKey), Filters(f).Value, Filters(f).Operator, Filters(f).Complement, Filters(f).UseValueFormat, True) Then
                                hit = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not hit Then Return False
                Else
                    ' For a single column, the optional InvalidAsFalse stays False, so a value
                    ' that cannot be judged lets the row pass this filter.
                    If Filters(f).UseValueFormat AndAlso Columns(index).DataType = DataTypeEnum.tDate Then
                        IntV = Columns(index).Storage.Dates(RowIndex)
                        If Not IsDate(IntV) Then Return False
                        If Not FilterColumn(RowIndex, index, Filters(f).Value, Filters(f).Operator, Filters(f).Complement, Filters(f).UseValueFormat) Then Return False
                    Else
                        If Not FilterColumn(RowIndex, index, Filters(f).Value, Filters(f).Operator, Filters(f).Complement, Filters(f).UseValueFormat) Then Return False
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' compares values by given operator
        ''' </summary>
        ''' <param name="Value">the string value of the cell</param>
        ''' <param name="ToCompareValue">the string to compare to</param>
        ''' <param name="Operator">the operator to compare with</param>
        ''' <param name="Invalid">this flag will be set to true if this function cannot decide if a value matches or not</param>
        ''' <param name="CanCompareLikeBeginEtc">if this is set to false likebegin, likemid and likeend operators set Invalid and return true</param>
        ''' <returns>true if value matches the filter condition, false otherwise</returns>
        Private Function Compare(ByVal Value As String, ByVal ToCompareValue As String, ByVal [Operator] As FilterOperator, ByRef Invalid As Boolean, ByVal CanCompareLikeBeginEtc As Boolean) As Boolean
            ' Unknown operators fall through the Select, leaving the default result False and
            ' Invalid unchanged.
            Select Case [Operator]
                Case FilterOperator.equal
                    ' Equality ignores case using invariant culture rules.
                    Compare = String.Equals(Value, ToCompareValue, StringComparison.InvariantCultureIgnoreCase)
                Case FilterOperator.bigger
                    ' The ordering operators compare lower-cased strings, not numbers, so "10" is
                    ' smaller than "9" because '1' sorts before '9'. Numeric cells reach this
                    ' point already formatted as text.
                    Compare = Value.ToLower(CultureInfo.InvariantCulture) > ToCompareValue.ToLower(CultureInfo.InvariantCulture)
                Case FilterOperator.biggerequal
                    Compare = Value.ToLower(CultureInfo.InvariantCulture) >= ToCompareValue.ToLower(CultureInfo.InvariantCulture)
                Case FilterOperator.smaller
                    Compare = Value.ToLower(CultureInfo.InvariantCulture) < ToCompareValue.ToLower(CultureInfo.InvariantCulture)
                Case FilterOperator.smallerequal
                    Compare = Value.ToLower(CultureInfo.InvariantCulture) <= ToCompareValue.ToLower(CultureInfo.InvariantCulture)
                ' Prefix, substring and suffix tests ignore case. When the caller disallows them,
                ' the function reports Invalid and returns True, leaving the decision to the
                ' caller's own rule.
                Case FilterOperator.likebegin, FilterOperator.likemid, FilterOperator.likeend
                    If CanCompareLikeBeginEtc Then
                        Select Case [Operator]
                            Case FilterOperator.likebegin
                                Compare = Value.StartsWith(ToCompareValue, StringComparison.InvariantCultureIgnoreCase)
                            Case FilterOperator.likemid
                                Compare = Value.IndexOf(ToCompareValue, StringComparison.InvariantCultureIgnoreCase) >= 0
                            Case FilterOperator.likeend
                                Compare = Value.EndsWith(ToCompareValue, StringComparison.InvariantCultureIgnoreCase)
                            Case Else
                                ' This case should not be reached because of select-case before.
                        End Select
                    Else
                        Invalid = True
                        Compare = True
                    End If
            End Select
        End Function

        ''' <summary>
        ''' filter one column in row by its row and column index
        ''' </summary>
        ''' <param name="RowIndex">rowindex</param>
        ''' <param name="ColumnIndex">columnindex</param>
        ''' <param name="Value">string representation of filter value</param>
        ''' <param name="Operator">filter method</param>
        ''' <param name="Complement">complement (true means negate result of filtering)</param>
        ''' <param name="UseValueFormat">true to use valueformat in column, false to not use it</param>
        ''' <param name="InvalidAsFalse">if a value cannot be compared this flag will be used to return a result, if set to true it will be false otherwise it will be true</param>
        ''' <returns>true if column in row matches filter spec, false if not</returns>
        ''' <remarks>only columns of stByteArray are not used by filter because every row in that column is unique</remarks>
        Private Function FilterColumn(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal Value As String, ByVal [Operator] As FilterOperator, ByVal Complement As Boolean, ByVal UseValueFormat As Boolean, Optional ByVal InvalidAsFalse As Boolean = False) As Boolean
            ' retVal starts as False and AsInvalid marks cells the filter cannot judge; both are
            ' resolved together at the end.
            Dim retVal As Boolean = False
            Dim AsInvalid As Boolean = False

            Dim c As ColumnStructure = Columns(ColumnIndex)

            Select Case c.DataType
                ' Booleans are turned into text (formatted, or "True"/"False") and support only
                ' equality, which ignores case under Option Compare Text. Every ordering or like
                ' operator is marked undecidable.
                Case DataTypeEnum.tBoolean
                    Dim bCompareValue As String = ""
                    If UseValueFormat Then
                        bCompareValue = Format(c.Storage.Booleans(RowIndex), c.ValueFormat)
                    Else
                        bCompareValue = c.Storage.Booleans(RowIndex).ToString & ""
                    End If
                    Select Case [Operator]
                        Case FilterOperator.equal
                            retVal = bCompareValue = Value
                        Case FilterOperator.bigger, FilterOperator.biggerequal, FilterOperator.smaller, FilterOperator.smallerequal, FilterOperator.likebegin, FilterOperator.likemid, FilterOperator.likeend
                            retVal = True
                            AsInvalid = True
                    End Select
                ' Byte array cells are never judged by a filter.
                Case DataTypeEnum.tByteArray
                    retVal = True
                    AsInvalid = True
                ' A date with zero ticks, the default Date value, is treated as empty and marked
                ' undecidable instead of being compared.
                Case DataTypeEnum.tDate
                    Dim DateValue As Date = c.Storage.Dates(RowIndex)
                    Dim DateStr As String = ""
                    If DateValue.Ticks <> 0 Then
                        If UseValueFormat Then
                            DateStr = Format(c.Storage.Dates(RowIndex), c.ValueFormat)
                        Else
                            DateStr = DateValue.ToString
                        End If
                    End If
                    Dim CompareValue As String = Value
                    If DateStr = "" Then
                        AsInvalid = True
                    Else
                        retVal = Compare(DateStr, CompareValue, [Operator], AsInvalid, True)
                    End If
                ' Numeric cells are formatted to text, using the column's ValueFormat only when
                ' UseValueFormat is set, and then compared as strings by Compare. A Nothing filter
                ' value is treated as "".
                Case DataTypeEnum.tDouble, DataTypeEnum.tShort, DataTypeEnum.tInteger, DataTypeEnum.tLong, DataTypeEnum.tDecimal, DataTypeEnum.tByte
                    Dim ValueStr As String = ""
                    Dim CompareValue As String = If(Value, "")
                    Dim outformat As String = ""
                    If UseValueFormat Then
                        outformat = c.ValueFormat
                    End If
                    Select Case c.DataType
                        Case DataTypeEnum.tLong
                            ValueStr = Format(c.Storage.Longs(RowIndex), outformat)
                        Case DataTypeEnum.tInteger
                            ValueStr = Format(c.Storage.Integers(RowIndex), outformat)
                        Case DataTypeEnum.tShort
                            ValueStr = Format(c.Storage.Shorts(RowIndex), outformat)
                        Case DataTypeEnum.tDouble
                            ValueStr = Format(c.Storage.Doubles(RowIndex), outformat)
                        Case DataTypeEnum.tDecimal
                            ValueStr = Format(c.Storage.Decimals(RowIndex), outformat)
                        Case DataTypeEnum.tByte
                            ValueStr = Format(c.Storage.Bytes(RowIndex), outformat)
                    End Select
                    ' An empty formatted value is marked undecidable instead of being compared.
                    If ValueStr = "" Then
                        AsInvalid = True
                    Else
                        retVal = Compare(ValueStr, CompareValue, [Operator], AsInvalid, True)
                    End If

                ' An empty string cell is compared normally, but an empty unique-ID cell is marked
                ' undecidable.
                Case DataTypeEnum.tUniqueID, DataTypeEnum.tString
                    Dim ValueStr As String = ""
                    Dim CompareValue As String = If(Value, "")

                    If UseValueFormat Then
                        ValueStr = Format(c.Storage.Strings(RowIndex), c.ValueFormat)
                    Else
                        ValueStr = If(c.Storage.Strings(RowIndex), "")
                    End If
                    If ValueStr = "" AndAlso c.DataType = DataTypeEnum.tUniqueID Then
                        AsInvalid = True
                    Else
                        retVal = Compare(ValueStr, CompareValue, [Operator], AsInvalid, True)
                    End If
            End Select

            ' Undecidable cells return the InvalidAsFalse choice without Complement; only decided
            ' results are negated. Example: with Complement True, operator likemid, filter "abc"
            ' and cell "xabcx", Compare gives True, so the function returns False.
            If AsInvalid Then
                If InvalidAsFalse Then
                    Return False
                Else
                    Return True
                End If
            Else
                If Complement Then retVal = Not retVal
                If retVal Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' filters and sorts data
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DoSorting()
            Dim IsFound As Boolean

            ' An empty table returns before filtering, leaving SortOrder and RowCount unchanged.
            If BaseRowCount = 0 Then Return
            ' filter
            DoFiltering()

            ' sort
            If SortFields.Length = 0 OrElse RowCount = 0 Then Return

            ' Reached only with sort keys and at least one visible row. This is an iterative
            ' quicksort over SortOrder(0) to SortOrder(RowCount - 1): the stack holds up to 51
            ' pending ranges. The right part of each partition is pushed, and the left part is
            ' handled in the inner loop.
            Dim [Stack](0 To 50) As EqualStructure
            Dim SP As Integer
            Dim L As Integer
            Dim r As Integer
            Dim i As Integer
            Dim J As Integer
            Dim p As Integer
            Dim x As Integer

            SP = 0
            [Stack](0).l = 0
            [Stack](0).r = RowCount - 1

            Do
                L = [Stack](SP).l
                r = [Stack](SP).r
                SP -= 1
                Do
                    i = L
                    J = r
                    ' (L + r) / 2 is a floating division converted to Integer with
                    ' round-half-to-even, so L 0 and r 3 pick position 2, while L 0 and r 1 pick
                    ' position 0. p keeps the pivot's base row index, so the swaps below do not
                    ' change the value being compared against.
                    p = SortOrder((L + r) / 2)

                    Do While True
                        ' SortCompare returns 1 when its first row orders after the second. So i
                        ' advances past entries that order before the pivot, and J retreats past
                        ' entries that order after it.
                        Do While SortCompare(p, SortOrder(i)) = 1
                            i = i + 1
                        Loop
                        Do While SortCompare(SortOrder(J), p) = 1
                            J = J - 1
                        Loop
                        ' Entries out of place on either side are swapped and both cursors move
                        ' on; the partition ends once the cursors cross.
                        If i <= J Then
                            x = SortOrder(i)
                            SortOrder(i) = SortOrder(J)
                            SortOrder(J) = x
                            i = i + 1
                            J = J - 1
                        End If
                        If i > J Then
                            Exit Do
                        End If
                    Loop

                    ' The right part, from i to r, is pushed for later, and the loop continues
                    ' with the left part, from L to J. A part of one entry or less is neither
                    ' pushed nor repeated.
                    If i < r Then
                        SP = SP + 1
                        [Stack](SP).l = i
                        [Stack](SP).r = r
                    End If
                    r = J
                Loop Until L >= r
            Loop Until SP < 0

            ' Finds the remembered base row in the new view and sets CurrentRowIndex through the
            ' property, so both fields are refreshed. A row that was filtered out of the view
            ' gives -1, and when no row was current nothing changes.
            If m_CurrentRowIndexReal > -1 AndAlso m_CurrentRowIndexReal < BaseRowCount Then
                For i = 0 To RowCount - 1
                    If SortOrder(i) = m_CurrentRowIndexReal Then
                        CurrentRowIndex = i
                        IsFound = True
                        Exit For
                    End If
                Next
                If Not IsFound Then
                    CurrentRowIndex = -1
                End If
            End If
        End Sub

        '''<summary>
        ''' compares string values of one column with given sortindex, with each value read as double (all other are converted to)
        ''' </summary>
        ''' <param name="Index">column index</param>
        ''' <param name="Cursor1">first row index</param>
        ''' <param name="Cursor2">second row index</param>
        ''' <returns>-1 if s.s1 lower s.s2, 1 if s.s1 greater s.s2, 0 otherwise</returns>
        ''' <remarks>this version speeds up the string sort by reading all values as double (special types will be read as ticks)</remarks>
        Private Function CompareAsNumber(ByVal Index As Integer, ByVal Cursor1 As Integer, ByVal Cursor2 As Integer) As Integer
            ' Reads both cells as Double, with dates as tick counts, and returns -1, 0 or 1.
            ' Example: string cells "12" and "9" compare as 12 against 9 and return 1, unlike text
            ' order.
            Dim d1 As Double
            Dim d2 As Double
            With Columns(Index).Storage
                Select Case Columns(Index).DataType
                    Case DataTypeEnum.tLong
                        d1 = .Longs(Cursor1)
                        d2 = .Longs(Cursor2)
                    Case DataTypeEnum.tInteger
                        d1 = .Integers(Cursor1)
                        d2 = .Integers(Cursor2)
                    Case DataTypeEnum.tShort
                        d1 = .Shorts(Cursor1)
                        d2 = .Shorts(Cursor2)
                    Case DataTypeEnum.tByte
                        d1 = .Bytes(Cursor1)
                        d2 = .Bytes(Cursor2)
                    Case DataTypeEnum.tDouble
                        d1 = .Doubles(Cursor1)
                        d2 = .Doubles(Cursor2)
                    Case DataTypeEnum.tDecimal
                        d1 = Decimal.ToDouble(.Decimals(Cursor1))
                        d2 = Decimal.ToDouble(.Decimals(Cursor2))
                    Case DataTypeEnum.tDate
                        d1 = .Dates(Cursor1).Ticks
                        d2 = .Dates(Cursor2).Ticks
                    Case DataTypeEnum.tString
                        ' Non-numeric strings count as 0, so "abc" ties with "0"; types not listed
                        ' here leave both values at 0 and compare equal.
                        If IsNumeric(.Strings(Cursor1)) Then : d1 = CDbl(.Strings(Cursor1)) : Else : d1 = 0 : End If
                        If IsNumeric(.Strings(Cursor2)) Then : d2 = CDbl(.Strings(Cursor2)) : Else : d2 = 0 : End If
                End Select
                Return If(d1 < d2, -1, If(d1 = d2, 0, 1))
            End With
        End Function

        ''' <summary>
        ''' compares values of one column with given sortindex, converts on the fly if column and value type mismatch
        ''' </summary>
        ''' <param name="Index">column index</param>
        ''' <param name="Cursor1">first row index</param>
        ''' <param name="Cursor2">second row index</param>
        ''' <returns>-1 if s.s1 lower s.s2, 1 if s.s1 greater s.s2, 0 otherwise</returns>
        ''' <remarks>this version converts each column to its original type on the fly</remarks>
        Private Function CompareAsNormal(ByVal Index As Integer, ByVal Cursor1 As Integer, ByVal Cursor2 As Integer) As Integer
            ' Returns -1, 0 or 1 using each column's own type. String and unique-ID cells use
            ' Option Compare Text, so "abc" and "ABC" compare equal. Types not listed fall out of
            ' the Select and yield 0.
            With Columns(Index).Storage
                Select Case Columns(Index).DataType
                    Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                        If .Strings(Cursor1) < .Strings(Cursor2) Then
                            Return -1
                        ElseIf .Strings(Cursor1) = .Strings(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tLong
                        If .Longs(Cursor1) < .Longs(Cursor2) Then
                            Return -1
                        ElseIf .Longs(Cursor1) = .Longs(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tInteger
                        If .Integers(Cursor1) < .Integers(Cursor2) Then
                            Return -1
                        ElseIf .Integers(Cursor1) = .Integers(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tShort
                        If .Shorts(Cursor1) < .Shorts(Cursor2) Then
                            Return -1
                        ElseIf .Shorts(Cursor1) = .Shorts(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tByte
                        If (.Bytes(Cursor1) < .Bytes(Cursor2)) Then
                            Return -1
                        ElseIf .Bytes(Cursor1) = .Bytes(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tBoolean
                        ' False orders before True.
                        If Not .Booleans(Cursor1) AndAlso .Booleans(Cursor2) Then
                            Return -1
                        ElseIf .Booleans(Cursor1) = .Booleans(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tDouble
                        If .Doubles(Cursor1) < .Doubles(Cursor2) Then
                            Return -1
                        ElseIf .Doubles(Cursor1) = .Doubles(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tDecimal
                        If .Decimals(Cursor1) < .Decimals(Cursor2) Then
                            Return -1
                        ElseIf .Decimals(Cursor1) = .Decimals(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tDate
                        If .Dates(Cursor1) < .Dates(Cursor2) Then
                            Return -1
                        ElseIf .Dates(Cursor1) = .Dates(Cursor2) Then
                            Return 0
                        Else
                            Return 1
                        End If
                    Case DataTypeEnum.tByteArray
                        ' Byte arrays are ordered only by length, so arrays of equal length
                        ' compare equal whatever their contents.
                        If CType(.ByteArrays(Cursor1), Byte()).Length < CType(.ByteArrays(Cursor2), Byte()).Length Then
                            Return -1
                        ElseIf CType(.ByteArrays(Cursor1), Byte()).Length = CType(.ByteArrays(Cursor2), Byte()).Length Then
                            Return 0
                        Else
                            Return 1
                        End If
                End Select
            End With
        End Function

        ''' <summary>
        ''' compares row values of one or more columns based on the sortkey array
        ''' </summary>
        ''' <param name="Cursor1">row index of the first item</param>
        ''' <param name="Cursor2">row index of the second item</param>
        ''' <returns>-1 if s.s1 lower s.s2, 1 if s.s1 greater s.s2, 0 otherwise</returns>
        ''' <remarks>based on the sortkey array this sub decides which compare subs to use for comparison</remarks>
        Private Function SortCompare(ByVal Cursor1 As Integer, ByVal Cursor2 As Integer) As Integer
            Dim i As Integer
            Dim s As Integer
            Dim cmp As Integer
            ' Keys are tried in order, and the first key whose comparison is not 0 decides the
            ' result.
            For i = 0 To SortFields.Length - 1
                s = SortFields(i).Index
                ' On asynchronous columns, each of the two rows still marked 0 in IsTranslated is
                ' translated right here, on the calling thread, before its value is read.
                If Columns(s).Asynchronous Then
                    If Columns(s).Storage.IsTranslated(Cursor1) = 0 Then
                        Dim at As New Translator(Columns, s, Cursor1, Cursor1)
                        at.Start()
                    End If
                    If Columns(s).Storage.IsTranslated(Cursor2) = 0 Then
                        Dim at As New Translator(Columns, s, Cursor2, Cursor2)
                        at.Start()
                    End If
                End If

                With Columns(s).Storage
                    Select Case SortFields(i).SortByDatatype
                        Case SortAsDataTypes.asNormal
                            ' Translated or extracted columns hold their values in Strings. When
                            ' both values are numeric they compare as numbers; otherwise
                            ' CompareAsNormal compares them by the column's DataType.
                            If Columns(s).RelationType = RelationTypeEnum.Translate OrElse Columns(s).IsExtractedStream Then
                                Dim dd1, dd2 As Double
                                If IsNumeric(.Strings(Cursor1)) AndAlso IsNumeric(.Strings(Cursor2)) Then
                                    dd1 = CDbl(.Strings(Cursor1))
                                    dd2 = CDbl(.Strings(Cursor2))
                                    If dd1 < dd2 Then
                                        cmp = -1
                                    ElseIf dd1 = dd2 Then
                                        cmp = 0
                                    Else
                                        cmp = 1
                                    End If
                                Else
                                    cmp = CompareAsNormal(s, Cursor1, Cursor2)
                                End If
                            Else
                                cmp = CompareAsNormal(s, Cursor1, Cursor2)
                            End If
                        ' Typed values are converted to text with the current culture and compared
                        ' as text under Option Compare Text. Example: integers 10 and 9 become
                        ' "10" and "9", so 10 orders first. Dates with zero ticks become "" and
                        ' order before any other date.
                        Case SortAsDataTypes.asString
                            Dim s1 As String = ""
                            Dim s2 As String = ""
                            Select Case Columns(s).DataType
                                Case DataTypeEnum.tLong
                                    s1 = .Longs(Cursor1)
                                    s2 = .Longs(Cursor2)
                                Case DataTypeEnum.tInteger
                                    s1 = .Integers(Cursor1)
                                    s2 = .Integers(Cursor2)
                                Case DataTypeEnum.tShort
                                    s1 = .Shorts(Cursor1)
                                    s2 = .Shorts(Cursor2)
                                Case DataTypeEnum.tByte
                                    s1 = .Bytes(Cursor1)
                                    s2 = .Bytes(Cursor2)
                                Case DataTypeEnum.tDouble
                                    s1 = .Doubles(Cursor1)
                                    s2 = .Doubles(Cursor2)
                                Case DataTypeEnum.tDecimal
                                    s1 = .Decimals(Cursor1)
                                    s2 = .Decimals(Cursor2)
                                Case DataTypeEnum.tDate
                                    If .Dates(Cursor1).Ticks = 0 Then
                                        s1 = ""
                                    Else
                                        s1 = .Dates(Cursor1)
                                    End If
                                    If .Dates(Cursor2).Ticks = 0 Then
                                        s2 = ""
                                    Else
                                        s2 = .Dates(Cursor2)
                                    End If
                                Case DataTypeEnum.tString
                                    s1 = .Strings(Cursor1)
                                    s2 = .Strings(Cursor2)
                            End Select
                            If s1 < s2 Then
                                cmp = -1
                            ElseIf s1 = s2 Then
                                cmp = 0
                            Else
                                cmp = 1
                            End If
                        Case SortAsDataTypes.asNumber
                            cmp = CompareAsNumber(s, Cursor1, Cursor2)
                        ' Numeric values are read as tick counts for New Date. Strings are parsed
                        ' by CDate with the current culture, and empty strings skip that parsing.
                        Case SortAsDataTypes.asDate
                            Dim d1, d2 As Date
                            Select Case Columns(s).DataType
                                Case DataTypeEnum.tDecimal
                                    d1 = New Date((.Decimals(Cursor1)))
                                    d2 = New Date((.Decimals(Cursor2)))
                                Case DataTypeEnum.tDouble
                                    d1 = New Date(.Doubles(Cursor1))
                                    d2 = New Date(.Doubles(Cursor2))
                                Case DataTypeEnum.tLong
                                    d1 = New Date(.Longs(Cursor1))
                                    d2 = New Date(.Longs(Cursor2))
                                Case DataTypeEnum.tInteger
                                    d1 = New Date(.Integers(Cursor1))
                                    d2 = New Date(.Integers(Cursor2))
                                Case DataTypeEnum.tShort
                                    d1 = New Date(.Shorts(Cursor1))
                                    d2 = New Date(.Shorts(Cursor2))
                                Case DataTypeEnum.tByte
                                    d1 = New Date(.Bytes(Cursor1))
                                    d2 = New Date(.Bytes(Cursor2))
                                Case DataTypeEnum.tDate
                                    d1 = .Dates(Cursor1)
                                    d2 = .Dates(Cursor2)
                                Case DataTypeEnum.tString
                                    Dim s1 As String = .Strings(Cursor1)
                                    Dim s2 As String = .Strings(Cursor2)
                                    If s1 <> "" Then d1 = CDate(.Strings(Cursor1))
                                    If s2 <> "" Then d2 = CDate(.Strings(Cursor2))
                            End Select
                            cmp = Date.Compare(d1, d2)
                    End Select

                End With
                ' Desc flips the sign. Example: when rows tie on the first key and the second key
                ' is descending with values 3 and 5, -1 becomes 1, so the row with 5 orders first.
                If SortFields(i).Desc Then cmp *= -1
                ' A nonzero Integer converts to True, so the loop stops at the first key that
                ' differs; when every key ties, the result is 0.
                If cmp Then Exit For
            Next
            Return cmp
        End Function
        ''' <summary>
        ''' writes this table in binary form including basedata, column information and sort order
        ''' </summary>
        ''' <param name="bw">binarywriter to write table to</param>
        ''' <remarks>numbers and dates are readable native, strings prefixed with 4 byte lengths, bytearrays additionally have 4 bytes length (so s.s preceding length)</remarks>
        Public Sub WriteToBinaryWriter(ByVal bw As BinaryWriter)
            ' store base data (with columns)
            bw.Write(BaseRowCount)
            ' The layout is an Int32 row count, an Int32 column count, each column's name and one
            ' type byte, then all values column by column, a flag byte 1 and the sort order.
            ' CreateFromBinaryReader reads exactly this order, so the two methods must change
            ' together.
            bw.Write(ColumnCount)

            For cn As Integer = 0 To ColumnCount - 1
                ' BinaryWriter.Write(String) writes a 7-bit encoded length prefix before the
                ' encoded characters, which BinaryReader.ReadString expects.
                bw.Write(Columns(cn).Name)
                bw.Write(CType(Columns(cn).DataType, Byte))
            Next

            For cn As Integer = 0 To ColumnCount - 1
                ' Values are written column-major: every row of column 0, then every row of column
                ' 1, and so on. Example: 2 Integer columns and 3 rows write six Int32 values.
                For rn As Integer = 0 To BaseRowCount - 1
                    Select Case Columns(cn).DataType
                        Case DataTypeEnum.tLong
                            bw.Write(Columns(cn).Storage.Longs(rn))
                        Case DataTypeEnum.tInteger
                            bw.Write(Columns(cn).Storage.Integers(rn))
                        Case DataTypeEnum.tShort
                            bw.Write(Columns(cn).Storage.Shorts(rn))
                        Case DataTypeEnum.tByte
                            bw.Write(Columns(cn).Storage.Bytes(rn))
                        Case DataTypeEnum.tBoolean
                            bw.Write(Columns(cn).Storage.Booleans(rn))
                        Case DataTypeEnum.tDecimal
                            ' A Decimal is stored as the four Int32 parts from Decimal.GetBits,
                            ' which New Decimal(Int32()) rebuilds on load.
                            Dim ar(3) As Int32
                            ar = Decimal.GetBits(Columns(cn).Storage.Decimals(rn))
                            bw.Write(ar(0))
                            bw.Write(ar(1))
                            bw.Write(ar(2))
                            bw.Write(ar(3))
                        Case DataTypeEnum.tDouble
                            bw.Write(Columns(cn).Storage.Doubles(rn))
                        Case DataTypeEnum.tDate
                            ' Dates are stored as Int64 ticks.
                            If IsDate(Columns(cn).Storage.Dates(rn)) Then
                                bw.Write(Columns(cn).Storage.Dates(rn).Ticks)
                            Else
                                bw.Write(CType(0, Long))
                            End If
                        Case DataTypeEnum.tUniqueID, DataTypeEnum.tString
                            ' A Nothing string is written as "", so it reloads as an empty string.
                            If Columns(cn).Storage.Strings(rn) Is Nothing Then
                                bw.Write("")
                            Else
                                bw.Write(Columns(cn).Storage.Strings(rn))
                            End If
                        Case DataTypeEnum.tByteArray
                            ' A byte array is written as an Int32 length followed by its bytes.
                            ' Nothing, an empty array, or an exception while reading the cell all
                            ' write length 0, which loads back without data.
                            Try
                                Dim ba As Byte() = Columns(cn).Storage.ByteArrays(rn)
                                If ba Is Nothing OrElse ba.Length = 0 Then
                                    bw.Write(0)
                                Else
                                    bw.Write(ba.Length)
                                    bw.Write(ba)
                                End If
                            Catch
                                bw.Write(0)
                            End Try
                        Case Else
                            bw.Write(Columns(cn).Storage.Strings(rn))
                    End Select

                Next
            Next

            ' Flag byte telling the reader that sort order entries follow.
            bw.Write(CType(1, Byte))

            ' store sort order
            For rn As Integer = 0 To BaseRowCount - 1
                ' All BaseRowCount entries are written. RowCount is not stored, and the reader
                ' sets RowCount to BaseRowCount.
                bw.Write(SortOrder(rn))
            Next
        End Sub

        ''' <summary>
        ''' reads table data from binary form
        ''' </summary>
        ''' <param name="br">reader to read table data from</param>
        ''' <remarks></remarks>
        Public Sub CreateFromBinaryReader(ByRef br As BinaryReader)
            Dim nm As Integer

            ' Counts are validated before any allocation, so negative values fail with
            ' InvalidDataException.
            BaseRowCount = br.ReadInt32
            If BaseRowCount < 0 Then
                Throw New InvalidDataException("invalid row count: " & BaseRowCount)
            End If
            RowCount = BaseRowCount
            ' Capacity is the row count plus 10 and is used for every storage array, for
            ' m_RowInfos and for SortOrder.
            RowCapacity = BaseRowCount + 10
            ColumnCount = br.ReadInt32
            If ColumnCount < 0 Then
                Throw New InvalidDataException("invalid column count: " & ColumnCount)
            End If
            ' Example: 100 rows and 3 columns need at least 406 remaining bytes. CLng keeps the
            ' products from overflowing Int32, and non-seekable streams skip this check.
            If br.BaseStream.CanSeek Then
                ' every column needs at least a name prefix and a type byte, every row at least its sort order entry
                Dim remaining As Long = br.BaseStream.Length - br.BaseStream.Position
                If CLng(BaseRowCount) * 4 + CLng(ColumnCount) * 2 > remaining Then
                    Throw New InvalidDataException("table size exceeds stream length")
                End If
            End If
            ' An upper bound of ColumnCount + 10 gives ColumnCount + 11 elements, of which only
            ' the first ColumnCount are filled.
            ReDim Columns(ColumnCount + 10)

            For cn As Integer = 0 To ColumnCount - 1
                With Columns(cn)
                    ' column name
                    .Name = br.ReadString
                    .DataType = CType(br.ReadByte, DataTypeEnum)

                    ' Columns whose name ends in "_id" or "_boid", ignoring case, or whose type is
                    ' tUniqueID, are flagged as ID columns.
                    If .Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse .Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) OrElse .DataType = DataTypeEnum.tUniqueID Then
                        .IDColumn = True
                    End If

                    ' Called for each column before the data loop below writes into its Storage by
                    ' row index.
                    .SetCapacity(RowCapacity)
                End With
            Next

            ReDim m_RowInfos(0 To RowCapacity - 1)

            ' Reads values column-major, in the same order WriteToBinaryWriter wrote them.
            For cn As Integer = 0 To ColumnCount - 1
                With Columns(cn)
                    ' columns do have base data now,
                    ' read it according to the datatype specified
                    Select Case .DataType
                        Case DataTypeEnum.tLong
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Longs(nm) = br.ReadInt64
                            Next
                        Case DataTypeEnum.tInteger
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Integers(nm) = br.ReadInt32
                            Next
                        Case DataTypeEnum.tShort
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Shorts(nm) = br.ReadInt16
                            Next
                        Case DataTypeEnum.tByte
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Bytes(nm) = br.ReadByte
                            Next
                        Case DataTypeEnum.tBoolean
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Booleans(nm) = br.ReadBoolean
                            Next
                        Case DataTypeEnum.tDecimal
                            Dim ar(0 To 3) As Int32
                            For nm = 0 To BaseRowCount - 1
                                ar(0) = br.ReadInt32
                                ar(1) = br.ReadInt32
                                ar(2) = br.ReadInt32
                                ar(3) = br.ReadInt32
                                .Storage.Decimals(nm) = New Decimal(ar)
                            Next
                        Case DataTypeEnum.tDouble
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Doubles(nm) = br.ReadDouble
                            Next
                        Case DataTypeEnum.tDate
                            Dim ticks As Long
                            For nm = 0 To BaseRowCount - 1
                                ticks = br.ReadInt64
                                ' Negative ticks cannot form a Date and become the default Date
                                ' instead; zero ticks give the same default.
                                If ticks < 0 Then
                                    .Storage.Dates(nm) = Nothing
                                Else
                                    .Storage.Dates(nm) = New Date(ticks)
                                End If
                            Next
                        Case DataTypeEnum.tUniqueID, DataTypeEnum.tString
                            For nm = 0 To BaseRowCount - 1
                                .Storage.Strings(nm) = br.ReadString
                            Next
                        Case DataTypeEnum.tByteArray
                            ' Lengths of 0 or less leave the cell unset. On seekable streams, a
                            ' length larger than the bytes left throws before ReadBytes is called.
                            Dim l As Integer
                            For nm = 0 To BaseRowCount - 1
                                l = br.ReadInt32
                                If l > 0 Then
                                    If br.BaseStream.CanSeek AndAlso l > br.BaseStream.Length - br.BaseStream.Position Then
                                        Throw New InvalidDataException("invalid byte array length: " & l)
                                    End If
                                    .Storage.ByteArrays(nm) = br.ReadBytes(l)
                                End If
                            Next
                    End Select
                End With
            Next cn
            ' read sort order
            ReDim SortOrder(0 To RowCapacity - 1)
            ' A nonzero flag byte means stored sort order entries follow, and each must be a valid
            ' base index. Without it, the order is the identity over the whole capacity.
            If br.ReadByte <> 0 Then
                For rn As Integer = 0 To BaseRowCount - 1
                    SortOrder(rn) = br.ReadInt32
                    If SortOrder(rn) < 0 OrElse SortOrder(rn) >= BaseRowCount Then
                        Throw New InvalidDataException("invalid sort order index: " & SortOrder(rn))
                    End If
                Next
            Else
                For rn As Integer = 0 To RowCapacity - 1
                    SortOrder(rn) = rn
                Next
            End If
            ' Set through the property: with at least one row it selects view position 0 and its
            ' base row, and with no rows it becomes -1.
            CurrentRowIndex = 0
        End Sub

        ''' <summary>
        ''' saves table to binary file (only base data and sort order saved)
        ''' </summary>
        ''' <param name="FileName">binary filename to save as</param>
        ''' <remarks></remarks>
        Public Sub Save(ByVal FileName As String)
            ' FileMode.Create creates the file or truncates an existing one.
            Dim fs As New FileStream(FileName, FileMode.Create)
            Dim bw As New BinaryWriter(fs)

            WriteToBinaryWriter(bw)

            ' Closing the writer flushes buffered data to the stream.
            bw.Close()
            fs.Close()
        End Sub
    End Structure

End Namespace
