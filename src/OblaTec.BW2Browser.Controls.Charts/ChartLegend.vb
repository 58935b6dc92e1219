''' <summary>
''' Represents the available categories in the current Chart.
''' </summary>
Public Class ChartLegend
    ''' <summary>
    ''' Backing list for SerieLegends. The property returns this same list, so Count, GetLegend and
    ''' IndexOf see any changes a caller makes through it.
    ''' </summary>
    Private m_SerieLegends As List(Of Legend) = New List(Of Legend)

#Region "Properties"

    Public ReadOnly Property SerieLegends() As List(Of Legend)
        Get
            Return m_SerieLegends
        End Get
    End Property

#End Region
#Region "Functions"

    Public Function Count() As Integer
        Return m_SerieLegends.Count
    End Function

    ''' <summary>
    ''' The index goes straight to the list, so an index out of range throws, unlike
    ''' SerieLegend.GetLegend, which returns Nothing past the end.
    ''' </summary>
    Public Function GetLegend(ByVal index As Integer) As Legend
        Return m_SerieLegends(index)
    End Function

    ''' <summary>
    ''' Legend is a structure, so the match is made on equal field values, not on one particular
    ''' instance.
    ''' </summary>
    Public Function IndexOf(ByVal legend As Legend) As Integer
        Return m_SerieLegends.IndexOf(legend)
    End Function

#End Region
    ''' <summary>
    ''' Builds the distinct legend entries of one series from table rows, either from one column or
    ''' from several columns joined into one composite value, and keeps them sorted. The build
    ''' methods fill m_ValueSortTypes, and the sort code reads it by column position.
    ''' </summary>
    Public Class SerieLegend

#Region "Properties"

        Private m_Caption As String
        Private m_Legends As List(Of Legend) = New List(Of Legend)
        ''' <summary>
        ''' One sort type per column. In the multi-column path, entry i belongs to column i. The
        ''' single-column path appends one entry on every call and uses only the last one.
        ''' </summary>
        Private m_ValueSortTypes As List(Of ChartAxes.AxisSort) = New List(Of ChartAxes.AxisSort)

        Public ReadOnly Property LegendList() As List(Of Legend)
            Get
                Return m_Legends
            End Get
        End Property

