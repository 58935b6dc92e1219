' Keeps a table in memory by column. Each column holds typed storage arrays indexed by storage
' row, and a SortOrder array maps each visible position to a storage row. DoSorting first rebuilds
' SortOrder through DoFiltering, FilterRow and FilterColumn, then runs an iterative quicksort
' driven by SortCompare and the CompareAs helpers, and afterwards finds the current row again by
' its storage row. WriteToBinaryWriter and CreateFromBinaryReader share one layout: counts, column
' names and types, column-major values, a flag byte and the sort order. Loading can also shift
' dates to client time and turn byte-array columns into strings. Because of Option Compare Text,
' the string operators =, <, > and the others in this file compare as case-insensitive text.
Option Compare Text

Imports OblaTec.BW2Global

Namespace Tools
''' <summary>
''' Rows are never moved in storage by filtering or sorting; only SortOrder is rewritten. Storage
''' arrays are therefore indexed by storage row, while CurrentRowIndex and positions below RowCount
''' are visible positions that must go through SortOrder.
''' </summary>
Friend Class TableStructure
    ''' <summary>
    ''' Number of rows actually stored. RowCapacity, the column storage arrays and m_RowInfos can
    ''' all be larger.
    ''' </summary>
    Public BaseRowCount As Integer
    ''' <summary>
    ''' Number of leading SortOrder entries that passed the filters. DoFiltering keeps it at or
    ''' below BaseRowCount.
    ''' </summary>
    Public RowCount As Integer
    ''' <summary>
    ''' Visible position of the current row, or -1 when there is none.
    ''' </summary>
    Private m_CurrentRowIndex As Integer
    ''' <summary>
    ''' Storage row behind m_CurrentRowIndex. DoSorting uses it to find the same row again after
    ''' SortOrder has been reordered.
    ''' </summary>
    Private m_CurrentRowIndexReal As Integer
    ''' <summary>
    ''' Allocated slots per column. CreateFromBinaryReader sets it to BaseRowCount + 10, so a few
    ''' rows can be added before storage has to grow.
    ''' </summary>
    Public RowCapacity As Integer
    Public Columns() As ColumnStructure
    Public ColumnCount As Integer
    ''' <summary>
    ''' SortOrder(p) is the storage row shown at visible position p. After filtering, only entries
    ''' below RowCount hold meaningful rows.
    ''' </summary>
    Public SortOrder() As Integer
    ''' <summary>
    ''' Keys are applied in array order by SortCompare; the first key that gives a nonzero result
    ''' decides.
    ''' </summary>
    Public SortFields() As SortkeyStructure
    ''' <summary>
    ''' FilterRow requires every entry to match before a row is kept. An entry whose Index is -1
    ''' searches across columns.
    ''' </summary>
    Public Filters() As FilterStructure
    Public FiltersOR As Boolean
    ''' <summary>
    ''' When set, its values are used as the column indexes searched by filters whose Index is -1,
    ''' instead of every column.
    ''' </summary>
    Public FilterIndexes As Hashtable

    Public Property CurrentRowIndex() As Integer
        Get
            Return m_CurrentRowIndex
        End Get
        Set(ByVal Value As Integer)
            m_CurrentRowIndex = Value
            ' A position inside 0..RowCount-1 also records its storage row. Any other value,
            ' including RowCount itself, resets both fields to -1. Example: with RowCount 3 and
            ' SortOrder starting 4,0,2, setting 0 stores real row 4, while setting 3 stores -1 in
            ' both fields.
            If Not (m_CurrentRowIndex < 0 OrElse m_CurrentRowIndex >= RowCount) Then
                m_CurrentRowIndexReal = SortOrder(m_CurrentRowIndex)
            Else
                m_CurrentRowIndex = -1
                m_CurrentRowIndexReal = -1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marks the column as translated in the background, resets its per-row translated flags, and
    ''' starts a Translator on its own thread. The method returns without waiting for the thread.
    ''' </summary>
    Private Sub TranslateColumnAsynchronous(ByVal ColumnIndex As Integer, ByVal StartRow As Integer, ByVal EndRow As Integer)
        Me.Columns(ColumnIndex).Asynchronous = True
        ' IsTranslated holds one byte per row, where zero means not yet translated. A missing or
        ' zero-length array is allocated at full capacity, which leaves every row flagged zero.
        If Me.Columns(ColumnIndex).Storage.IsTranslated Is Nothing OrElse Me.Columns(ColumnIndex).Storage.IsTranslated.Length <= 0 Then
            ReDim Me.Columns(ColumnIndex).Storage.IsTranslated(RowCapacity - 1)
        Else
            ' Copying a freshly created zero-filled array over the range clears the flags from
            ' StartRow on, so those rows count as untranslated again.
            Array.Copy(New Byte(EndRow - StartRow) {}, 0, Me.Columns(ColumnIndex).Storage.IsTranslated, StartRow, EndRow - StartRow)
        End If
        ' This Translator gets Nothing for the table, unlike the synchronous path and the per-row
        ' translators that SortCompare creates.
        Dim tran As New Translator(Nothing, Me.Columns, ColumnIndex, StartRow, EndRow, m_LanguageNumber)
        ' While this thread runs, SortCompare and SortCompareMultiKey may translate single rows
        ' themselves when they meet a zero flag.
        Dim t As New Threading.Thread(AddressOf tran.Start)
        t.Name = "Table Translator Thread"
        t.Start()
    End Sub

    ''' <summary>
    ''' Per-row data kept parallel to the storage rows. RemoveRow shifts it together with the column
    ''' values.
    ''' </summary>
    Friend m_RowInfos() As RowInfo
    ''' <summary>
    ''' Passed to every Translator this class creates.
    ''' </summary>
    Friend m_LanguageNumber As Integer
    ''' <summary>
    ''' Table handed to the per-row translators started during comparisons.
    ''' </summary>
    Friend m_Table As Table

    Public Sub New(ByVal t As Table)
        m_Table = t
    End Sub

    ''' <summary>
    ''' Translates the given row range on the calling thread and marks the column as not
    ''' asynchronous, so comparisons never start per-row translation for it.
    ''' </summary>
    Friend Sub TranslateColumn(ByVal ColumnIndex As Integer, ByVal StartRow As Integer, ByVal EndRow As Integer, ByVal Table As Table)
        Me.Columns(ColumnIndex).Asynchronous = False
        ' ReDim with upper bound -1 leaves a zero-length array. TranslateColumnAsynchronous treats
        ' that as unallocated and sizes it again.
        ReDim Me.Columns(ColumnIndex).Storage.IsTranslated(-1)
        Dim tran As New Translator(Table, Me.Columns, ColumnIndex, StartRow, EndRow, m_LanguageNumber)
        ' A format such as "FT:ParentCol" splits into "FT" and "ParentCol". The second part names
        ' a column of Table whose index is handed to the translator. A bare "FT:" splits into two
        ' parts, so an empty name is looked up.
        If Me.Columns(ColumnIndex).TranslateFormat.StartsWith("FT:") Then
            Dim cols() As String = Split(Me.Columns(ColumnIndex).TranslateFormat, ":")
            If cols.Length >= 2 Then
                tran.m_Parent2Index = Table.Columns.Column(cols(1)).Index
            End If
        End If
        ' Start runs synchronously here, so the column is translated by the time the method
        ' returns.
        tran.Start()
    End Sub

    ''' <summary>
    ''' Deletes a stored row by shifting every column, the row infos and SortOrder one slot left.
    ''' Rows hidden by a filter can be removed as well, since the check is against BaseRowCount.
    ''' </summary>
    Public Sub RemoveRow(ByVal RowIndex As Integer)
        If RowIndex < 0 OrElse RowIndex > BaseRowCount - 1 Then
            Throw New Exception("invalid RowIndex: " & RowIndex)
        End If
        Dim ColumnIndex As Integer
        Dim SortIndex As Integer
        Dim RowIsSorted As Boolean
        Dim SortIndexFound As Integer
        For ColumnIndex = 0 To ColumnCount - 1
            With Columns(ColumnIndex).Storage
                Select Case Columns(ColumnIndex).DataType
                    Case DataTypeEnum.tBoolean
                        ' Each case moves rows RowIndex+1..BaseRowCount-1 down one slot and clears
                        ' the slot that was last. Example: with BaseRowCount 5 and RowIndex 1,
                        ' three elements move from index 2 to index 1 and slot 4 is reset.
                        Array.Copy(.Booleans, RowIndex + 1, .Booleans, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Booleans(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tByte
                        Array.Copy(.Bytes, RowIndex + 1, .Bytes, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Bytes(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tDate
                        Array.Copy(.Dates, RowIndex + 1, .Dates, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Dates(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tDecimal
                        Array.Copy(.Decimals, RowIndex + 1, Columns(ColumnIndex).Storage.Decimals, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Decimals(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tDouble
                        Array.Copy(.Doubles, RowIndex + 1, .Doubles, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Doubles(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tInteger
                        Array.Copy(.Integers, RowIndex + 1, .Integers, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Integers(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tLong
                        Array.Copy(.Longs, RowIndex + 1, .Longs, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Longs(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tByteArray
                        Array.Copy(.ByteArrays, RowIndex + 1, .ByteArrays, RowIndex, BaseRowCount - 1 - RowIndex)
                        .ByteArrays(BaseRowCount - 1) = Nothing
                    Case DataTypeEnum.tShort
                        Array.Copy(.Shorts, RowIndex + 1, .Shorts, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Shorts(BaseRowCount - 1) = Nothing
                    ' String and unique-ID columns clear the freed slot with "" rather than
                    ' Nothing.
                    Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                        Array.Copy(.Strings, RowIndex + 1, .Strings, RowIndex, BaseRowCount - 1 - RowIndex)
                        .Strings(BaseRowCount - 1) = ""
                End Select
            End With
        Next
        ' Row infos shift the same way, but their freed last slot keeps its old entry.
        Array.Copy(m_RowInfos, RowIndex + 1, m_RowInfos, RowIndex, BaseRowCount - 1 - RowIndex)
        RowIsSorted = False
        SortIndexFound = -1
        ' Finds where this storage row sits in SortOrder. RowIsSorted is set only when that
        ' position is below RowCount, meaning the row was visible.
        For SortIndex = 0 To BaseRowCount - 1
            If SortOrder(SortIndex) = RowIndex Then
                SortIndexFound = SortIndex
                If SortIndex < RowCount Then
                    RowIsSorted = True
                End If
                Exit For
            End If
        Next
        If SortIndexFound <> -1 Then
            ' Removes the entry by closing the gap, which keeps the order of all other entries.
            Array.Copy(SortOrder, SortIndexFound + 1, SortOrder, SortIndexFound, BaseRowCount - 1 - SortIndexFound)
        End If
        ' Storage rows above the removed one moved down by one, so their numbers in SortOrder must
        ' drop too. Example: SortOrder 2,0,3,1 with RowCount 3, removing row 0: the entry at
        ' position 1 is cut to give 2,3,1,1, and renumbering gives 1,2,0,0. The visible rows
        ' become 1 and 2, the old rows 2 and 3.
        For SortIndex = 0 To BaseRowCount - 1
            If SortOrder(SortIndex) > RowIndex Then
                SortOrder(SortIndex) -= 1
            End If
        Next
        BaseRowCount -= 1
        ' RowCount shrinks only when the removed row was among the visible entries.
        If RowIsSorted Then
            RowCount -= 1
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds SortOrder and RowCount from the filters in storage-row order, discarding any
    ''' earlier sort. DoSorting calls it before sorting.
    ''' </summary>
    Public Sub DoFiltering()
        Dim NewSortOrder() As Integer
        ' Without filters, SortOrder becomes the identity over exactly BaseRowCount entries,
        ' dropping any extra capacity slots that CreateFromBinaryReader allocated.
        If Filters Is Nothing OrElse Filters.Length = 0 Then
            ReDim SortOrder(BaseRowCount - 1)
            Dim SortIndex As Integer
            For SortIndex = 0 To BaseRowCount - 1
                SortOrder(SortIndex) = SortIndex
            Next
            RowCount = BaseRowCount
        Else
            ' With filters, passing rows are packed at the front in storage order, and slots from
            ' RowCount up stay 0. Example: four rows where rows 1 and 3 pass give 1,3,0,0 with
            ' RowCount 2.
            ReDim NewSortOrder(BaseRowCount - 1)
            Dim SortIndex As Integer
            Dim NewSortIndex As Integer = 0
            For SortIndex = 0 To BaseRowCount - 1
                If FilterRow(SortIndex) Then
                    NewSortOrder(NewSortIndex) = SortIndex
                    NewSortIndex += 1
                End If
            Next
            SortOrder = NewSortOrder
            RowCount = NewSortIndex
        End If
    End Sub

    ''' <summary>
    ''' A row passes only if every filter accepts it; the first failing filter returns False.
    ''' </summary>
    Private Function FilterRow(ByVal RowIndex As Integer) As Boolean
        Dim ColIndex As Integer
        Dim ColIndexToTry As Integer
        Dim ColIndexToCheck As Integer
        Dim value As Object
        For ColIndex = 0 To Filters.GetUpperBound(0)
            ColIndexToCheck = Filters(ColIndex).Index
            ' Index -1 means the filter accepts the row if any single column matches.
            ' InvalidAsFalse is True here, so a column whose type cannot be compared does not
            ' count as a hit. Complement is applied per column, so a complemented search passes as
            ' soon as one column does not match.
            If ColIndexToCheck = -1 Then
                Dim valid As Boolean = False
                If FilterIndexes Is Nothing Then
                    For ColIndexToTry = 0 To ColumnCount - 1
                        If FilterColumn(RowIndex, ColIndexToTry, Filters(ColIndex).Value, Filters(ColIndex).Operator, Filters(ColIndex).Complement, Filters(ColIndex).UseValueFormat, True) Then
                            valid = True
                            Exit For
                        End If
                    Next
                Else
                    ' Keys are only used to reach the stored values, which are the column indexes
                    ' searched.
                    For Each key In FilterIndexes.Keys
                        If FilterColumn(RowIndex, FilterIndexes.Item(key), Filters(ColIndex).Value, Filters(ColIndex).Operator, Filters(ColIndex).Complement, Filters(ColIndex).UseValueFormat, True) Then
                            valid = True
                            Exit For
                        End If
                    Next
                End If
                If Not valid Then
                    Return False
                End If
            ElseIf Filters(ColIndex).UseValueFormat AndAlso Columns(ColIndexToCheck).DataType = DataTypeEnum.tDate Then
                value = Columns(ColIndexToCheck).Storage.Dates(RowIndex)
                If Not IsDate(value) Then
                    Return False
                Else
                    If Not FilterColumn(RowIndex, ColIndexToCheck, Filters(ColIndex).Value, Filters(ColIndex).Operator, Filters(ColIndex).Complement, Filters(ColIndex).UseValueFormat) Then
                        Return False
                    End If
                End If
            Else
                If Not FilterColumn(RowIndex, ColIndexToCheck, Filters(ColIndex).Value, Filters(ColIndex).Operator, Filters(ColIndex).Complement, Filters(ColIndex).UseValueFormat) Then
                    Return False
                End If
            End If
        Next
        ' Every filter accepted the row.
        Return True
    End Function
    ''' <summary>
    ''' Compares a formatted column value with a filter value as text. Invalid is set to True when
    ''' the operator cannot be applied. An operator not listed falls out of the Select, and the
    ''' function returns False, the default for Boolean.
    ''' </summary>
    Private Function Compare(Value As String, ToCompareValue As String, [Operator] As FilterOperator, ByRef Invalid As Boolean, CanCompareLikeBeginEtc As Boolean) As Boolean
        Select Case [Operator]
            Case FilterOperator.equal
                ' Equality ignores case under the invariant culture.
                Return String.Equals(Value, ToCompareValue, StringComparison.InvariantCultureIgnoreCase)
            Case FilterOperator.bigger
                ' Both sides are lowercased and then compared with the text operators, so ordering
                ' is lexical, not numeric. For example, "9" > "10" is True because '9' follows
                ' '1'.
                Return (Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) > ToCompareValue.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            Case FilterOperator.biggerequal
                Return (Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) >= ToCompareValue.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            Case FilterOperator.smaller
                Return (Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) < ToCompareValue.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            Case FilterOperator.smallerequal
                Return (Value.ToLower(System.Globalization.CultureInfo.InvariantCulture) <= ToCompareValue.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            Case FilterOperator.likebegin, FilterOperator.likemid, FilterOperator.likeend
                ' Every call in this file passes True, so the like operators are always evaluated
                ' here.
                If CanCompareLikeBeginEtc Then
                    Select Case [Operator]
                        Case FilterOperator.likebegin
                            ' Only the column value goes through CleanText. The filter value is
                            ' used as given, with case ignored by the invariant comparison.
                            Return (TextConverter.CleanText(Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)).StartsWith(ToCompareValue, StringComparison.InvariantCultureIgnoreCase))
                        Case FilterOperator.likemid
                            Return (TextConverter.CleanText(Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)).IndexOf(ToCompareValue, StringComparison.InvariantCultureIgnoreCase) >= 0)
                        Case FilterOperator.likeend
                            Return (TextConverter.CleanText(Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)).EndsWith(ToCompareValue, StringComparison.InvariantCultureIgnoreCase))
                    End Select
                Else
                    ' Returning True with Invalid set lets FilterColumn decide the outcome from
                    ' InvalidAsFalse rather than from this result.
                    Invalid = True
                    Return True
                End If
        End Select
    End Function

    ''' <summary>
    ''' Turns one column value into a string and tests it against the filter value. Invalid marks
    ''' comparisons that do not apply. For those, Complement is ignored and the result is True, or
    ''' False when InvalidAsFalse is set, so a fixed-column filter keeps rows it cannot judge.
    ''' </summary>
    Private Function FilterColumn(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal Value As String, ByVal [Operator] As FilterOperator, ByVal Complement As Boolean, ByVal UseValueFormat As Boolean, Optional ByVal InvalidAsFalse As Boolean = False) As Boolean
        Dim Valid As Boolean = False
        Dim Invalid As Boolean = False
        With Columns(ColumnIndex)
            Select Case .DataType
                Case DataTypeEnum.tBoolean
                    Dim ColValue As String = ""
                    If UseValueFormat Then
                        ' Booleans support only equality, tested with the text = operator, so
                        ' "true" matches "True".
                        ColValue = Format(.Storage.Booleans(RowIndex), .ValueFormat)
                    Else
                        ColValue = If(.Storage.Booleans(RowIndex).ToString, "")
                    End If
                    Dim ValueTemp As String = Value
                    Select Case [Operator]
                        Case FilterOperator.equal
                            Valid = (ColValue = ValueTemp)
                        ' Ordering and like operators make no sense for booleans, so they are
                        ' marked invalid rather than false.
                        Case FilterOperator.bigger, FilterOperator.smaller, FilterOperator.smallerequal, FilterOperator.biggerequal, FilterOperator.likebegin, FilterOperator.likemid, FilterOperator.likeend
                            Valid = True
                            Invalid = True
                    End Select
                ' Byte arrays are never compared; every operator is treated as not applicable.
                Case DataTypeEnum.tByteArray
                    Valid = True
                    Invalid = True
                Case DataTypeEnum.tDate
                    Dim dateUnfiltered As DateTime = .Storage.Dates(RowIndex)
                    Dim ColValue As String = ""
                    ' False converts to 0, so this tests for a date that is not the default value.
                    ' A default date leaves ColValue empty and becomes Invalid.
                    If dateUnfiltered.Ticks <> False Then
                        If UseValueFormat Then
                            ColValue = Format(.Storage.Dates(RowIndex), .ValueFormat)
                        Else
                            ColValue = dateUnfiltered.ToString
                        End If
                    End If
                    Dim ValueTemp As String = Value
                    If ColValue = "" Then
                        Invalid = True
                    Else
                        Valid = Compare(ColValue, ValueTemp, [Operator], Invalid, True)
                    End If
                ' Numbers are formatted to strings, with ValueFormat only when requested, and then
                ' go through the text comparison in Compare. A number filter of "10" therefore
                ' ranks below a value of "9" for bigger or smaller.
                Case DataTypeEnum.tLong, DataTypeEnum.tByte, DataTypeEnum.tShort, DataTypeEnum.tInteger, DataTypeEnum.tDouble, DataTypeEnum.tDecimal
                    Dim ColValue As String = ""
                    Dim ValueTemp As String = If(Value, "")
                    Dim formatString As String = ""
                    If UseValueFormat Then
                        formatString = .ValueFormat
                    End If
                    Select Case .DataType
                        Case DataTypeEnum.tLong
                            ColValue = Format(.Storage.Longs(RowIndex), formatString)
                        Case DataTypeEnum.tInteger
                            ColValue = Format(.Storage.Integers(RowIndex), formatString)
                        Case DataTypeEnum.tShort
                            ColValue = Format(.Storage.Shorts(RowIndex), formatString)
                        Case DataTypeEnum.tDouble
                            ColValue = Format(.Storage.Doubles(RowIndex), formatString)
                        Case DataTypeEnum.tDecimal
                            ColValue = Format(.Storage.Decimals(RowIndex), formatString)
                        Case DataTypeEnum.tByte
                            ColValue = Format(.Storage.Bytes(RowIndex), formatString)
                    End Select
                    ' An empty formatted value cannot be compared and is marked invalid.
                    If ColValue = "" Then
                        Invalid = True
                    Else
                        Valid = Compare(ColValue, ValueTemp, [Operator], Invalid, True)
                    End If
                Case DataTypeEnum.tUniqueID, DataTypeEnum.tString
                    Dim ColValue As String = ""
                    If UseValueFormat Then
                        ColValue = Format(.Storage.Strings(RowIndex), .ValueFormat)
                    Else
                        ColValue = If(.Storage.Strings(RowIndex), "")
                    End If
                    Dim ValueTemp As String = If(Value, "")
                    ' An empty value in an ordinary string column is still compared, so equal with
                    ' an empty filter value matches it. Only an empty unique ID is invalid.
                    If ColValue = "" AndAlso .DataType = DataTypeEnum.tUniqueID Then
                        Invalid = True
                    Else
                        Valid = Compare(ColValue, ValueTemp, [Operator], Invalid, True)
                    End If
            End Select
        End With
        ' A valid comparison is flipped by Complement. An invalid one follows InvalidAsFalse and
        ' ignores Complement.
        If Not Invalid Then
            If Complement Then
                Valid = Not Valid
            End If
            If Valid Then
                Return True
            Else
                Return False
            End If
        ElseIf InvalidAsFalse Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reapplies the filters, then quicksorts the visible part of SortOrder with SortCompare, and
    ''' finally moves CurrentRowIndex to wherever its storage row ended up. Callers use it as the
    ''' single entry point for both filtering and sorting.
    ''' </summary>
    Public Sub DoSorting()
        ' The early exits after DoFiltering skip the current-row lookup below, so CurrentRowIndex
        ' can then point at a different row than before.
        If Me.BaseRowCount = 0 Then Exit Sub
        DoFiltering()
        If Me.SortFields.Length = 0 Then Exit Sub
        If Me.RowCount = 0 Then Exit Sub

        Dim L As Integer
        Dim R As Integer
        Dim I As Integer
        Dim J As Integer
        Dim X As Integer
        Dim T As Integer
        Dim n As Integer
        ' Stack of pending index ranges for the quicksort, replacing recursion. It starts with 51
        ' slots and grows when needed.
        Dim MysStore(50) As EqualStructure

        n = 0
        MysStore(0).l = 0
        MysStore(0).r = RowCount - 1

        ' Pops the next range. The inner loop keeps partitioning its left part, while right parts
        ' are pushed for later.
        Do
            L = MysStore(n).l
            R = MysStore(n).r
            n = n - 1

            Do
                I = L
                J = R
                ' The pivot is a storage row taken from the middle position. CInt rounds halves to
                ' even, so L 0 and R 3 give 1.5, which rounds to 2, and L 1 and R 4 give 2.5,
                ' which also rounds to 2.
                X = SortOrder(CInt((L + R) / 2))
                Do While True
                    Do While SortCompare(X, SortOrder(I)) = 1
                        I = I + 1
                    Loop
                    Do While True
                        ' J moves left past elements that order after the pivot, stopping at any
                        ' element that is not greater.
                        If SortCompare(SortOrder(J), X) <> 1 Then Exit Do

                        J = J - 1
                    Loop

                    If I <= J Then
                        T = SortOrder(I)
                        SortOrder(I) = SortOrder(J)
                        SortOrder(J) = T
                        I = I + 1
                        J = J - 1
                    End If
                    If I > J Then
                        Exit Do
                    End If

                Loop

                ' The right part is pushed when it holds more than one element, and ReDim Preserve
                ' adds room for about 50 more entries when the stack is full. Setting R to J then
                ' continues with the left part in place.
                If I < R Then
                    n = n + 1
                    If n > MysStore.GetUpperBound(0) Then
                        ReDim Preserve MysStore(n + 50)
                    End If
                    MysStore(n).l = I
                    MysStore(n).r = R
                End If
                R = J
            Loop While L < R

        Loop While n >= 0

        ' After reordering, the position of the remembered storage row is searched among the
        ' visible entries, and the setter updates both indexes.
        If Me.m_CurrentRowIndexReal > -1 AndAlso Me.m_CurrentRowIndexReal < Me.BaseRowCount Then
            Dim found As Boolean = False
            For i = 0 To Me.RowCount - 1
                If Me.SortOrder(i) = Me.m_CurrentRowIndexReal Then
                    Me.CurrentRowIndex = i
                    found = True
                    Exit For
                End If
            Next i
            ' The current row was filtered out, so there is no current position.
            If Not found Then
                Me.CurrentRowIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares two storage rows of one column as Doubles and returns -1, 0 or 1. Types not
    ''' handled, such as booleans, unique IDs and byte arrays, leave both values 0 and so compare
    ''' equal.
    ''' </summary>
    Private Function CompareAsNumber(ByVal Index As Integer, ByVal Cursor1 As Integer, ByVal Cursor2 As Integer) As Integer
        Dim V1 As Double
        Dim V2 As Double
        With Columns(Index)
            With .Storage
                Select Case Columns(Index).DataType
                    Case DataTypeEnum.tLong
                        V1 = .Longs(Cursor1)
                        V2 = .Longs(Cursor2)
                    Case DataTypeEnum.tInteger
                        V1 = .Integers(Cursor1)
                        V2 = .Integers(Cursor2)
                    Case DataTypeEnum.tShort
                        V1 = .Shorts(Cursor1)
                        V2 = .Shorts(Cursor2)
                    Case DataTypeEnum.tByte
                        V1 = CInt(.Bytes(Cursor1))
                        V2 = CInt(.Bytes(Cursor2))
                    Case DataTypeEnum.tDouble
                        V1 = .Doubles(Cursor1)
                        V2 = .Doubles(Cursor2)
                    Case DataTypeEnum.tDecimal
                        V1 = CDbl(.Decimals(Cursor1))
                        V2 = CDbl(.Decimals(Cursor2))
                    Case DataTypeEnum.tDate
                        ' Dates compare by their tick counts.
                        V1 = .Dates(Cursor1).Ticks
                        V2 = .Dates(Cursor2).Ticks
                    Case DataTypeEnum.tString
                        Dim TextValue1 As String = .Strings(Cursor1)
                        Dim TextValue2 As String = .Strings(Cursor2)
                        ' The end delimiter characters are built once, on first use, and then
                        ' reused.
                        If Me.SortAsNumberDelimiterEndChars Is Nothing Then
                            Me.SortAsNumberDelimiterEndChars = Me.SortAsNumberDelimiterEnd.ToCharArray
                        End If
                        ' An empty string counts as 0. A fully numeric string is converted
                        ' directly using the current culture.
                        If TextValue1 = "" Then
                            V1 = 0
                        ElseIf IsNumeric(TextValue1) Then
                            V1 = CDbl(TextValue1)
                        ElseIf (Char.IsDigit(TextValue1, 0) OrElse (TextValue1.Length > 1 AndAlso Char.IsDigit(TextValue1, 1))) Then
                            Dim iStartChar As Integer = 0
                            Do While Me.SortAsNumberDelimiterStart.IndexOf(TextValue1.Chars(iStartChar)) >= 0
                                iStartChar += 1
                            Loop
                            V1 = 0
                            Dim iEndChar As Integer = TextValue1.IndexOfAny(Me.SortAsNumberDelimiterEndChars, iStartChar)
                            ' The number must be followed by an end delimiter at an index above 0.
                            ' Otherwise the value stays 0, so "12abc" sorts as 0 while "12 pcs"
                            ' sorts as 12.
                            If iEndChar > 0 Then
                                TextValue1 = TextValue1.Substring(iStartChar, iEndChar - iStartChar)
                                If IsNumeric(TextValue1) Then
                                    ' Converted through Decimal before Double, using the current
                                    ' culture.
                                    V1 = CDbl(CDec(TextValue1))
                                End If
                            End If
                        End If
                        ' Same extraction as for the first value, applied to the second row.
                        If TextValue2 = "" Then
                            V2 = 0
                        ElseIf IsNumeric(TextValue2) Then
                            V2 = CDbl(TextValue2)
                        ElseIf (Char.IsDigit(TextValue2, 0) OrElse (TextValue2.Length > 1 AndAlso Char.IsDigit(TextValue2, 1))) Then
                            Dim iStartChar As Integer = 0
                            Do While Me.SortAsNumberDelimiterStart.IndexOf(TextValue2.Chars(iStartChar)) >= 0
                                iStartChar += 1
                            Loop
                            V2 = 0
                            Dim iEndChar As Integer = TextValue2.IndexOfAny(Me.SortAsNumberDelimiterEndChars, iStartChar)
                            If iEndChar > 0 Then
                                TextValue2 = TextValue2.Substring(iStartChar, iEndChar - iStartChar)
                                If IsNumeric(TextValue2) Then
                                    V2 = CDbl(CDec(TextValue2))
                                End If
                            End If
                        End If
                End Select
                If V1 < V2 Then
                    Return -1
                ElseIf V1 = V2 Then
                    Return 0
                Else
                    Return 1
                End If
            End With
        End With
    End Function
    ''' <summary>
    ''' Compares two storage rows by the native value of the column type and returns -1, 0 or 1.
    ''' Strings use the text comparison set by Option Compare Text, and any other type falls through
    ''' to the default 0.
    ''' </summary>
    Private Function CompareAsNormal(ByVal Index As Integer, ByVal Cursor1 As Integer, ByVal Cursor2 As Integer) As Integer
        With Me.Columns(Index)
            With .Storage
                Select Case Me.Columns(Index).DataType
                    Case DataTypeEnum.tUniqueID, DataTypeEnum.tString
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
                        If .Bytes(Cursor1) < .Bytes(Cursor2) Then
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
                        ' Byte arrays order by length only, so arrays of equal length compare
                        ' equal whatever their content.
                        If CType(.ByteArrays(Cursor1), Byte()).Length < CType(.ByteArrays(Cursor2), Byte()).Length Then
                            Return -1
                        ElseIf CType(.ByteArrays(Cursor1), Byte()).Length = CType(.ByteArrays(Cursor2), Byte()).Length Then
                            Return 0
                        Else
                            Return 1
                        End If
                End Select
            End With
        End With
    End Function
    ''' <summary>
    ''' Cursor1 and Cursor2 are storage rows, not visible positions. Keys are tried in order, each
    ''' possibly reversed by Desc, and the first nonzero result is returned; the result is 0 when
    ''' all keys tie or there are none.
    ''' </summary>
    Private Function SortCompare(ByVal Cursor1 As Integer, ByVal Cursor2 As Integer) As Integer
        Dim Result As Integer
        Dim KeyIndex As Integer
        Dim ColumnIndex As Integer
        For KeyIndex = 0 To SortFields.Length - 1
            ColumnIndex = Me.SortFields(KeyIndex).Index
            With Me.Columns(ColumnIndex)
                With .Storage
                    ' For a column being translated in the background, a zero flag makes a
                    ' single-row Translator run on this thread before the values are read. This
                    ' way the comparison never uses an untranslated value.
                    If Me.Columns(ColumnIndex).Asynchronous Then
                        If .IsTranslated(Cursor1) = 0 Then
                            Dim t As New Translator(m_Table, Me.Columns, ColumnIndex, Cursor1, Cursor1, m_LanguageNumber)
                            t.Start()
                        End If
                        If .IsTranslated(Cursor2) = 0 Then
                            Dim t As New Translator(m_Table, Me.Columns, ColumnIndex, Cursor2, Cursor2, m_LanguageNumber)
                            t.Start()
                        End If
                    End If
                    Select Case Me.SortFields(KeyIndex).SortByDatatype
                        Case SortAsDataTypes.asNormal
                            ' Translated or extracted string columns compare numerically when both
                            ' values parse as Double. Example: "9" against "10" gives -1 here,
                            ' whereas the text comparison would give 1.
                            If (Me.Columns(ColumnIndex).RelationType = RelationTypeEnum.Translate OrElse Me.Columns(ColumnIndex).IsExtractedStream) AndAlso Me.Columns(ColumnIndex).DataType = DataTypeEnum.tString Then
                                Dim num1 As Double
                                Dim num2 As Double
                                If Double.TryParse(.Strings(Cursor1), num1) AndAlso Double.TryParse(.Strings(Cursor2), num2) Then
                                    If num1 < num2 Then
                                        Result = -1
                                    ElseIf num1 = num2 Then
                                        Result = 0
                                    Else
                                        Result = 1
                                    End If
                                Else
                                    Result = CompareAsNormal(ColumnIndex, Cursor1, Cursor2)
                                End If
                            Else
                                Result = CompareAsNormal(ColumnIndex, Cursor1, Cursor2)
                            End If
                        ' Values are converted to strings with the current culture and then
                        ' compared as text, so numbers order lexically.
                        Case SortAsDataTypes.asString
                            Dim V1 As String
                            Dim V2 As String
                            Select Case Me.Columns(ColumnIndex).DataType
                                Case DataTypeEnum.tLong
                                    V1 = .Longs(Cursor1)
                                    V2 = .Longs(Cursor2)
                                Case DataTypeEnum.tInteger
                                    V1 = .Integers(Cursor1)
                                    V2 = .Integers(Cursor2)
                                Case DataTypeEnum.tShort
                                    V1 = .Shorts(Cursor1)
                                    V2 = .Shorts(Cursor2)
                                Case DataTypeEnum.tByte
                                    V1 = .Bytes(Cursor1)
                                    V2 = .Bytes(Cursor2)
                                Case DataTypeEnum.tDouble
                                    V1 = .Doubles(Cursor1)
                                    V2 = .Doubles(Cursor2)
                                Case DataTypeEnum.tDecimal
                                    V1 = .Decimals(Cursor1)
                                    V2 = .Decimals(Cursor2)
                                Case DataTypeEnum.tDate
                                    ' A date with zero ticks becomes "", which orders before any
                                    ' non-empty text.
                                    If .Dates(Cursor1).Ticks = False Then
                                        V1 = ""
                                    Else
                                        V1 = .Dates(Cursor1)
                                    End If
                                    If .Dates(Cursor2).Ticks = False Then
                                        V2 = ""
                                    Else
                                        V2 = .Dates(Cursor2)
                                    End If
                                Case DataTypeEnum.tString
                                    V1 = .Strings(Cursor1)
                                    V2 = .Strings(Cursor2)
                            End Select
                            If V1 < V2 Then
                                Result = -1
                            ElseIf V1 = V2 Then
                                Result = 0
                            Else
                                Result = 1
                            End If
                        Case SortAsDataTypes.asNumber
                            Result = CompareAsNumber(ColumnIndex, Cursor1, Cursor2)
                        ' Numbers are read as tick counts. An empty string leaves the default
                        ' DateTime, so such rows order first ascending. A string that is not a
                        ' date makes CDate throw.
                        Case SortAsDataTypes.asDate
                            Dim V1 As DateTime
                            Dim V2 As DateTime
                            Select Case Me.Columns(ColumnIndex).DataType
                                Case DataTypeEnum.tLong
                                    V1 = New DateTime(CType(.Longs(Cursor1), Long))
                                    V2 = New DateTime(CType(.Longs(Cursor2), Long))
                                Case DataTypeEnum.tInteger
                                    V1 = New DateTime(CType(.Integers(Cursor1), Integer))
                                    V2 = New DateTime(CType(.Integers(Cursor2), Integer))
                                Case DataTypeEnum.tShort
                                    V1 = New DateTime(CType(.Shorts(Cursor1), Int16))
                                    V2 = New DateTime(CType(.Shorts(Cursor2), Int16))
                                Case DataTypeEnum.tByte
                                    V1 = New DateTime(CType(.Bytes(Cursor1), Byte))
                                    V2 = New DateTime(CType(.Bytes(Cursor2), Byte))
                                Case DataTypeEnum.tDouble
                                    V1 = New DateTime(CType(.Doubles(Cursor1), Long))
                                    V2 = New DateTime(CType(.Doubles(Cursor2), Long))
                                Case DataTypeEnum.tDecimal
                                    V1 = New DateTime(CType(.Decimals(Cursor1), Long))
                                    V2 = New DateTime(CType(.Decimals(Cursor2), Long))
                                Case DataTypeEnum.tDate
                                    V1 = .Dates(Cursor1)
                                    V2 = .Dates(Cursor2)
                                Case DataTypeEnum.tString
                                    Dim TextValue1 As String = .Strings(Cursor1)
                                    Dim TextValue2 As String = .Strings(Cursor2)
                                    If TextValue1 <> "" Then
                                        V1 = CDate(.Strings(Cursor1))
                                    End If
                                    If TextValue2 <> "" Then
                                        V2 = CDate(.Strings(Cursor2))
                                    End If
                            End Select
                            Result = DateTime.Compare(V1, V2)
                    End Select
                    ' Desc reverses only this key's result.
                    If Me.SortFields(KeyIndex).Desc Then
                        Result = Result * -1
                    End If
                    ' A nonzero result settles the order; otherwise the next key breaks the tie.
                    If Result <> 0 Then
                        Exit For
                    End If
                End With
            End With
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Compares two storage rows on the given column indexes, always ascending, using native-type
    ''' ordering. Numeric strings in translated columns are tested with IsNumeric and CDbl instead
    ''' of Double.TryParse. With no indexes it returns 0.
    ''' </summary>
    Public Function SortCompareMultiKey(ByVal Cursor1 As Integer, ByVal Cursor2 As Integer, ByVal ParamArray KeyColumnIndexes() As Integer) As Integer
        Dim Result As Integer
        Dim KeyIndex As Integer
        Dim ColumnIndex As Integer
        For KeyIndex = 0 To KeyColumnIndexes.Length - 1
            ColumnIndex = KeyColumnIndexes(KeyIndex)
            With Me.Columns(ColumnIndex)
                With .Storage
                    If Me.Columns(ColumnIndex).Asynchronous Then
                        If .IsTranslated(Cursor1) = 0 Then
                            Dim t As New Translator(m_Table, Me.Columns, ColumnIndex, Cursor1, Cursor1, m_LanguageNumber)
                            t.Start()
                        End If
                        If .IsTranslated(Cursor2) = 0 Then
                            Dim t As New Translator(m_Table, Me.Columns, ColumnIndex, Cursor2, Cursor2, m_LanguageNumber)
                            t.Start()
                        End If
                    End If
                    If (Me.Columns(ColumnIndex).RelationType = RelationTypeEnum.Translate OrElse Me.Columns(ColumnIndex).IsExtractedStream) AndAlso Me.Columns(ColumnIndex).DataType = DataTypeEnum.tString Then
                        If IsNumeric(.Strings(Cursor1)) AndAlso IsNumeric(.Strings(Cursor2)) Then
                            Dim V1 As Double = CDbl(.Strings(Cursor1))
                            Dim V2 As Double = CDbl(.Strings(Cursor2))
                            If V1 < V2 Then
                                Result = -1
                            ElseIf V1 = V2 Then
                                Result = 0
                            Else
                                Result = 1
                            End If
                        Else
                            Result = Me.CompareAsNormal(ColumnIndex, Cursor1, Cursor2)
                        End If
                    Else
                        Result = Me.CompareAsNormal(ColumnIndex, Cursor1, Cursor2)
                    End If
                    If Result <> 0 Then
                        Exit For
                    End If
                End With
            End With
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Writes BaseRowCount, ColumnCount, each column's name and type byte, all values column by
    ''' column, a flag byte and then BaseRowCount sort-order entries. CreateFromBinaryReader reads
    ''' back exactly this order.
    ''' </summary>
    Public Sub WriteToBinaryWriter(ByVal bw As IO.BinaryWriter)
        bw.Write(BaseRowCount)
        bw.Write(ColumnCount)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To ColumnCount - 1
            bw.Write(Columns(i).Name)
            ' The type is stored as a single byte, so a DataTypeEnum value above 255 would not
            ' fit.
            bw.Write(CByte(Columns(i).DataType))
        Next
        ' Column-major layout: every row of column 0 comes first, then every row of column 1, and
        ' so on.
        For i = 0 To ColumnCount - 1
            For j = 0 To BaseRowCount - 1
                With Columns(i)
                    Select Case .DataType
                        Case DataTypeEnum.tLong
                            bw.Write(Columns(i).Storage.Longs(j))
                        Case DataTypeEnum.tInteger
                            bw.Write(Columns(i).Storage.Integers(j))
                        Case DataTypeEnum.tShort
                            bw.Write(Columns(i).Storage.Shorts(j))
                        Case DataTypeEnum.tByte
                            bw.Write(Columns(i).Storage.Bytes(j))
                        Case DataTypeEnum.tBoolean
                            bw.Write(Columns(i).Storage.Booleans(j))
                        Case DataTypeEnum.tDecimal
                            ' A decimal is stored as the four Int32 values from GetBits, which the
                            ' reader passes back to New Decimal.
                            Dim bits() As Integer = { _
                             0, 0, 0, 0}
                            bits = decimal.GetBits(Columns(i).Storage.Decimals(j))
                            bw.Write(bits(0))
                            bw.Write(bits(1))
                            bw.Write(bits(2))
                            bw.Write(bits(3))
                        Case DataTypeEnum.tDouble
                            bw.Write(Columns(i).Storage.Doubles(j))
                        Case DataTypeEnum.tDate
                            ' Dates are stored as tick counts, with 0 written in the other branch.
                            If IsDate(Columns(i).Storage.Dates(j)) Then
                                bw.Write(Columns(i).Storage.Dates(j).Ticks)
                            Else
                                bw.Write(CType(0, Long))
                            End If
                        Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                            ' BinaryWriter.Write(String) rejects Nothing, so a missing string is
                            ' written as "".
                            If Columns(i).Storage.Strings(j) Is Nothing Then
                                bw.Write("")
                            Else
                                bw.Write(Columns(i).Storage.Strings(j))
                            End If
                        Case DataTypeEnum.tByteArray
                            ' Byte arrays are length-prefixed. Nothing, an empty array or a value
                            ' that cannot be cast to Byte() writes a length of 0, which the reader
                            ' turns into an untouched slot.
                            Try
                                Dim ba() As Byte = CType(Columns(i).Storage.ByteArrays(j), Byte())
                                If ba IsNot Nothing AndAlso ba.Length > 0 Then
                                    bw.Write(ba.Length)
                                    bw.Write(ba)
                                Else
                                    bw.Write(0)
                                End If
                            Catch ex As Exception
                                bw.Write(0)
                            End Try
                        Case Else
                            ' Other types are written as strings.
                            bw.Write(Columns(i).Storage.Strings(j))
                    End Select
                End With
            Next
        Next

        'save sort order
        Dim Filters() As FilterStructure
        ' Filters are cleared before sorting, so the saved order covers every stored row. Without
        ' filters, the current SortOrder is written as it stands, so it must hold at least
        ' BaseRowCount entries.
        Filters = Me.Filters
        Me.Filters = Nothing
        If Not Filters Is Nothing AndAlso Filters.Length > 0 Then
            DoFiltering()
            DoSorting()
        End If
        ' A nonzero flag tells CreateFromBinaryReader that a stored order follows; the reader
        ' otherwise builds an identity order.
        bw.Write(CByte(1)) 'writes that that sorting is available, if not zero
        For j = 0 To BaseRowCount - 1
            bw.Write(SortOrder(j))
        Next
        If Not Filters Is Nothing AndAlso Filters.Length > 0 Then
            ' Restores the filters and sorts again, so RowCount and the visible order match what
            ' they were before saving.
            Me.Filters = Filters
            DoFiltering()
            DoSorting()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the table from the layout written by WriteToBinaryWriter. When doTimeZoneConversion
    ''' is set, it can shift date columns to client time, and it converts configured byte-array
    ''' columns into strings. The loaded sort order is taken as is, with RowCount equal to
    ''' BaseRowCount.
    ''' </summary>
    Public Sub CreateFromBinaryReader(ByRef br As IO.BinaryReader, doTimeZoneConversion As Boolean)
        Dim i As Integer
        Dim j As Integer
        BaseRowCount = br.ReadInt32()
        ' Everything read counts as visible; no filter is applied on load.
        RowCount = BaseRowCount
        'add few rows, to prevent storage reinitialization at the first row insert
        RowCapacity = BaseRowCount + 10
        ' Columns is redimensioned to upper bound ColumnCount + 10, which in Visual Basic means
        ' ColumnCount + 11 slots.
        ColumnCount = br.ReadInt32()
        'add few columns, to prevent storage reinitialization at the first column insert
        ReDim Columns(ColumnCount + 10)
        For i = 0 To ColumnCount - 1
            With Columns(i)
                .Name = br.ReadString()
                .DataType = CType(br.ReadByte(), DataTypeEnum)
                ' A name ending in "_id" or "_boid", ignoring case, or a unique-ID type marks the
                ' column as an ID column.
                If (.Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse .Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase)) OrElse .DataType = DataTypeEnum.tUniqueID Then
                    .IDColumn = True
                End If
                ' Storage must be allocated for the full capacity before values are read into it.
                .SetCapacity(RowCapacity)
            End With
        Next
        ' Row infos get one slot per allocated row but are not filled from the stream.
        ReDim m_RowInfos(RowCapacity - 1)
        For i = 0 To ColumnCount - 1
            With Columns(i)
                Select Case .DataType
                    Case DataTypeEnum.tLong
                        For j = 0 To BaseRowCount - 1
                            .Storage.Longs(j) = br.ReadInt64()
                        Next
                    Case DataTypeEnum.tInteger
                        For j = 0 To BaseRowCount - 1
                            .Storage.Integers(j) = br.ReadInt32()
                        Next
                    Case DataTypeEnum.tShort
                        For j = 0 To BaseRowCount - 1
                            .Storage.Shorts(j) = br.ReadInt16()
                        Next
                    Case DataTypeEnum.tByte
                        For j = 0 To BaseRowCount - 1
                            .Storage.Bytes(j) = br.ReadByte()
                        Next
                    Case DataTypeEnum.tBoolean
                        For j = 0 To BaseRowCount - 1
                            .Storage.Booleans(j) = br.ReadBoolean()
                        Next
                    Case DataTypeEnum.tDecimal
                        ' One four-element array is reused for every row, since New Decimal reads
                        ' the bits at construction.
                        Dim bits() As Integer = {0, 0, 0, 0}
                        For j = 0 To BaseRowCount - 1
                            bits(0) = br.ReadInt32()
                            bits(1) = br.ReadInt32()
                            bits(2) = br.ReadInt32()
                            bits(3) = br.ReadInt32()
                            .Storage.Decimals(j) = New Decimal(bits)
                        Next
                    Case DataTypeEnum.tDouble
                        For j = 0 To BaseRowCount - 1
                            .Storage.Doubles(j) = br.ReadDouble()
                        Next
                    Case DataTypeEnum.tDate
                        Dim ticks As Long
                        For j = 0 To BaseRowCount - 1
                            ticks = br.ReadInt64()
                            ' Negative ticks load as the default date. Zero ticks give the same
                            ' default value through New DateTime.
                            If ticks < 0 Then
                                .Storage.Dates(j) = Nothing
                            Else
                                .Storage.Dates(j) = New DateTime(ticks)
                            End If
                        Next
                    Case DataTypeEnum.tString, DataTypeEnum.tUniqueID
                        For j = 0 To BaseRowCount - 1
                            .Storage.Strings(j) = br.ReadString()
                        Next
                    Case DataTypeEnum.tByteArray
                        Dim byteCount As Integer
                        For j = 0 To BaseRowCount - 1
                            byteCount = br.ReadInt32()
                            ' A length of 0 leaves the slot Nothing, which matches what the writer
                            ' emits for missing arrays.
                            If byteCount > 0 Then
                                .Storage.ByteArrays(j) = br.ReadBytes(byteCount)
                            End If
                        Next
                End Select
            End With
        Next

        ' Conversion runs only when the caller asks for it, a portal instance with a conversion
        ' object exists, and that object reports conversion as required.
        If doTimeZoneConversion AndAlso Portal.CurrentInstance?.TimeZoneConversion IsNot Nothing AndAlso Portal.CurrentInstance.TimeZoneConversion.IsRequired Then
            'timezone conversion
            Dim originalDates As New Dictionary(Of Long, DateTime)
            For i = 0 To ColumnCount - 1
                With Columns(i)
                    Select Case Portal.CurrentInstance.TimeZoneConversion.IsRequiredForProperty(.Name)
                        Case TimeZoneConversion.PropertyConversion.Always
                            'timezone conversion required always
                            For j = 0 To BaseRowCount - 1
                                Dim value As DateTime = .Storage.Dates(j)
                                If value <> Nothing Then
                                    ' The original value is kept under a key that packs the column
                                    ' into the high 32 bits and the row into the low ones.
                                    ' Example: column 2, row 5 gives 2 × 4294967296 + 5 =
                                    ' 8589934597.
                                    originalDates.Add(((CType(i, Long) << 32) + j), value)
                                    .Storage.Dates(j) = Portal.CurrentInstance.TimeZoneConversion.ToClientTime(.Name, value)
                                End If
                            Next

                        ' For context-dependent columns, a validator decides row by row. It reads
                        ' other columns through a TableAccessor that returns pre-conversion dates.
                        Case TimeZoneConversion.PropertyConversion.ContextDependent
                            'timezone conversion required only if something important
                            Dim validator As TimeZoneConversion.IConversionContextValidator = Portal.CurrentInstance.TimeZoneConversion.GetContextValidator(.Name)
                            ' The accessor shares originalDates, so it also sees values that
                            ' earlier columns have already converted and returns their originals.
                            Dim accessor As New TableAccessor(Me, originalDates)
                            For j = 0 To BaseRowCount - 1
                                If validator.IsRequired(accessor, j) Then
                                    Dim value As DateTime = .Storage.Dates(j)
                                    If value <> Nothing Then
                                        originalDates.Add(((CType(i, Long) << 32) + j), value)
                                        .Storage.Dates(j) = Portal.CurrentInstance.TimeZoneConversion.ToClientTime(.Name, value)
                                    End If
                                End If
                            Next

                    End Select
                End With
            Next
        End If


        For i = 0 To ColumnCount - 1
            ' A column listed as binary-persisted text is switched to string type, and its byte
            ' arrays are decoded into text row by row.
            If Portal.CurrentInstance IsNot Nothing AndAlso Portal.CurrentInstance.ConfigurationInfo IsNot Nothing AndAlso Portal.CurrentInstance.ConfigurationInfo.IsBinaryPersistedTextColumn(Columns(i).Name) AndAlso Columns(i).DataType <> DataTypeEnum.tString Then
                Columns(i).DataType = DataTypeEnum.tString
                ' The loop below still reads ByteArrays after the type switch, so this SetCapacity
                ' call has to leave them in place.
                Columns(i).SetCapacity(RowCapacity)
                With Columns(i)
                    For j = 0 To BaseRowCount - 1
                        If .Storage.ByteArrays(j) Is Nothing Then
                            .Storage.Strings(j) = ""
                        Else
                            Dim b() As Byte = CType(.Storage.ByteArrays(j), Byte())

                            'detect preamble
                            Dim preamble = System.Text.Encoding.Unicode.GetPreamble
                            ' UnicodeFailed stays True only when every preamble byte of the UTF-16
                            ' little-endian encoding is present at the start of the array.
                            Dim UnicodeFailed As Boolean = True
                            For l As Integer = 0 To preamble.Length - 1
                                If l >= b.Length OrElse preamble(l) <> b(l) Then
                                    UnicodeFailed = False
                                    Exit For
                                End If
                            Next

                            ' With the preamble, the bytes after it are decoded as UTF-16
                            ' little-endian; without it, the whole array is decoded as ASCII.
                            If UnicodeFailed Then
                                .Storage.Strings(j) = System.Text.Encoding.Unicode.GetString(b, preamble.Length, b.Length - preamble.Length)
                            Else
                                .Storage.Strings(j) = System.Text.Encoding.ASCII.GetString(b)
                            End If
                            ' The byte array is dropped once its text has been stored.
                            .Storage.ByteArrays(j) = Nothing
                        End If
                    Next
                End With
            End If
        Next

        'read sort order
        ReDim SortOrder(RowCapacity - 1)
        ' The flag byte converts to Boolean, so any nonzero value means a stored order follows.
        ' Otherwise the order is the identity over the whole capacity.
        If br.ReadByte() Then
            Dim SortIndex As Integer
            For SortIndex = 0 To BaseRowCount - 1
                SortOrder(SortIndex) = br.ReadInt32()
            Next
        Else
            Dim SortIndex As Integer
            For SortIndex = 0 To RowCapacity - 1
                SortOrder(SortIndex) = SortIndex
            Next
        End If

        ' Sets the current position to the first visible row, whose storage row comes from
        ' SortOrder(0). With no rows, the setter turns this into -1.
        CurrentRowIndex = 0
    End Sub
    ''' <summary>
    ''' Writes the table to a file in the WriteToBinaryWriter layout. FileMode.Create replaces any
    ''' existing file.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        Dim fs As New IO.FileStream(FileName, IO.FileMode.Create)
        Dim bw As New IO.BinaryWriter(fs)
        WriteToBinaryWriter(bw)
        bw.Close()
        fs.Close()
    End Sub

    ''' <summary>
    ''' One pending range of visible positions, l to r inclusive, on the DoSorting stack.
    ''' </summary>
    Private Structure EqualStructure
        Dim l As Integer
        Dim r As Integer
    End Structure

    ''' <summary>
    ''' In CompareAsNumber, the first character from this set found after the number ends it. The
    ''' number is only used when such a character exists.
    ''' </summary>
    Private Const SortAsNumberDelimiterEnd As String = " <([{,;:_-/\|*%}])>"
    ''' <summary>
    ''' Leading characters skipped before a number is extracted in CompareAsNumber.
    ''' </summary>
    Private Const SortAsNumberDelimiterStart As String = " <([{"
    ''' <summary>
    ''' Built from SortAsNumberDelimiterEnd on first use and then reused.
    ''' </summary>
    Private SortAsNumberDelimiterEndChars() As Char


    ''' <summary>
    ''' Gives time-zone validators read access to row values by column name. For dates already
    ''' converted, it returns the value recorded before conversion.
    ''' </summary>
    Private Class TableAccessor
        Implements BW2Browser.TimeZoneConversion.TableAccessor

        Private m_T As TableStructure
        Private m_ColumnIndexes As Dictionary(Of String, Integer)
        Private m_OriginalDates As Dictionary(Of Long, DateTime)

        Public Sub New(ByVal t As TableStructure, originalDates As Dictionary(Of Long, DateTime))
            m_T = t
            ' Column names are matched ignoring case with the invariant culture.
            Me.m_ColumnIndexes = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            For i As Integer = 0 To m_T.ColumnCount - 1
                ' When names repeat, the first column with that name wins.
                If Not Me.m_ColumnIndexes.ContainsKey(Me.m_T.Columns(i).Name) Then
                    Me.m_ColumnIndexes.Add(Me.m_T.Columns(i).name, i)
                End If
            Next i

            m_OriginalDates = originalDates
        End Sub

        Public Function Exists(ByVal name As String) As Boolean Implements TimeZoneConversion.TableAccessor.Exists
            Return Me.m_ColumnIndexes.ContainsKey(name)
        End Function

        Public Function GetValue(ByVal index As Integer, ByVal name As String) As Object Implements TimeZoneConversion.TableAccessor.GetValue
            ' The Dictionary indexer throws for an unknown name, so callers can check Exists
            ' first.
            Dim colIndex As Integer = Me.m_ColumnIndexes(name)
            'object and null reference
            If m_OriginalDates.ContainsKey((CLng(colIndex) << 32) + index) Then
                ' Uses the same column-and-row key packing as CreateFromBinaryReader, so a
                ' converted date is returned with its value from before conversion.
                Return m_OriginalDates((CLng(colIndex) << 32) + index)
            Else
                ' Only dates, integers, longs and booleans can be read. Any other type throws
                ' NotImplementedException.
                Select Case Me.m_T.Columns(colIndex).DataType
                    Case DataTypeEnum.tDate
                        Return Me.m_T.Columns(colIndex).Storage.Dates(index)
                    Case DataTypeEnum.tInteger
                        Return Me.m_T.Columns(colIndex).Storage.Integers(index)
                    Case DataTypeEnum.tLong
                        Return Me.m_T.Columns(colIndex).Storage.Longs(index)
                    Case DataTypeEnum.tBoolean
                        Return Me.m_T.Columns(colIndex).Storage.Booleans(index)
                    Case Else
                        Throw New NotImplementedException("Table accessor to table structure supports only date types")
                End Select
            End If
        End Function
    End Class

End Class
End Namespace
