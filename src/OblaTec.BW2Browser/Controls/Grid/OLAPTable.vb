' Builds a pivot-style table of aggregated cells from sparse leaf data, where each cell is
' identified by a row node and a column node of two parent-linked node trees. SetData sizes a
' scratch list and hands off to SetDataInner, which stores each input cell and then rolls it up
' into every ancestor column (CalcUpRow) and every ancestor row (CalcUpCol). Cells first created
' during the column roll-up are recorded and, once all input is stored, pushed up the row tree as
' well, so totals also reach cells whose row and column are both ancestors. The GetDisplay
' functions read counts, sums, averages, maxima and minima back as strings.
Imports OblaTec.BW2Browser.BaseClasses
Namespace Controls.Grid
    ''' <summary>
    ''' Cells live in hashtables keyed by a Long that holds the row index in the low part and the
    ''' column index times 2^32 above it; for row 3, column 2 the key is 3 + 2 * 4294967296 =
    ''' 8589934595. Keys stay distinct as long as both indices are non-negative.
    ''' </summary>
    Class OLAPTable
        Private m_RowNodes As TGNodes
        Private m_ColNodes As TGNodes
        ''' <summary>
        ''' Number of contributing records per cell key; GetDisplayAverage divides by it.
        ''' </summary>
        Private m_Counts As Hashtable
        ''' <summary>
        ''' One hashtable per measure (0 to m_MeasureUBound), each mapping a cell key to the running
        ''' sum of that measure as a Double.
        ''' </summary>
        Private m_Values(0) As Hashtable
        ''' <summary>
        ''' Per-measure extremes; entries hold either numbers or dates, and the roll-up and display
        ''' code choose numeric or date comparison by testing IsNumeric on the value.
        ''' </summary>
        Private m_Max(0) As Hashtable
        Private m_Min(0) As Hashtable
        Private m_NewColOverHead As Integer = 200
        ''' <summary>
        ''' Highest measure index; the constructor sizes every per-measure array to this bound.
        ''' </summary>
        Private m_MeasureUBound As Integer
        ''' <summary>
        ''' How many entries of m_NewColIndices and m_NewColKeys are in use; reset to zero at the
        ''' start of each SetDataInner run.
        ''' </summary>
        Private m_NewColCount As Integer
        ''' <summary>
        ''' Row index (column 0) and ancestor column index (column 1) of each cell CalcUpRow
        ''' created, in creation order, waiting to be rolled up the row tree.
        ''' </summary>
        Private m_NewColIndices(0, 1) As Integer
        ''' <summary>
        ''' Cell key of the matching entry in m_NewColIndices.
        ''' </summary>
        Private m_NewColKeys(0) As Long

        ''' <summary>
        ''' MeasureUBound is an upper bound, not a count: passing 2 creates three measure slots (0,
        ''' 1 and 2).
        ''' </summary>
        Public Sub New(ByVal RowNodes As TGNodes, ByVal ColNodes As TGNodes, ByVal MeasureUBound As Integer)
            m_RowNodes = RowNodes
            m_ColNodes = ColNodes
            m_MeasureUBound = MeasureUBound
            m_Counts = New Hashtable
            Dim i As Integer
            ReDim m_Values(m_MeasureUBound)
            ReDim m_Max(m_MeasureUBound)
            ReDim m_Min(m_MeasureUBound)
            For i = 0 To m_MeasureUBound
                m_Values(i) = New Hashtable
                m_Max(i) = New Hashtable
                m_Min(i) = New Hashtable
            Next
        End Sub

        Friend ReadOnly Property RowNodes() As TGNodes
            Get
                Return m_RowNodes
            End Get
        End Property

        Friend ReadOnly Property ColNodes() As TGNodes
            Get
                Return m_ColNodes
            End Get
        End Property

        ''' <summary>
        ''' Loads input rows 0 to UBound, where row i has its row node in Indices(i, 0), column node
        ''' in Indices(i, 1), record count in Counts(i) and measure j in Values(i, j), Max(i, j) and
        ''' Min(i, j). A SetData overload must allocate the new-cell buffers first.
        ''' </summary>
        Private Sub SetDataInner(ByVal UBound As Integer, ByVal Indices(,) As Integer, ByVal Counts() As Integer, ByVal Values(,) As Double, Optional Max(,) As Object = Nothing, Optional Min(,) As Object = Nothing)
            Dim i As Integer
            Dim Key As Long
            Dim j As Integer
            Try
                m_NewColCount = 0
                For i = 0 To UBound
                    ' The product is a Double, so the sum is converted to Long on assignment.
                    Key = Indices(i, 0) + Indices(i, 1) * 4294967296.0#
                    ' Hashtable.Add throws for a key already present, so a repeated input cell
                    ' keeps its first count and the exception is swallowed.
                    Try
                        m_Counts.Add(Key, Counts(i))
                    Catch exc As Exception

                    End Try
                    ' A duplicate key throws partway through this loop, leaving the remaining
                    ' measures of that cell unchanged; the error is ignored.
                    Try
                        For j = 0 To m_MeasureUBound
                            If Max IsNot Nothing Then
                                m_Max(j).Add(Key, Max(i, j))
                            End If
                            If Min IsNot Nothing Then
                                m_Min(j).Add(Key, Min(i, j))
                            End If
                            m_Values(j).Add(Key, Values(i, j))
                        Next
                    Catch exc As Exception

                    End Try
                    ' Each input cell is rolled up along both axes at once, using its own raw
                    ' values rather than the stored ones.
                    CalcUpRow(Indices(i, 0), Indices(i, 1), i, Counts, Values, Max:=Max, Min:=Min)
                    CalcUpCol(Indices(i, 0), Indices(i, 1), i, Counts, Values, Max:=Max, Min:=Min)
                Next
                ' Runs only after every input cell has been rolled up by column, so each recorded
                ' cell already holds its complete total when it is pushed up the row tree; only
                ' counts and sums are carried here.
                For i = 0 To m_NewColCount - 1
                    CalcUpCol(m_NewColIndices(i, 0), m_NewColIndices(i, 1), m_NewColKeys(i))
                Next
            Catch exc As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Overload with maxima and minima; reserves one new-cell slot per input row, and CalcUpRow
        ''' grows the buffers if more are needed.
        ''' </summary>
        Public Sub SetData(ByVal UBound As Integer, ByVal Indices(,) As Integer, ByVal Counts() As Integer, ByVal Values(,) As Double, ByVal Max(,) As Object, ByVal Min(,) As Object)
            ReDim m_NewColKeys(UBound)
            ReDim m_NewColIndices(UBound, 1)
            SetDataInner(UBound, Indices, Counts, Values, Max, Min)
        End Sub

        ''' <summary>
        ''' Overload without maxima or minima; the new-cell buffers are sized from the row and
        ''' column bounds, while IndicesUBound gives the last input row.
        ''' </summary>
        Public Sub SetData(ByVal RowUBound As Integer, ByVal ColUBound As Integer, ByVal Indices(,) As Integer, ByVal Counts() As Integer, ByVal Values(,) As Double, ByVal IndicesUBound As Integer)
            ReDim m_NewColKeys(RowUBound + ColUBound)
            ReDim m_NewColIndices(RowUBound + ColUBound, 1)
            SetDataInner(IndicesUBound, Indices, Counts, Values)
        End Sub

        ''' <summary>
        ''' Walks from the column node's parent to the root, adding input row ValueIndex into the
        ''' cell at the same row and each ancestor column. A missing cell is created from the
        ''' input's values and recorded for the later row roll-up; an existing one has counts and
        ''' sums added and its extremes widened. When Max or Min is Nothing, that table is left
        ''' alone.
        ''' </summary>
        Private Sub CalcUpRow(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal ValueIndex As Integer, ByVal Counts() As Integer, ByVal Values(,) As Double, ByVal Max(,) As Object, ByVal Min(,) As Object)
            Dim ParentColIndex As Integer = m_ColNodes.Item(ColNodeIndex).ParentIndex
            Dim Key As Long
            Dim i As Integer
            ' A negative ParentIndex marks the root and ends the walk.
            While ParentColIndex >= 0
                Key = RowNodeIndex + ParentColIndex * 4294967296.0#
                If Not m_Counts.ContainsKey(Key) Then
                    m_Counts.Add(Key, Counts(ValueIndex))

                    For i = 0 To m_MeasureUBound
                        If Max IsNot Nothing Then
                            m_Max(i).Add(Key, Max(ValueIndex, i))
                        End If
                        If Min IsNot Nothing Then
                            m_Min(i).Add(Key, Min(ValueIndex, i))
                        End If
                        m_Values(i).Add(Key, Values(ValueIndex, i))
                    Next

                    ' When the buffer is full it is replaced by one with ten more slots than the
                    ' current count, copying the old rows by hand because ReDim Preserve can only
                    ' resize the last dimension. With count 6 and upper bound 5, the new array
                    ' spans 0 to 16.
                    If m_NewColIndices.GetUpperBound(0) < m_NewColCount Then
                        Dim New_NewColIndices(m_NewColCount + 10, 1) As Integer
                        Dim j As Integer
                        For i = 0 To m_NewColIndices.GetUpperBound(0)
                            For j = 0 To m_NewColIndices.GetUpperBound(1)
                                New_NewColIndices(i, j) = m_NewColIndices(i, j)
                            Next
                        Next
                        m_NewColIndices = New_NewColIndices
                    End If
                    If m_NewColKeys.GetUpperBound(0) < m_NewColCount Then
                        ReDim Preserve m_NewColKeys(m_NewColCount + 10)
                    End If
                    Try
                        m_NewColIndices(m_NewColCount, 0) = RowNodeIndex
                        m_NewColIndices(m_NewColCount, 1) = ParentColIndex
                        m_NewColKeys(m_NewColCount) = Key
                    Catch ex As Exception
                    End Try
                    m_NewColCount += 1
                Else
                    ' Existing cell: count and each measure's sum accumulate, so 4 stored records
                    ' plus 3 incoming gives 7.
                    m_Counts(Key) = CInt(m_Counts(Key)) + Counts(ValueIndex)
                    For i = 0 To m_MeasureUBound
                        If Max IsNot Nothing Then
                            ' Numeric extremes compare as Doubles (stored 5, incoming 8 gives 8);
                            ' anything else is converted with CDate, and the later date wins for
                            ' Max, the earlier for Min.
                            If IsNumeric(Max(ValueIndex, i)) Then
                                m_Max(i)(Key) = Math.Max(CDbl(m_Max(i)(Key)), CDbl(Max(ValueIndex, i)))
                            Else
                                If CDate(m_Max(i)(Key)).CompareTo(CDate(Max(ValueIndex, i))) < 0 Then
                                    m_Max(i)(Key) = CDate(Max(ValueIndex, i))
                                End If
                            End If
                        End If
                        If Min IsNot Nothing Then
                            If IsNumeric(Min(ValueIndex, i)) Then
                                m_Min(i)(Key) = Math.Min(CDbl(m_Min(i)(Key)), CDbl(Min(ValueIndex, i)))
                            Else
                                If CDate(m_Min(i)(Key)).CompareTo(CDate(Min(ValueIndex, i))) > 0 Then
                                    m_Min(i)(Key) = CDate(Min(ValueIndex, i))
                                End If
                            End If
                        End If
                        m_Values(i)(Key) = CDbl(m_Values(i)(Key)) + Values(ValueIndex, i)
                    Next
                End If
                ' Move one level up the column tree.
                ParentColIndex = m_ColNodes.Item(ParentColIndex).ParentIndex
            End While
        End Sub

        ''' <summary>
        ''' Mirror of CalcUpRow along the row axis: walks the row node's ancestors and fills the
        ''' cell at each ancestor row and the same column. Cells created here are not added to the
        ''' new-cell list.
        ''' </summary>
        Private Sub CalcUpCol(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal ValueIndex As Integer, ByVal Counts() As Integer, ByVal Values(,) As Double, ByVal Max(,) As Object, ByVal Min(,) As Object)
            Dim ParentRowIndex As Integer = m_RowNodes.Item(RowNodeIndex).ParentIndex
            Dim Key As Long
            Dim i As Integer
            While ParentRowIndex >= 0
                Key = ParentRowIndex + ColNodeIndex * 4294967296.0#
                If Not m_Counts.ContainsKey(Key) Then
                    m_Counts.Add(Key, Counts(ValueIndex))

                    For i = 0 To m_MeasureUBound
                        If Max IsNot Nothing Then
                            m_Max(i).Add(Key, Max(ValueIndex, i))
                        End If
                        If Min IsNot Nothing Then
                            m_Min(i).Add(Key, Min(ValueIndex, i))
                        End If
                        m_Values(i).Add(Key, Values(ValueIndex, i))
                    Next
                Else
                    m_Counts(Key) = CInt(m_Counts(Key)) + Counts(ValueIndex)
                    For i = 0 To m_MeasureUBound
                        If Max IsNot Nothing Then
                            If IsNumeric(Max(ValueIndex, i)) Then
                                m_Max(i)(Key) = Math.Max(CDbl(m_Max(i)(Key)), CDbl(Max(ValueIndex, i)))
                            Else
                                If CDate(m_Max(i)(Key)).CompareTo(CDate(Max(ValueIndex, i))) < 0 Then
                                    m_Max(i)(Key) = CDate(Max(ValueIndex, i))
                                End If
                            End If
                        End If
                        If Min IsNot Nothing Then
                            If IsNumeric(Min(ValueIndex, i)) Then
                                m_Min(i)(Key) = Math.Min(CDbl(m_Min(i)(Key)), CDbl(Min(ValueIndex, i)))
                            Else
                                If CDate(m_Min(i)(Key)).CompareTo(CDate(Min(ValueIndex, i))) > 0 Then
                                    m_Min(i)(Key) = CDate(Min(ValueIndex, i))
                                End If
                            End If
                        End If
                        m_Values(i)(Key) = CDbl(m_Values(i)(Key)) + Values(ValueIndex, i)
                    Next
                End If
                ParentRowIndex = m_RowNodes.Item(ParentRowIndex).ParentIndex
            End While
        End Sub

        ''' <summary>
        ''' Second-pass roll-up: adds the current count and sums of cell ValueKey, a cell CalcUpRow
        ''' created, into each ancestor row at the same column, creating cells as needed.
        ''' </summary>
        Private Sub CalcUpCol(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal ValueKey As Long)
            Dim ParentRowIndex As Integer = m_RowNodes.Item(RowNodeIndex).ParentIndex
            Dim Key As Long
            Dim i As Integer
            While ParentRowIndex >= 0
                Key = ParentRowIndex + ColNodeIndex * 4294967296.0#
                If Not m_Counts.ContainsKey(Key) Then
                    ' A new ancestor cell takes the source cell's totals as they stand; an
                    ' existing one has them added.
                    m_Counts.Add(Key, m_Counts(ValueKey))

                    For i = 0 To m_MeasureUBound
                        m_Values(i).Add(Key, m_Values(i)(ValueKey))
                    Next
                Else
                    m_Counts(Key) = CInt(m_Counts(Key)) + CInt(m_Counts(ValueKey))
                    For i = 0 To m_MeasureUBound
                        m_Values(i)(Key) = CDbl(m_Values(i)(Key)) + CDbl(m_Values(i)(ValueKey))
                    Next
                End If
                ParentRowIndex = m_RowNodes.Item(ParentRowIndex).ParentIndex
            End While
        End Sub

        ''' <summary>
        ''' MeasureIndex below zero selects the record count instead of a measure. An absent cell
        ''' gives an empty string, and with ShowZeroValues False so does a zero count or sum. An
        ''' empty NumberFormat returns the raw number converted to text. A MeasureIndex above
        ''' m_MeasureUBound matches no branch, so the function returns Nothing.
        ''' </summary>
        Public Function GetDisplayValue(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal MeasureIndex As Integer, ByVal NumberFormat As String, Optional ByVal ShowZeroValues As Boolean = True) As String
            Dim Key As Long
            Key = RowNodeIndex + ColNodeIndex * 4294967296.0#
            If MeasureIndex < 0 Then
                If m_Counts.ContainsKey(Key) Then
                    If Not ShowZeroValues AndAlso CInt(m_Counts(Key)) = 0 Then
                        Return ""
                    ElseIf NumberFormat = "" Then
                        Return m_Counts(Key)
                    Else
                        Return Format(m_Counts(Key), NumberFormat)
                    End If
                Else
                    Return ""
                End If
            ElseIf MeasureIndex <= m_MeasureUBound Then
                If m_Values(MeasureIndex).ContainsKey(Key) Then
                    If Not ShowZeroValues AndAlso CDbl(m_Values(MeasureIndex)(Key)) = 0 Then
                        Return ""
                    ElseIf NumberFormat = "" Then
                        Return CDbl(m_Values(MeasureIndex)(Key))
                    Else
                        Return Format(CDbl(m_Values(MeasureIndex)(Key)), NumberFormat)
                    End If
                Else
                    Return ""
                End If
            End If
        End Function

        ''' <summary>
        ''' Average is stored sum divided by stored count; a sum of 30 over 4 records gives 7.5. An
        ''' out-of-range measure or absent cell gives an empty string.
        ''' </summary>
        Public Function GetDisplayAverage(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal MeasureIndex As Integer, ByVal NumberFormat As String) As String
            Dim Key As Long
            If MeasureIndex < 0 OrElse MeasureIndex > m_MeasureUBound Then
                Return ""
            End If
            Key = RowNodeIndex + ColNodeIndex * 4294967296.0#
            If m_Values(MeasureIndex).ContainsKey(Key) Then
                If NumberFormat = "" Then
                    Return CDbl(m_Values(MeasureIndex)(Key)) / CLng(m_Counts(Key))
                Else
                    Return Format(CDbl(m_Values(MeasureIndex)(Key)) / CLng(m_Counts(Key)), NumberFormat)
                End If
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns the stored maximum as a Double if it is numeric, otherwise converted with CDate;
        ''' NumberFormat is applied to whichever type that is.
        ''' </summary>
        Friend Function GetDisplayMax(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal MeasureIndex As Integer, ByVal NumberFormat As String) As String
            Dim Key As Long
            If MeasureIndex < 0 OrElse MeasureIndex > m_MeasureUBound Then
                Return ""
            End If
            Key = RowNodeIndex + ColNodeIndex * 4294967296.0#
            If m_Max(MeasureIndex).ContainsKey(Key) Then
                If IsNumeric(m_Max(MeasureIndex)(Key)) Then
                    If NumberFormat = "" Then
                        Return CDbl(m_Max(MeasureIndex)(Key))
                    Else
                        Return Format(CDbl(m_Max(MeasureIndex)(Key)), NumberFormat)
                    End If
                Else
                    If NumberFormat = "" Then
                        Return CDate(m_Max(MeasureIndex)(Key))
                    Else
                        Return Format(CDate(m_Max(MeasureIndex)(Key)), NumberFormat)
                    End If
                End If
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Same as GetDisplayMax, reading the minimum table.
        ''' </summary>
        Friend Function GetDisplayMin(ByVal RowNodeIndex As Integer, ByVal ColNodeIndex As Integer, ByVal MeasureIndex As Integer, ByVal NumberFormat As String) As String
            Dim Key As Long
            If MeasureIndex < 0 OrElse MeasureIndex > m_MeasureUBound Then
                Return ""
            End If
            Key = RowNodeIndex + ColNodeIndex * 4294967296.0#
            If m_Min(MeasureIndex).ContainsKey(Key) Then
                If IsNumeric(m_Min(MeasureIndex)(Key)) Then
                    If NumberFormat = "" Then
                        Return CDbl(m_Min(MeasureIndex)(Key))
                    Else
                        Return Format(CDbl(m_Min(MeasureIndex)(Key)), NumberFormat)
                    End If
                Else
                    If NumberFormat = "" Then
                        Return CDate(m_Min(MeasureIndex)(Key))
                    Else
                        Return Format(CDate(m_Min(MeasureIndex)(Key)), NumberFormat)
                    End If
                End If
            Else
                Return ""
            End If
        End Function
    End Class
End Namespace