#End Region
#Region "Legends Functions"

        ''' <summary>
        ''' Appends to the existing legends without clearing them first, skips any value already
        ''' present, and then re-sorts the whole list on the first "_" segment.
        ''' </summary>
        Public Sub CreateLegends(ByVal Table As OblaTec.BW2Browser.Tools.Table, ByVal Column As ChartSeries.Column)
            ' Values are read from the translated column when it has a name and from the internal
            ' column otherwise, while Keys always come from the internal column.
            Dim ColName As String = IIf(Column.TranslatedColumnName = "", Column.InternalName, Column.TranslatedColumnName).ToString
            Dim Value As Object
            ' The sort type comes from row 0 only, so every row is assumed to hold the same value
            ' type.
            m_ValueSortTypes.Add(GetSortType(Table.GetValue(0, ColName)))
            'Get the list of distinct values
            For I As Integer = 0 To Table.Rows.Count - 1
                Value = Table.GetValue(I, ColName)
                ' Duplicates are detected with Equals on the raw value, so 1 as Int32 and "1" as
                ' String become two separate legends.
                If Not IsContainValue(Value) Then
                    Dim Legend As Legend
                    Legend.Value = Value
                    Legend.Caption = FormatCaptionValue(Value, Column.ValueFormat)
                    Legend.Keys = Table.GetValue(I, Column.InternalName)
                    m_Legends.Add(Legend)
                End If
            Next
            If m_Legends.Count > 0 Then
                ' Position 0 makes LegendSort compare the text before the first underscore of each
                ' value's string form, so a value "A_B" sorts as "A".
                m_Legends.Sort(New LegendSort(0, m_ValueSortTypes(m_ValueSortTypes.Count - 1), Column.SortType))
            End If
        End Sub

        ''' <summary>
        ''' Each row yields one legend. Its Value joins the column values with "_", its Caption
        ''' joins the formatted values with spaces, and Keys is an ArrayList of the internal-column
        ''' values in column order. For example, 2023 and 3 with a "month" format give Value
        ''' "2023_3" and a Caption of "2023" followed by the month name.
        ''' </summary>
        Public Sub CreateLegends(ByVal table As OblaTec.BW2Browser.Tools.Table, ByVal Columns As List(Of ChartSeries.Column))
            ' This overload clears first, so calling it again rebuilds the list instead of adding
            ' to it.
            m_Legends.Clear()
            ' Sort types are filled before the rows are read because SortNodes indexes them by
            ' column position.
            SetSortTypes(table, Columns)
            For I As Integer = 0 To table.Rows.Count - 1
                Dim Value As String = ""
                Dim Caption As String = ""
                Dim Keys As New ArrayList
                For C As Integer = 0 To Columns.Count - 1
                    Dim Column As ChartSeries.Column = Columns.Item(C)
                    Dim ColName As String = IIf(Column.TranslatedColumnName = "", Column.InternalName, Column.TranslatedColumnName).ToString
                    Dim Val As Object = table.GetValue(I, ColName)
                    ' The sorters later recover each column's segment by splitting on "_", so
                    ' column text is expected to contain no underscore of its own.
                    Value &= CStr(Val)
                    Caption &= FormatCaptionValue(Val, Column.ValueFormat)
                    Keys.Add(table.GetValue(I, Column.InternalName))
                    If C < Columns.Count - 1 Then
                        Value &= "_"
                        Caption &= " "
                    End If
                    If Column.ValueFormat = "month" Then
                        Dim MonthIndex As Integer = table.GetValue(I, ColName)
                    End If
                Next
                ' When several rows share a composite Value, the first row's Caption and Keys are
                ' kept.
                If Not IsContainValue(Value) Then
                    Dim Legend As New Legend
                    Legend.Value = Value
                    Legend.Caption = Caption
                    Legend.Keys = Keys
                    m_Legends.Add(Legend)
                End If
            Next
            If m_Legends.Count > 0 Then
                ' SortNodes reads m_ValueSortTypes(0) and Columns(0), so it runs only when at
                ' least one legend exists.
                SortNodes(Columns)
            End If
        End Sub

        ''' <summary>
        ''' Turns a value into display text according to a format string. A format mentioning
        ''' "month" maps 1 to 12 to a month name, "week" and "quarter" formats parse numeric text
        ''' first, and every other format is passed to Format unchanged.
        ''' </summary>
        Private Function FormatCaptionValue(ByVal Value As Object, ByVal FormatText As String) As String
            Dim Result As String = ""

            ' The test is a lowercase substring match, so "Month" or "monthname" also take this
            ' branch. A month number outside 1 to 12 yields an empty caption.
            If InStr(FormatText.ToLower(Globalization.CultureInfo.InvariantCulture), "month", CompareMethod.Text) > 0 Then
                Dim MonthIndex As Integer = Value
                If MonthIndex >= 1 AndAlso MonthIndex <= 12 Then
                    ' Year 2000 and day 1 only serve to build a valid Date. "MMMM" gives the full
                    ' month name in the current culture.
                    Result = New Date(2000, MonthIndex, 1).ToString("MMMM")
                End If
            ElseIf InStr(FormatText.ToLower(Globalization.CultureInfo.InvariantCulture), "weekday", CompareMethod.Text) > 0 Or
                InStr(FormatText.ToLower(Globalization.CultureInfo.InvariantCulture), "week", CompareMethod.Text) > 0 Or
                InStr(FormatText.ToLower(Globalization.CultureInfo.InvariantCulture), "quarter", CompareMethod.Text) > 0 Then
                Dim IntValue As Double = 0
                ' Text such as "3" becomes 3.0 so that Format applies a numeric pattern. Text that
                ' does not parse is formatted as the original object.
                If Double.TryParse(Value.ToString, IntValue) Then
                    Result = Format(IntValue, FormatText)
                Else
                    Result = Format(Value, FormatText)
                End If
            Else
                Result = Format(Value, FormatText)
            End If
            Return Result
        End Function

        Public Sub ClearLegends()
            m_Legends.Clear()
        End Sub

        Public Sub Add(ByVal legend As Legend)
            m_Legends.Add(legend)
        End Sub

        Public Function Count() As Integer
            Return m_Legends.Count
        End Function

        ''' <summary>
        ''' An index at or past the end returns Nothing, which for this structure is a Legend with
        ''' empty fields. A negative index still throws.
        ''' </summary>
        Public Function GetLegend(ByVal index As Integer) As Legend
            If index < m_Legends.Count Then
                Return m_Legends(index)
            Else
                Return Nothing
            End If
        End Function

        Public Function IndexOf(ByVal legend As Legend) As Integer
            Return m_Legends.IndexOf(legend)
        End Function

        ''' <summary>
        ''' Linear search with Equals on the stored Value, returning the first match or -1.
        ''' Composite legends must be looked up by their joined string, such as "2023_3".
        ''' </summary>
        Public Function IndexOf(ByVal value As Object) As Integer
            For I As Integer = 0 To m_Legends.Count - 1
                If m_Legends(I).Value.Equals(value) Then
                    Return I
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Picks the longest String value or the largest Int32, Double or Single value. Both kinds
        ''' share MaxIndex, so whichever qualifies last wins. For example, "ab", 5, "abc" selects
        ''' "abc", while "abc", 5 selects 5. Numbers of zero or below never qualify, other types are
        ''' ignored, and "" is returned when nothing qualifies.
        ''' </summary>
        Public Function GetMaxValue() As Object
            Dim MaxLen As Integer = 0
            Dim MaxIndex As Integer = -1
            Dim MaxVal As Double = 0
            For I As Integer = 0 To m_Legends.Count - 1
                Dim Legend As Legend = m_Legends(I)
                Select Case Legend.Value.GetType.Name
                    Case "String"
                        If MaxLen < CType(Legend.Value, String).Length Then
                            MaxLen = CType(Legend.Value, String).Length
                            MaxIndex = I
                        End If
                    Case "Int32"
                        If MaxVal < CInt(Legend.Value) Then
                            MaxVal = CInt(Legend.Value)
                            MaxIndex = I
                        End If
                    Case "Double"
                        If MaxVal < CDbl(Legend.Value) Then
                            MaxVal = CDbl(Legend.Value)
                            MaxIndex = I
                        End If
                    Case "Single"
                        If MaxVal < CSng(Legend.Value) Then
                            MaxVal = CSng(Legend.Value)
                            MaxIndex = I
                        End If
                End Select
            Next
            If MaxIndex = -1 Then
                Return ""
            Else
                Return m_Legends(MaxIndex).Value
            End If
        End Function

        ''' <summary>
        ''' Uses the same selection as GetMaxValue and returns that legend's Caption. The choice
        ''' depends on the value's length or size, not on the caption's own length.
        ''' </summary>
        Public Function GetMaxCaption() As String
            Dim MaxLen As Integer = 0
            Dim MaxIndex As Integer = -1
            Dim MaxVal As Double = 0
            For I As Integer = 0 To m_Legends.Count - 1
                Dim Legend As Legend = m_Legends(I)
                Select Case Legend.Value.GetType.Name
                    Case "String"
                        If MaxLen < CType(Legend.Value, String).Length Then
                            MaxLen = CType(Legend.Value, String).Length
                            MaxIndex = I
                        End If
                    Case "Int32"
                        If MaxVal < CInt(Legend.Value) Then
                            MaxVal = CInt(Legend.Value)
                            MaxIndex = I
                        End If
                    Case "Double"
                        If MaxVal < CDbl(Legend.Value) Then
                            MaxVal = CDbl(Legend.Value)
                            MaxIndex = I
                        End If
                    Case "Single"
                        If MaxVal < CSng(Legend.Value) Then
                            MaxVal = CSng(Legend.Value)
                            MaxIndex = I
                        End If
                End Select
            Next
            If MaxIndex = -1 Then
                Return ""
            Else
                Return m_Legends(MaxIndex).Caption
            End If
        End Function

        ''' <summary>
        ''' A linear scan called once per row, so building the legends takes time that grows with
        ''' the square of the row count.
        ''' </summary>
        Private Function IsContainValue(ByVal value As Object) As Boolean
            For Each Legend As Legend In m_Legends
                If Legend.Value.Equals(value) Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region
#Region "Sort Methods"

        ''' <summary>
        ''' Rebuilds one sort type per column, aligned by index with Columns. Here the check for
        ''' "month" or "quarter" is an exact, case-sensitive match, unlike the substring test in
        ''' FormatCaptionValue.
        ''' </summary>
        Private Sub SetSortTypes(ByVal table As OblaTec.BW2Browser.Tools.Table, ByVal Columns As List(Of ChartSeries.Column))
            m_ValueSortTypes.Clear()

            For Each Column As ChartSeries.Column In Columns
                Dim Type As ChartAxes.AxisSort = ChartAxes.AxisSort.SortString
                Dim ColName As String = IIf(Column.TranslatedColumnName = "", Column.InternalName, Column.TranslatedColumnName).ToString
                If Column.ValueFormat = "month" Or Column.ValueFormat = "quarter" Then
                    Type = ChartAxes.AxisSort.SortInteger
                Else
                    Type = GetSortType(table.GetValue(0, ColName))
                End If
                m_ValueSortTypes.Add(Type)
            Next

        End Sub

        ''' <summary>
        ''' Any other runtime type falls back to string order. Two Double values 10 and 9 therefore
        ''' sort "10" before "9", because LegendSort compares their text.
        ''' </summary>
        Private Function GetSortType(ByVal Value As Object) As ChartAxes.AxisSort
            Select Case Value.GetType.Name
                Case "Int32", "Int16"
                    Return ChartAxes.AxisSort.SortInteger
                Case "DateTime", "Date"
                    Return ChartAxes.AxisSort.SortDate
                Case "String"
                    Return ChartAxes.AxisSort.SortString
                Case Else
                    Return ChartAxes.AxisSort.SortString
            End Select
        End Function

        ''' <summary>
        ''' Sorts the whole list by the first column, then for each later column sorts every
        ''' contiguous run of legends that share the same segments up to the column just before it.
        ''' Example: "2023_3", "2022_1", "2023_1" becomes "2022_1", "2023_3", "2023_1", then the
        ''' "2023" run (start 1, count 2) is sorted by the second segment.
        ''' </summary>
        Private Sub SortNodes(ByVal Columns As List(Of ChartSeries.Column))
            ' List.Sort is not stable, so legends with equal first segments come out in no fixed
            ' order. The loop below orders each such group by the next column.
            m_Legends.Sort(New LegendSort(0, m_ValueSortTypes(0), Columns(0).SortType))
            For ColIndex As Integer = 1 To Columns.Count - 1
                ' For column ColIndex, legends are grouped by their first ColIndex segments. With
                ' ColIndex 2, for example, the groups look like "2023_3".
                Dim DistinctKeysList As ArrayList = GetDistinctValueList(ColIndex - 1)
                For Each Value As Object In DistinctKeysList
                    Dim StartIndex As New ArrayList
                    Dim CountIndex As New ArrayList
                    ' New lists are made for each prefix. Each run they record is then sorted only
                    ' within its own range, on the segment at ColIndex.
                    GetIndexRange(Value, ColIndex - 1, StartIndex, CountIndex)
                    For I As Integer = 0 To StartIndex.Count - 1
                        m_Legends.Sort(StartIndex(I), CountIndex(I), New LegendSort(ColIndex, m_ValueSortTypes(ColIndex), Columns(ColIndex).SortType))
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Returns the distinct prefixes made of the first ColumnIndex+1 segments, in order of
        ''' first appearance. With ColumnIndex 0, the values "2022_1", "2023_3" and "2023_1" give
        ''' "2022" and "2023".
        ''' </summary>
        Private Function GetDistinctValueList(ByVal ColumnIndex As Integer) As ArrayList
            Dim Result As New ArrayList
            For Each Legend As Legend In m_Legends
                Dim Vals() As String = Legend.Value.ToString.Split(CChar("_"))
                Dim Val As String = String.Join("_", Vals, 0, ColumnIndex + 1)
                If Not Result.Contains(Val) Then
                    Result.Add(Val)
                End If
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Records each maximal contiguous run of legends whose segments up to ColumnIndex equal
        ''' Value, as parallel start and count lists. Only the list order is used, so it relies on
        ''' the previous sort having grouped equal segments.
        ''' </summary>
        Private Sub GetIndexRange(ByVal Value As Object, ByVal ColumnIndex As Integer, ByRef StartIndex As ArrayList, ByRef CountIndex As ArrayList)
            ' A start of -1 means no run is open, and rangeCount counts the legends in the open
            ' run.
            Dim start As Integer = -1
            Dim rangeCount As Integer = 0
            For I As Integer = 0 To m_Legends.Count - 1
                Dim Vals() As String = m_Legends(I).Value.ToString.Split(CChar("_"))
                Dim Val As String = String.Join("_", Vals, 0, ColumnIndex + 1)
                If Value.Equals(Val) Then
                    If start = -1 Then
                        start = I
                    End If
                    rangeCount += 1
                ElseIf start <> -1 Then
                    StartIndex.Add(start)
                    CountIndex.Add(rangeCount)
                    start = -1
                    rangeCount = 0
                End If
                ' A run that reaches the last legend has no non-matching legend after it, so it is
                ' closed here.
                If I = m_Legends.Count - 1 AndAlso start <> -1 Then
                    ' The run is recorded only if its start is not in StartIndex already.
                    If Not StartIndex.IndexOf(start) <> -1 Then
                        StartIndex.Add(start)
                        CountIndex.Add(rangeCount)
                    End If
                End If
            Next
        End Sub

#End Region

    End Class
#Region "Legend Sort Class"
    ''' <summary>
    ''' Compares two legends on one "_" segment of their Value's text. Both values must have more
    ''' than Position segments. The segment is read as text, a date or an integer, depending on the
    ''' sort type.
    ''' </summary>
    Public Class LegendSort
        Implements IComparer(Of Legend)
        Private m_ValueSortType As ChartAxes.AxisSort
        Private m_Position As Integer
        ''' <summary>
        ''' The multiplier is 1 for ascending order and -1 for Descending, which reverses every
        ''' non-zero result.
        ''' </summary>
        Private m_NoType As Integer = 1

        Public Sub New(ByVal Position As Integer, ByVal ValueSortType As ChartAxes.AxisSort, ByVal Type As ChartRender.SortType)
            m_Position = Position
            m_ValueSortType = ValueSortType
            If Type = ChartRender.SortType.Descending Then
                m_NoType = -1
            End If
        End Sub

        Public Function Compare(ByVal x As Legend, ByVal y As Legend) As Integer Implements IComparer(Of Legend).Compare
            Dim ValueX() As String = x.Value.ToString.Split(CChar("_"))
            Dim ValueY() As String = y.Value.ToString.Split(CChar("_"))
            Dim X_Value As String = ValueX(m_Position)
            Dim Y_Value As String = ValueY(m_Position)
            Select Case m_ValueSortType
                Case ChartAxes.AxisSort.SortString
                    Return X_Value.CompareTo(Y_Value) * m_NoType
                Case ChartAxes.AxisSort.SortDate
                    ' CDate parses the segment text in the current culture.
                    Return Date.Compare(CDate(X_Value), CDate(Y_Value)) * m_NoType
                Case ChartAxes.AxisSort.SortInteger
                    ' Month numbers compare as numbers here, so "9" comes before "10", whereas
                    ' string order would put "10" first.
                    Dim FirstVal As Integer = CInt(X_Value)
                    Dim SecondVal As Integer = CInt(Y_Value)
                    If FirstVal > SecondVal Then
                        Return 1 * m_NoType
                    ElseIf FirstVal < SecondVal Then
                        Return -1 * m_NoType
                    ElseIf FirstVal = SecondVal Then
                        Return 0
                    End If
            End Select
            ' Reached only for a sort type not handled above, so all such legends compare as
            ' equal.
            Return 0
        End Function
    End Class
#End Region
#Region "Legend Struct"
    ''' <summary>
    ''' Caption is the display text, and Value is what deduplication and sorting use: a single raw
    ''' value or a "_"-joined string. Keys holds the internal-column value, or an ArrayList of them
    ''' for composite legends.
    ''' </summary>
    Public Structure Legend
        Public Caption As String
        Public Value As Object
        Public Keys As Object
    End Structure
#End Region
End Class
