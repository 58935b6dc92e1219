' Models a chart's data series and turns the rows of each serie's table into positioned nodes for
' bar, stacked bar, area, line, pie and donut drawing. It also provides the hit tests that map a
' point back to a serie or node. ChartSeries owns the ordered Serie list, tracks which serie is
' selected, and derives axis maxima and the widest value format across series. Each Serie holds
' its category, value-axis (legend) and data columns, builds legends from its table with
' InitLegends, and then fills its node list from axes whose node positions are already laid out.
' The side-by-side variants pass a running slot counter and a list of stack tops from one serie to
' the next, so several series share one category slot.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Prompt
Imports OblaTec.BW2Global.Drawings
Imports System.Drawing
Imports OblaTec.BW2Browser.Tools.Util
''' <summary>
''' Container for the chart's series in insertion order. Positions in this list are the serie
''' indexes used by IsContains, GetVisibleSeries and GetIndexRenderTextSeries, so reordering
''' m_Series changes what those indexes refer to.
''' </summary>
Public Class ChartSeries

    Private m_SerieNames As Hashtable
    Private m_Series As List(Of Serie)
    Private m_Sort As SerieSort
    ''' <summary>
    ''' Combined text mode over all series, built by SetBarRenderTxtType and read by
    ''' SetFormatMaxValue. Neither method resets it, so it only moves from None toward Value,
    ''' LegendValue or Mix.
    ''' </summary>
    Private m_RenderTxtType As ListRenderText = ListRenderText.None
    ''' <summary>
    ''' Value format used to label the axis maximum. The Max methods set it to the format of the
    ''' serie that produced the largest value. The Sum methods set it through SetFormatMaxValue.
    ''' </summary>
    Private m_FormatMaxVal As String = ""

    Public Sub New()
        m_Series = New List(Of Serie)
        m_Sort = SerieSort.IndexAsc
    End Sub

    ''' <summary>
    ''' Returns the first position whose SerieName matches exactly, using ordinal, case-sensitive
    ''' String.Equals, or -1 if none does. IsContains(String) scans from the end instead, so it
    ''' returns the last match when names repeat.
    ''' </summary>
    Public Function IndexOf(SerieName As String) As Integer
        For i As Integer = 0 To m_Series.Count - 1
            If Me(i).SerieName.Equals(SerieName) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Forces the new serie's Selected flag whatever the caller set. It becomes True only when no
    ''' serie already in the list is selected, so the first serie added is selected and later ones
    ''' are added unselected.
    ''' </summary>
    Public Sub Add(Serie As Serie)
        Dim IsFreeSerie As Boolean = True
        For Each mySerie In m_Series
            If mySerie.Selected Then
                IsFreeSerie = False
                Exit For
            End If
        Next
        Serie.Selected = IsFreeSerie
        m_Series.Add(Serie)
    End Sub

    ''' <summary>
    ''' Folds every serie's BarTextRender into m_RenderTxtType. Series with None are ignored, and
    ''' the first Value or LegendValue seen sets the mode. A later serie with the other mode turns
    ''' it into Mix and ends the scan. Example: LegendValue, None, Value gives LegendValue and then
    ''' Mix. The field starts from its current value, so an earlier result carries over into a new
    ''' call.
    ''' </summary>
    Public Sub SetBarRenderTxtType()
        For Each Serie As Serie In m_Series
            If Serie.BarTextRender = BarRenderText.None Then Continue For
            Select Case m_RenderTxtType
                Case ListRenderText.None
                    If Serie.BarTextRender = BarRenderText.Value Then
                        m_RenderTxtType = ListRenderText.Value
                    ElseIf Serie.BarTextRender = BarRenderText.LegendValue Then
                        m_RenderTxtType = ListRenderText.LegendValue
                    End If
                Case ListRenderText.LegendValue
                    If Serie.BarTextRender = BarRenderText.Value Then
                        m_RenderTxtType = ListRenderText.Mix
                        Exit For
                    End If
                Case ListRenderText.Value
                    If Serie.BarTextRender = BarRenderText.LegendValue Then
                        m_RenderTxtType = ListRenderText.Mix
                        Exit For
                    End If
            End Select
        Next
    End Sub

    Public Function Count() As Integer
        Return m_Series.Count
    End Function

    ''' <summary>
    ''' Makes the given serie the only selected one. Serie has no Equals override, so matching is by
    ''' object identity. A different Serie object with the same name does not match, and every serie
    ''' is left unselected.
    ''' </summary>
    Public Sub SelectSerie(Serie As Serie)
        For Each mySerie As Serie In m_Series
            If mySerie.Equals(Serie) Then
                mySerie.Selected = True
            Else
                mySerie.Selected = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the flag of the matching serie and then selects the first serie, even when the first
    ''' serie was the one passed in. Me(0) requires the list to hold at least one serie.
    ''' </summary>
    Public Sub UnselectSerie(Serie As Serie)
        For Each mySerie As Serie In m_Series
            If mySerie.Equals(Serie) Then mySerie.Selected = False
        Next
        Me(0).Selected = True
    End Sub

    ''' <summary>
    ''' Returns the indexes of visible series as boxed Integers, in list order, not the Serie
    ''' objects. Callers index back into this collection with them.
    ''' </summary>
    Public Function GetVisibleSeries() As ArrayList
        Dim VisibleSeries As New ArrayList
        For i As Integer = 0 To m_Series.Count - 1
            If Me(i).Visible Then VisibleSeries.Add(i)
        Next

        Return VisibleSeries
    End Function

    ''' <summary>
    ''' Returns the first serie whose Selected flag is set, or Nothing when none is.
    ''' </summary>
    Public Function GetSelectedSerie() As Serie
        For Each mySerie As Serie In m_Series
            If mySerie.Selected Then Return mySerie
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Largest per-serie maximum across all series. The result never drops below 0. m_FormatMaxVal
    ''' takes the ValueFormat of the serie that set the maximum; if no serie's maximum is above 0,
    ''' the format from an earlier call stays.
    ''' </summary>
    Public Function GetInternalMaxValue() As Double
        Dim MaxValue As Double = 0
        Dim InternalMaxValue As Double
        For Each Serie As Serie In m_Series
            InternalMaxValue = Serie.GetInternalMaxValue
            If InternalMaxValue > MaxValue Then
                MaxValue = InternalMaxValue
                m_FormatMaxVal = Serie.ColumnData.ValueFormat
            End If
        Next

        Return MaxValue
    End Function

    ''' <summary>
    ''' Adds up every serie's own maximum, giving the height reached when series pile on each other.
    ''' Example: maxima 40, 25 and 10 give 75. The format is then chosen by SetFormatMaxValue, not
    ''' taken from the serie that contributed most.
    ''' </summary>
    Public Function GetInternalSumMaxValue() As Double
        Dim MaxValue As Double = 0
        Dim InternalMaxValue As Double
        For Each Serie As Serie In m_Series
            InternalMaxValue = Serie.GetInternalMaxValue
            MaxValue += InternalMaxValue
        Next
        SetFormatMaxValue()
        Return MaxValue
    End Function

    ''' <summary>
    ''' Time-scale counterpart of GetInternalMaxValue. On a Year scale each serie reports its
    ''' largest month total in SelectedDate's year. On other scales it reports its largest total
    ''' inside the selected day, week or month. The winning serie's ValueFormat is again kept in
    ''' m_FormatMaxVal.
    ''' </summary>
    Public Function GetInternalMaxByTime(SelectedDate As DateTime, TimeScaleType As ChartAxes.AxisXType, XAxis As ChartAxes.Axis) As Double
        Dim MaxValue As Double = 0
        Dim InternalValue As Double
        Dim IsStackedType As Boolean
        Select Case TimeScaleType
            Case ChartAxes.AxisXType.Year
                For Each Serie As Serie In m_Series
                    IsStackedType = False
                    If Serie.Type = ChartRender.ChartType.StackedBar Then IsStackedType = True
                    InternalValue = Serie.GetInternalMaxByYear(SelectedDate.Year, XAxis, IsStackedType)
                    If InternalValue > MaxValue Then
                        MaxValue = InternalValue
                        m_FormatMaxVal = Serie.ColumnData.ValueFormat
                    End If
                Next
            Case Else
                For Each Serie As Serie In m_Series
                    ' Every chart type falls into Case Else here, so all series use the same
                    ' per-period maximum.
                    Select Case Serie.Type

                        Case Else
                            InternalValue = Serie.GetInternalMaxByTime(SelectedDate, TimeScaleType, XAxis)
                            If InternalValue > MaxValue Then
                                MaxValue = InternalValue
                                m_FormatMaxVal = Serie.ColumnData.ValueFormat
                            End If
                    End Select

                Next
        End Select

        Return MaxValue
    End Function

    ''' <summary>
    ''' Stacked counterpart of GetInternalMaxByTime: the per-period maxima of all series are added
    ''' rather than compared. The format comes from SetFormatMaxValue.
    ''' </summary>
    Public Function GetInternalSumMaxByTime(SelectedDate As DateTime, TimeScaleType As ChartAxes.AxisXType, XAxis As ChartAxes.Axis) As Double
        Dim MaxValue As Double = 0
        Dim InternalValue As Double
        Dim IsStackedType As Boolean
        Select Case TimeScaleType
            Case ChartAxes.AxisXType.Year
                For Each Serie As Serie In m_Series
                    IsStackedType = False
                    If Serie.Type = ChartRender.ChartType.StackedBar Then IsStackedType = True
                    InternalValue = Serie.GetInternalMaxByYear(SelectedDate.Year, XAxis, IsStackedType)
                    MaxValue += InternalValue
                Next
            Case Else
                For Each Serie As Serie In m_Series
                    InternalValue = Serie.GetInternalMaxByTime(SelectedDate, TimeScaleType, XAxis)
                    MaxValue += InternalValue
                Next
        End Select
        SetFormatMaxValue()
        Return MaxValue

    End Function

    ''' <summary>
    ''' With no bar text, or legend-only text, no value format is needed, so it is cleared. When
    ''' values are drawn, it keeps the longest ValueFormat among the series returned by
    ''' GetIndexRenderTextSeries. m_FormatMaxVal is not cleared first, so a longer format left from
    ''' an earlier call survives. Example: current "0.0" with candidates "0" and "#,##0.00" ends as
    ''' "#,##0.00".
    ''' </summary>
    Private Sub SetFormatMaxValue()
        Select Case m_RenderTxtType
            Case ListRenderText.LegendValue, ListRenderText.None
                m_FormatMaxVal = ""
                Return

            Case ListRenderText.Value, ListRenderText.Mix
                Dim RenderTxtSeries = Me.GetIndexRenderTextSeries()
                Dim Index As Integer
                Dim Serie As Serie
                For Each SerieIndex In RenderTxtSeries
                    Index = CInt(SerieIndex)
                    Serie = Me(Index)
                    ' Length is the only measure, so between two formats of equal length the one
                    ' already held stays.
                    If Serie.ColumnData.ValueFormat.Length > m_FormatMaxVal.Length Then
                        m_FormatMaxVal = Serie.ColumnData.ValueFormat
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Lists the indexes of series whose text is drawn over the bar. A serie qualifies only if its
    ''' Type is Bar or StackedBar, its BarTextRender is not None, and its TextPosition is Over.
    ''' Series using the default Inside position are left out.
    ''' </summary>
    Public Function GetIndexRenderTextSeries() As ArrayList
        Dim Indexes As New ArrayList
        Dim Serie As Serie
        For i As Integer = 0 To m_Series.Count - 1
            Serie = Me(i)
            If Serie.Type = ChartRender.ChartType.Bar Or Serie.Type = ChartRender.ChartType.StackedBar Then
                If Serie.BarTextRender <> BarRenderText.None Then
                    If Serie.TextPosition = TextPosition.Over Then
                        Indexes.Add(i)
                    End If
                End If
            End If
        Next
        Return Indexes
    End Function

    ''' <summary>
    ''' Only the serie at SerieIndex is tested: the loop visits every index but acts only when i
    ''' equals SerieIndex. The result is SerieIndex when that serie contains the point, and -1
    ''' otherwise, including when SerieIndex is out of range.
    ''' </summary>
    Public Function IsContains(X As Integer, Y As Integer, YAxis As ChartAxes.Axis, SerieIndex As Integer) As Integer
        For i As Integer = m_Series.Count - 1 To 0 Step -1
            Dim Serie As Serie = Me(i)
            If i = SerieIndex Then
                If Serie.IsContains(X, Y, YAxis) Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same match as IndexOf, but it scans from the last serie down, so with duplicate names it
    ''' returns the highest index.
    ''' </summary>
    Public Function IsContains(SerieName As String) As Integer
        For i As Integer = m_Series.Count - 1 To 0 Step -1
            If Me(i).SerieName.Equals(SerieName) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the longest text, in characters, among each serie's Legend.GetMaxValue. With no
    ''' series it returns the empty string, and ties keep the earlier serie.
    ''' </summary>
    Public Function GetMaxLegendText() As String
        Dim Str As String = ""
        Dim Value As String
        For Each Serie In m_Series
            Value = Serie.Legend.GetMaxValue.ToString
            If Str.Length < Value.Length Then Str = Value
        Next

        Return Str
    End Function

    Public Sub ClearSeries()
        m_Series.Clear()
    End Sub

    ''' <summary>
    ''' Counts legend entries across series, counting a serie with an empty legend as 1. Example:
    ''' legend counts 3, 0 and 2 give 6.
    ''' </summary>
    Public Function CountLegends() As Integer
        Dim Count As Integer
        Dim TotalCount As Integer = 0
        For Each Serie In m_Series
            Count = Serie.Legend.Count
            If Count = 0 Then Count = 1
            TotalCount += Count
        Next
        Return TotalCount
    End Function

    ''' <summary>
    ''' Exposes the live internal list. Changes made through it, such as sorting with SeriesSort,
    ''' change serie indexes everywhere in this class.
    ''' </summary>
    Public ReadOnly Property SerieList As List(Of Serie)
        Get
            Return m_Series
        End Get
    End Property

    ''' <summary>
    ''' Default indexer, so Me(i) inside this class returns the serie at position i. An index
    ''' outside 0 to Count-1 throws.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As Serie
        Get
            Return m_Series.Item(Index)
        End Get
    End Property

    Public ReadOnly Property RenderTextType() As ListRenderText
        Get
            Return m_RenderTxtType
        End Get
    End Property

    Public ReadOnly Property FormatMaxValue() As String
        Get
            Return m_FormatMaxVal
        End Get
    End Property

    ''' <summary>
    ''' One chart serie: its table, the columns acting as category axis, legend (value axis) and
    ''' data, its drawing options, and the nodes computed from the table for the current axes. Each
    ''' CreateNodes method rebuilds the node list from scratch. The hit tests read those nodes
    ''' together with the geometry fields set during layout.
    ''' </summary>
    Public Class Serie
        ''' <summary>
        ''' Compared by SeriesSort when ordering series.
        ''' </summary>
        Private m_Index As Integer
        Private m_Name As String
        Private m_Caption As String
        Private m_IndexType As SerieIndex
        Private m_IsVisible As Boolean
        Private m_IsSelected As Boolean
        Private m_Type As ChartRender.ChartType
        ''' <summary>
        ''' Bar label mode. The default None keeps the serie out of SetBarRenderTxtType and
        ''' GetIndexRenderTextSeries.
        ''' </summary>
        Private m_BarTxtRender As BarRenderText = BarRenderText.None
        Private m_TextRenderDirection As ChartAxes.AxisTextDirection
        ''' <summary>
        ''' Labels default to Inside the bar; only Over puts the serie into
        ''' GetIndexRenderTextSeries.
        ''' </summary>
        Private m_TextPosition As TextPosition = TextPosition.Inside
        ''' <summary>
        ''' Computed nodes, cleared at the start of every CreateNodes call. The load method for the
        ''' chart type decides which category and legend pairs get a node.
        ''' </summary>
        Private m_Nodes As List(Of SerieNode)
        Private m_TblData As Tools.Table
        Private m_SerieLegend As ChartLegend.SerieLegend
        Private m_ShowLegend As Boolean = True
        Private m_SQLSelect As String = ""
        Private m_SQLFilter As String = ""
        ''' <summary>
        ''' Category columns form the category key, value-axis columns are joined into the legend
        ''' key, and the single data column holds the numbers summed into nodes.
        ''' </summary>
        Private m_ColCatAxis As List(Of Column)
        Private m_ColValueAxis As List(Of Column)
        Private m_ColData As Column
        Private m_Pallete As ChartRender.Colors.Type
        ''' <summary>
        ''' Width of one spacing unit in a category slot: bars are four units wide with one unit
        ''' between them. Set by CalculateSeriePosition or CalcSerPos_NextTo.
        ''' </summary>
        Private m_SerieSpace As Single = 0
        ''' <summary>
        ''' Drawn bar width of four spacing units. The hit tests also use it as a bar rectangle's
        ''' width and as a donut ring's thickness.
        ''' </summary>
        Private m_SerieWidth As Single = 0
        ''' <summary>
        ''' Extra horizontal shift added to the X of every non-stacked bar in LoadBarNodes and
        ''' LoadBarNodes_Year.
        ''' </summary>
        Private m_PriorityOffset As Single = 0
        Private m_Transparency As Integer = 100

        'Pie & Donut
        Private m_CircleAxis As ChartAxes.Axis
        ''' <summary>
        ''' Centre of the pie or donut, the origin of every angle and distance test.
        ''' </summary>
        Private m_IPoint As PointF
        ''' <summary>
        ''' Outer radius; the hit tests reject points farther than this from m_IPoint.
        ''' </summary>
        Private m_Radius As Single
        ''' <summary>
        ''' Diameter of the donut hole. IsPieContains and the ring search halve it to get the inner
        ''' radius.
        ''' </summary>
        Private m_CenterWidth As Single
        Private m_LineWidth As Single = 1
        ''' <summary>
        ''' Regions drawn for Area and Line series, indexed by legend position and filled through
        ''' the SerieRegion property.
        ''' </summary>
        Private m_Regions As ArrayList
        ''' <summary>
        ''' Creates empty collections and a blank table and legend, so the column and legend methods
        ''' can run before data is assigned. The data column stays Nothing until AddColumnData is
        ''' called.
        ''' </summary>
        Public Sub New(Name As String)
            m_Name = Name
            m_Nodes = New List(Of SerieNode)
            m_SerieLegend = New ChartLegend.SerieLegend
            m_TblData = New Tools.Table
            m_Regions = New ArrayList
            m_ColCatAxis = New List(Of Column)
            m_ColValueAxis = New List(Of Column)
            m_SQLSelect = ""
        End Sub

        Public Property GroupIndex As Integer
            Get
                Return m_Index
            End Get
            Set(value As Integer)
                m_Index = value
            End Set
        End Property

        Public Property GroupIndexType As SerieIndex
            Get
                Return m_IndexType
            End Get
            Set(value As SerieIndex)
                m_IndexType = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_IsVisible
            End Get
            Set(value As Boolean)
                m_IsVisible = value
            End Set
        End Property

        Public Property Selected As Boolean
            Get
                Return m_IsSelected
            End Get
            Set(value As Boolean)
                m_IsSelected = value
            End Set
        End Property

        Public ReadOnly Property SerieName As String
            Get
                Return m_Name
            End Get
        End Property

        Public Property SerieCaptionName As String
            Get
                Return m_Caption
            End Get
            Set(value As String)
                m_Caption = value
            End Set
        End Property

        Public Property Type() As ChartRender.ChartType
            Get
                Return m_Type
            End Get
            Set(value As ChartRender.ChartType)
                m_Type = value
            End Set
        End Property

        Public Property BarTextRender() As BarRenderText
            Get
                Return m_BarTxtRender
            End Get
            Set(value As BarRenderText)
                m_BarTxtRender = value
            End Set
        End Property

        Public Property TextRenderDirection() As ChartAxes.AxisTextDirection
            Get
                Return m_TextRenderDirection
            End Get
            Set(value As ChartAxes.AxisTextDirection)
                m_TextRenderDirection = value
            End Set
        End Property

        Public Property TextPosition() As TextPosition
            Get
                Return m_TextPosition
            End Get
            Set(value As TextPosition)
                m_TextPosition = value
            End Set
        End Property

        Public Property SQLSelect() As String
            Get
                Return m_SQLSelect
            End Get
            Set(value As String)
                m_SQLSelect = value
            End Set
        End Property

        Public ReadOnly Property ColumnCategoryAxis() As List(Of Column)
            Get
                Return m_ColCatAxis
            End Get
        End Property

        Public ReadOnly Property ColumnData() As Column
            Get
                Return m_ColData
            End Get
        End Property

        Public ReadOnly Property ColumnValueAxis() As List(Of Column)
            Get
                Return m_ColValueAxis
            End Get
        End Property

        Public Property ColorPallette() As ChartRender.Colors.Type
            Get
                Return m_Pallete
            End Get
            Set(value As ChartRender.Colors.Type)
                m_Pallete = value
            End Set
        End Property

        Public Property Transparency() As Integer
            Get
                Return m_Transparency
            End Get
            Set(value As Integer)
                m_Transparency = value
            End Set
        End Property

        Public Property SerieSpace As Single
            Get
                Return m_SerieSpace
            End Get
            Set(value As Single)
                m_SerieSpace = value
            End Set
        End Property

        Public Property SerieWidth As Single
            Get
                Return m_SerieWidth
            End Get
            Set(value As Single)
                m_SerieWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Default property of Serie, so Me(i) in this class means a region, not a node. Reading
        ''' past the end gives Nothing. Writing past the end appends rather than placing at the
        ''' index: on an empty list, setting index 3 stores the region at position 0. Regions must
        ''' therefore be written in order 0, 1, 2 and so on.
        ''' </summary>
        Default Public Property SerieRegion(SerieIndex As Integer) As Region
            Get
                If SerieIndex >= m_Regions.Count Then
                    Return Nothing
                Else
                    Return m_Regions(SerieIndex)
                End If
            End Get
            Set(value As Region)
                If SerieIndex >= m_Regions.Count Then
                    m_Regions.Add(value)
                Else
                    m_Regions(SerieIndex) = value
                End If
            End Set
        End Property

        Public Property SerieOffsetPriority() As Single
            Get
                Return m_PriorityOffset
            End Get
            Set(value As Single)
                m_PriorityOffset = value
            End Set
        End Property

        Public Property DataTable() As Tools.Table
            Get
                Return m_TblData
            End Get
            Set(value As Tools.Table)
                m_TblData = value
            End Set
        End Property

        Public ReadOnly Property Nodes() As List(Of SerieNode)
            Get
                Return m_Nodes
            End Get
        End Property

        ''' <summary>
        ''' Returns a node by position. It is not the default property, so code in this class must
        ''' call Item by name to reach a node.
        ''' </summary>
        Public ReadOnly Property Item(NodeIndex As Integer) As SerieNode
            Get
                Return m_Nodes.Item(NodeIndex)
            End Get
        End Property

        Public ReadOnly Property Legend() As ChartLegend.SerieLegend
            Get
                Return m_SerieLegend
            End Get
        End Property

        Public Property ShowLegend As Boolean
            Get
                Return m_ShowLegend
            End Get
            Set(value As Boolean)
                m_ShowLegend = value
            End Set
        End Property

        ' Pie & Donut Only
        Public Property CircleAxis() As ChartAxes.Axis
            Get
                Return m_CircleAxis
            End Get
            Set(value As ChartAxes.Axis)
                m_CircleAxis = value
            End Set
        End Property

        Public Property IPoint() As PointF
            Get
                Return m_IPoint
            End Get
            Set(value As PointF)
                m_IPoint = value
            End Set
        End Property

        Public Property Radius() As Single
            Get
                Return m_Radius
            End Get
            Set(value As Single)
                m_Radius = value
            End Set
        End Property

        Public Property SerieCenterWidth() As Single
            Get
                Return m_CenterWidth
            End Get
            Set(value As Single)
                m_CenterWidth = value
            End Set
        End Property

        Public Property LineWidth() As Single
            Get
                Return m_LineWidth
            End Get
            Set(value As Single)
                m_LineWidth = value
            End Set
        End Property
        ' Public function
        Public Sub SetDataType()
            For Each CCategoryCol As Column In m_ColCatAxis
                CCategoryCol.DataType = m_TblData.Columns.Column(CCategoryCol.InternalName).DataType
            Next

            For Each CValueCol As Column In m_ColValueAxis
                CValueCol.DataType = m_TblData.Columns.Column(CValueCol.InternalName).DataType
            Next

            If m_ColData IsNot Nothing Then m_ColData.DataType = m_TblData.Columns.Column(m_ColData.InternalName).DataType
        End Sub

        ''' <summary>
        ''' Adds a category column unless one with the same InternalName exists; in that case the
        ''' call does nothing and the earlier caption and formats stay. A non-empty TranslatedName
        ''' points later reads at the table column named "Trans_" plus that name instead of
        ''' InternalName.
        ''' </summary>
        Public Sub AddColumnCategoryAxis(CaptionName As String, InternalName As String, Optional TranslatedName As String = "", Optional TranslatedFormat As String = "", Optional ValueFormat As String = "", Optional SortType As ChartRender.SortType = ChartRender.SortType.Acsending)
            For Each mycolumn In m_ColCatAxis
                If mycolumn.InternalName.Equals(InternalName) Then Exit Sub
            Next
            Dim column As New Column(Column.ColumnType.CategoryAxis, CaptionName, InternalName, TranslatedName, TranslatedFormat)
            ' Reassigned through the property so the setter lowercases it with the invariant
            ' culture; the constructor stored the raw text.
            column.TranslatedFormat = TranslatedFormat

            If Not TranslatedName.Equals("") Then
                column.TranslatedColumnName = "Trans_" + TranslatedName
            End If

            column.ValueFormat = ValueFormat
            column.SortType = SortType
            m_ColCatAxis.Add(column)
        End Sub

        ''' <summary>
        ''' Same rules as AddColumnCategoryAxis, applied to the value-axis columns whose joined
        ''' cells form each row's legend key.
        ''' </summary>
        Public Sub AddColumnValueAxis(CaptionName As String, InternalName As String, Optional TranslatedName As String = "", Optional TranslatedFormat As String = "", Optional ValueFormat As String = "", Optional SortType As ChartRender.SortType = ChartRender.SortType.Acsending)
            For Each mycolumn In m_ColValueAxis
                If mycolumn.InternalName.Equals(InternalName) Then Exit Sub
            Next
            Dim column As New Column(Column.ColumnType.ValueAxis, CaptionName, InternalName, TranslatedName, TranslatedFormat)
            column.TranslatedFormat = TranslatedFormat

            If Not TranslatedName.Equals("") Then
                column.TranslatedColumnName = "Trans_" + TranslatedName
            End If

            column.ValueFormat = ValueFormat
            column.SortType = SortType
            m_ColValueAxis.Add(column)
        End Sub

        ''' <summary>
        ''' The first call creates the data column. Later calls replace only its InternalName and
        ''' keep the first caption. ValueFormat is always overwritten, so calling again without a
        ''' format clears it.
        ''' </summary>
        Public Sub AddColumnData(CaptionName As String, InternalName As String, Optional ValueFormat As String = "")
            If m_ColData Is Nothing Then
                m_ColData = New Column(Column.ColumnType.Data, CaptionName, InternalName)
            Else
                m_ColData.InternalName = InternalName
            End If

            m_ColData.ValueFormat = ValueFormat
        End Sub

        ''' <summary>
        ''' Builds the legend entries from the table and the value-axis columns. With no value-axis
        ''' columns the array is empty and no legends are created; the node loaders then work with a
        ''' single legend at index 0.
        ''' </summary>
        Public Sub InitLegends()

            ' An upper bound of Count - 1 gives an empty array when Count is 0, which is what the
            ' Length test below relies on.
            Dim LegendColumns(m_ColValueAxis.Count - 1) As String
            For i As Integer = 0 To m_ColValueAxis.Count - 1
                LegendColumns(i) = m_ColValueAxis(i).InternalName
            Next

            If LegendColumns.Length > 0 Then m_SerieLegend.CreateLegends(m_TblData, m_ColValueAxis)
        End Sub

        ''' <summary>
        ''' Rebuilds the nodes for a category axis that is not time-based: it clears them, sets the
        ''' bar spacing from the axis node length, and dispatches on chart type. LegendIndex and
        ''' CatIndex hold column counts, and the loaders only test them for zero, meaning no legend
        ''' or no category columns.
        ''' </summary>
        Public Sub CreateNodesNormal(CategoryAxis As ChartAxes.Axis, Optional ValueAxis As ChartAxes.Axis = Nothing)
            m_Nodes.Clear()
            ' Must run before loading, because the bar loaders read m_SerieSpace to place X.
            CalculateSeriePosition(CategoryAxis, m_SerieLegend)
            Dim LegendIndex As Integer = m_ColValueAxis.Count
            Dim CatIndex As Integer = m_ColCatAxis.Count
            Select Case m_Type

                Case ChartRender.ChartType.Area, ChartRender.ChartType.Bar, ChartRender.ChartType.Line
                    LoadBarNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis)

                Case ChartRender.ChartType.StackedBar
                    LoadStackedNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis, Nothing)

                Case ChartRender.ChartType.Pie
                    LoadPieNodes(CatIndex, LegendIndex)

                Case ChartRender.ChartType.Donut
                    LoadDonutNodes(CatIndex, LegendIndex)
            End Select
        End Sub

        ''' <summary>
        ''' Creates one node per category and legend pair for Bar, Area and Line. Rows whose
        ''' category is not on the axis are dropped, and rows sharing a pair are summed into one
        ''' node whose point is recomputed. X is the slot's left edge plus (SerieNoSpace + 5 ×
        ''' LegendIndex) spacing units. Y is the slot's base minus the scaled value.
        ''' </summary>
        Private Sub LoadBarNodes(CatIndex As Integer, LegendIndex As Integer, CategoryAxis As ChartAxes.Axis, ValueAxis As ChartAxes.Axis, Optional SerieNoSpace As Integer = 0)
            ' 0 means no offset was given. The first bar then starts one spacing unit into the
            ' slot, leaving a leading gap.
            If SerieNoSpace = 0 Then SerieNoSpace = 1
            'RowIndex = Value
            For i As Integer = 0 To m_TblData.RowCount - 1
                ' Zero is detected from the value's text, so only values whose ToString is exactly
                ' "0" or "0.0" are skipped.
                If m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0") Or m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0.0") Then
                    Continue For
                End If

                Dim Node As SerieNode
                Node = New SerieNode
                If CatIndex = 0 Then
                    Node.CategoryIndex = CatIndex
                Else
                    ' Category values are passed in reverse column order, the order
                    ' GetCategoryValues produces.
                    Node.CategoryIndex = CategoryAxis.IndexOf(GetCategoryValues(i))
                End If

                ' A -1 from the axis means the row's category is not shown, so the row is ignored.
                If Node.CategoryIndex = -1 Then Continue For

                If LegendIndex = 0 Then
                    Node.LegendIndex = LegendIndex
                Else
                    Node.LegendIndex = m_SerieLegend.IndexOf(GetLegendValues(i))
                End If


                ' Rows are merged by pair, so the node count depends on the number of distinct
                ' pairs, not on the row count.
                Dim NodeIndex As Integer = GetNodeIndex(Node.CategoryIndex, Node.LegendIndex)
                If NodeIndex > -1 Then
                    ' SerieNode is a Structure, so this is a copy. Writing it back at the end of
                    ' the branch is what updates the list.
                    Dim MyNode As SerieNode = m_Nodes(NodeIndex)
                    MyNode.Value = CDbl(MyNode.Value) + CDbl(m_TblData.GetValue(i, m_ColData.InternalName))
                    Dim CatNode As ChartAxes.Node = CategoryAxis.Node(MyNode.CategoryIndex)
                    ' Scales the value to pixels against the axis' node maximum. Example: value
                    ' 50, axis length 200 and maximum 100 give 100, so the bar top sits 100 pixels
                    ' above the category node's Y.
                    Dim Y As Single = CSng(MyNode.Value) * ValueAxis.Length / CSng(ValueAxis.GetYMaxNodeValue)
                    ' Each legend takes five units: four for the bar and one gap. Example: with
                    ' SerieNoSpace 1 and a unit of 6.25, legend 0 starts 6.25 from the slot's left
                    ' and legend 2 starts 68.75.
                    Dim MultiplySeries As Single = SerieNoSpace + (4 * MyNode.LegendIndex) + MyNode.LegendIndex
                    MyNode.DataPoint = New PointF(CatNode.Position.X + (m_SerieSpace * MultiplySeries) + m_PriorityOffset, CatNode.Position.Y - Y)
                    m_Nodes(NodeIndex) = MyNode
                Else
                    Node.Value = m_TblData.GetValue(i, m_ColData.InternalName)
                    Node.Visible = True

                    Dim CatNode As ChartAxes.Node = CategoryAxis.Node(Node.CategoryIndex)

                    Dim Y As Single = CSng(Node.Value) * ValueAxis.Length / CSng(ValueAxis.GetYMaxNodeValue)
                    Dim MultiplySeries As Single = SerieNoSpace + (4 * Node.LegendIndex) + Node.LegendIndex
                    Node.DataPoint = New PointF(CatNode.Position.X + (m_SerieSpace * MultiplySeries) + m_PriorityOffset, CatNode.Position.Y - Y)
                    m_Nodes.Add(Node)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds stacked segments. Legends are taken in order, and each non-zero row is placed on
        ''' top of whatever earlier legends, or earlier series through ArrYPos, already stacked in
        ''' that category. ListYPos holds the current top Y per category, starting at each category
        ''' node's Y. Each row lowers that top by its scaled value, and the node's DataPoint is the
        ''' new top. All segments share one X, one spacing unit into the slot.
        ''' </summary>
        Private Sub LoadStackedNodes(CatIndex As Integer, LegendIndex As Integer, CategoryAxis As ChartAxes.Axis, ValueAxis As ChartAxes.Axis, ByRef ArrYPos As ArrayList)
            Dim ListYPos As ArrayList
            If ArrYPos Is Nothing Then
                ListYPos = New ArrayList
                Dim CatNode As ChartAxes.Node
                For i As Integer = 0 To CategoryAxis.CountNodes - 1
                    CatNode = CategoryAxis.Node(i)
                    Dim FloatYPos As Single = CatNode.Position.Y
                    ListYPos.Add(FloatYPos)
                Next
            Else
                ' Uses the caller's list itself, so the tops left by this serie carry over to the
                ' next serie stacked in the same chart.
                ListYPos = ArrYPos
            End If

            Dim LegendLen As Integer = 0
            ' With no value-axis columns, one pass runs with an empty legend value. With
            ' value-axis columns but no legends built, LegendLen is -1 and no segments are made.
            If LegendIndex = 0 Then
                LegendLen = LegendIndex
            Else
                LegendLen = m_SerieLegend.Count - 1
            End If

            Dim ListData As ArrayList
            Dim LegendValue As String
            For j As Integer = 0 To LegendLen
                LegendValue = ""
                If m_SerieLegend.Count > 0 Then LegendValue = m_SerieLegend.GetLegend(j).Value.ToString
                ListData = GetRowIndexByLegend(LegendValue, False)

                'RowIndex = Value
                For Each i As Integer In ListData
                    Dim Node As SerieNode
                    Node = New SerieNode
                    If CatIndex = 0 Then
                        Node.CategoryIndex = CatIndex
                    Else
                        Node.CategoryIndex = CategoryAxis.IndexOf(GetCategoryValues(i))
                    End If

                    If Node.CategoryIndex = -1 Then Continue For
                    Node.LegendIndex = j

                    Dim NodeIndex As Integer = GetNodeIndex(Node.CategoryIndex, Node.LegendIndex)
                    If NodeIndex > -1 Then
                        Dim MyNode As SerieNode = m_Nodes(NodeIndex)
                        Dim MyFactorValue As Double = CDbl(m_TblData.GetValue(i, m_ColData.InternalName))
                        MyNode.Value = CDbl(MyNode.Value) + MyFactorValue
                        Dim CatNode As ChartAxes.Node = CategoryAxis.Node(MyNode.CategoryIndex)

                        ' Raises the stack by this row's own value, not the node total, so merged
                        ' rows keep stacking upward. Example: base Y 300, axis length 200, maximum
                        ' 100: a row of 20 moves the top to 260, and a following row of 30 moves
                        ' it to 200. Heights use GetMaxValue here, whereas LoadBarNodes uses
                        ' GetYMaxNodeValue.
                        Dim Y As Single = CSng(MyFactorValue * ValueAxis.Length / CSng(ValueAxis.GetMaxValue))
                        ListYPos(MyNode.CategoryIndex) = CSng(ListYPos(MyNode.CategoryIndex)) - Y
                        MyNode.DataPoint = New PointF(CatNode.Position.X + m_SerieSpace, CSng(ListYPos(MyNode.CategoryIndex)))

                        m_Nodes(NodeIndex) = MyNode
                    Else
                        Node.Value = m_TblData.GetValue(i, m_ColData.InternalName)
                        Node.Visible = True

                        Dim CatNode As ChartAxes.Node = CategoryAxis.Node(Node.CategoryIndex)
                        Dim Y As Single = CSng(Node.Value) * ValueAxis.Length / CSng(ValueAxis.GetMaxValue)
                        ListYPos(Node.CategoryIndex) = CSng(ListYPos(Node.CategoryIndex)) - Y
                        Node.DataPoint = New PointF(CatNode.Position.X + m_SerieSpace, CSng(ListYPos(Node.CategoryIndex)))

                        m_Nodes.Add(Node)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds one pie per legend. Each pie starts at -90 degrees, which is twelve o'clock in
        ''' the clockwise-from-three-o'clock system TransformAngle uses. Each category gets a sweep
        ''' of 360 × its share of the legend total. Only the start angle is stored, so the hit test
        ''' recomputes sweeps the same way. Example: totals 10, 30 and 60 start at -90, -54 and 54,
        ''' with sweeps 36, 108 and 216.
        ''' </summary>
        Private Sub LoadPieNodes(CatIndex As Integer, LegendIndex As Integer, Optional IsTimeScale As Boolean = False)
            Dim LegLen As Integer = 0
            If LegendIndex = 0 Then
                LegLen = LegendIndex
            Else
                LegLen = m_SerieLegend.Count - 1
            End If


            Dim ListRowIndex As ArrayList
            Dim LegendValue As String
            Dim rowIndex As Integer
            Dim SumValueAtLegend As Double
            Dim StartAngle As Single
            Dim Node As SerieNode
            Dim AngleNode As Single
            For i As Integer = 0 To LegLen
                LegendValue = ""
                If m_SerieLegend.Count > 0 Then LegendValue = m_SerieLegend.GetLegend(i).Value.ToString

                ListRowIndex = New ArrayList
                SumValueAtLegend = 0
                ' The time-scale overloads additionally require the row's first category date to
                ' be on the circle axis.
                If IsTimeScale Then
                    ListRowIndex = GetRowIndexByLegend(LegendValue, m_CircleAxis, False)
                    SumValueAtLegend = GetSumValueByLegend(LegendValue, m_CircleAxis)
                Else
                    ListRowIndex = GetRowIndexByLegend(LegendValue, False)
                    SumValueAtLegend = GetSumValueByLegend(LegendValue)
                End If
                StartAngle = -90
                ' With no category columns, a single full-circle node carries the legend total.
                If CatIndex = 0 Then
                    Node = New SerieNode
                    Node.LegendIndex = i
                    Node.CategoryIndex = 0
                    Node.Value = SumValueAtLegend
                    Node.Visible = True
                    Node.StartAngle = StartAngle
                    AngleNode = 360
                    StartAngle += AngleNode

                    m_Nodes.Add(Node)
                Else
                    For j As Integer = 0 To m_CircleAxis.CountNodes - 1
                        '---------
                        rowIndex = -1
                        Dim SumValueAtCategory As Double = 0
                        For Each idx As Integer In ListRowIndex
                            Dim idxCat As Integer = m_CircleAxis.IndexOf(GetCategoryValues(idx))

                            ' rowIndex records the matching category index, which equals j here.
                            ' If it is still -1 afterwards, no row fell in this category and no
                            ' slice is made.
                            If idxCat = j Then
                                rowIndex = idxCat
                                SumValueAtCategory += CDbl(m_TblData.GetValue(idx, m_ColData.InternalName))
                            End If
                        Next
                        '---------
                        If rowIndex = -1 Then Continue For

                        Node = New SerieNode
                        Node.LegendIndex = i
                        Node.CategoryIndex = rowIndex
                        Node.Value = SumValueAtCategory
                        Node.Visible = True
                        Node.StartAngle = StartAngle
                        '---------
                        AngleNode = 360 * CSng(Node.Value) / CSng(SumValueAtLegend)
                        StartAngle += AngleNode
                        m_Nodes.Add(Node)
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds a donut with one ring per circle-axis category, or a single ring when there are
        ''' no category columns, and one slice per legend in each ring. Every ring starts at 270
        ''' degrees, the same twelve o'clock position as the pie's -90. Slices sweep 360 × their
        ''' share of the ring total.
        ''' </summary>
        Private Sub LoadDonutNodes(CatIndex As Integer, LegendIndex As Integer)
            Dim CatLen As Integer = 0
            If CatIndex > 0 Then CatLen = m_CircleAxis.CountNodes - 1

            Dim SumValueAtCategory As Double
            Dim AngleNode As Single
            For i As Integer = 0 To CatLen
                SumValueAtCategory = 0#
                ' Without category columns, the ring total is the whole table and each legend's
                ' slice is its legend total. No slices are made when there are no legends.
                If CatIndex = 0 Then
                    SumValueAtCategory = GetSumValue()

                    Dim ListRowIndex As ArrayList = New ArrayList
                    Dim StartAngle As Single = 270
                    Dim SumValueAtLegend As Double
                    For j As Integer = 0 To m_SerieLegend.Count - 1

                        SumValueAtLegend = GetSumValueByLegend(CStr(m_SerieLegend.GetLegend(j).Value))
                        Dim Node As SerieNode = New SerieNode
                        Node.CategoryIndex = i
                        Node.LegendIndex = j
                        Node.Value = SumValueAtLegend
                        Node.Visible = True
                        Node.StartAngle = StartAngle
                        AngleNode = 360 * CSng(Node.Value) / CSng(SumValueAtCategory)
                        StartAngle += AngleNode

                        m_Nodes.Add(Node)
                    Next
                Else

                    ' The circle-axis node's Value is read as the ArrayList of category values for
                    ' that ring. GetRowIndexByCategory and GetSumValueByCategory compare it in
                    ' reverse column order.
                    Dim ListCatValues As ArrayList = CType(m_CircleAxis.Node(i).Value, ArrayList)
                    SumValueAtCategory = GetSumValueByCategory(ListCatValues)
                    Dim ListRowIndex As ArrayList = GetRowIndexByCategory(ListCatValues, False)

                    Dim StartAngle As Single = 270
                    Dim SumValueAtLegend As Double
                    Dim rowIndex As Integer
                    Dim LegLen As Integer = 0
                    If LegendIndex = 0 Then
                        LegLen = LegendIndex
                    Else
                        LegLen = m_SerieLegend.Count - 1
                    End If

                    For j As Integer = 0 To LegLen
                        rowIndex = -1
                        SumValueAtLegend = 0
                        ' With no value-axis columns, only the data value of the first row in the
                        ' category is used. The start angle is not advanced, so the single slice
                        ' keeps 270.
                        If LegendIndex = 0 AndAlso ListRowIndex.Count > 0 Then
                            rowIndex = CInt(ListRowIndex(0))
                            SumValueAtLegend = CDbl(m_TblData.GetValue(rowIndex, m_ColData.InternalName))
                        Else
                            Dim ColLeg As ChartLegend.Legend = m_SerieLegend.GetLegend(j)

                            For Each RowIdx As Integer In ListRowIndex
                                Dim LegValue As String = GetLegendValues(RowIdx)
                                ' String.Equals(Object) matches only when the legend's Value is
                                ' itself a String with the same text.
                                If LegValue.Equals(ColLeg.Value) Then
                                    rowIndex = RowIdx
                                    SumValueAtLegend += CDbl(m_TblData.GetValue(rowIndex, m_ColData.InternalName))
                                End If
                            Next
                        End If

                        ' Legends with no rows in this ring get no slice, so a ring can hold fewer
                        ' nodes than there are legends.
                        If rowIndex = -1 Then Continue For

                        Dim Node As SerieNode = New SerieNode
                        Node.CategoryIndex = i
                        Node.LegendIndex = j
                        Node.Value = SumValueAtLegend
                        Node.Visible = True
                        Node.StartAngle = StartAngle

                        If LegendIndex <> 0 Then
                            AngleNode = 360 * CSng(Node.Value) / CSng(SumValueAtCategory)
                            StartAngle += AngleNode
                        End If

                        m_Nodes.Add(Node)
                    Next
                End If
            Next

        End Sub

        ''' <summary>
        ''' Linear search for the first node with this category and legend pair, or -1. The loaders
        ''' call it once per row to merge rows, so the cost grows with rows × nodes.
        ''' </summary>
        Private Function GetNodeIndex(CatIndex As Integer, LegIndex As Integer) As Integer
            For i As Integer = 0 To m_Nodes.Count - 1
                Dim Node As SerieNode = m_Nodes.Item(i)
                If CatIndex = Node.CategoryIndex AndAlso LegIndex = Node.LegendIndex Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Builds a row's legend key by joining its value-axis cells with "_", reading the
        ''' translated column when one is set. Example: cells "North" and "A" give "North_A". With
        ''' no value-axis columns the key is the empty string, which is why an empty legend value
        ''' selects every row.
        ''' </summary>
        Private Function GetLegendValues(rowIndex As Integer) As String
            Dim strBuilder As String = ""

            For j As Integer = 0 To m_ColValueAxis.Count - 1
                Dim col As Column = m_ColValueAxis(j)
                ' A column whose TranslatedColumnName was never set holds Nothing, and VB's =
                ' operator treats Nothing as equal to "", so InternalName is used.
                Dim ColName As String = IIf(col.TranslatedColumnName = "", col.InternalName, col.TranslatedColumnName).ToString
                strBuilder += CStr(m_TblData.GetValue(rowIndex, ColName))

                If j < m_ColValueAxis.Count - 1 Then strBuilder += "_"
            Next

            Return strBuilder
        End Function

        ''' <summary>
        ''' Returns the row's category cells from the last category column back to the first.
        ''' CategoryAxis.IndexOf and GetRowIndexByCategory both work with values in this reversed
        ''' order.
        ''' </summary>
        Private Function GetCategoryValues(rowIndex As Integer) As ArrayList
            Dim list As New ArrayList
            For k As Integer = m_ColCatAxis.Count - 1 To 0 Step -1
                Dim col As Column = m_ColCatAxis(k)
                Dim ColName As String = IIf(col.TranslatedColumnName = "", col.InternalName, col.TranslatedColumnName).ToString
                Dim value As Object = m_TblData.GetValue(rowIndex, ColName)

                list.Add(value)
            Next
            Return list
        End Function

        ''' <summary>
        ''' Divides a category slot into spacing units. Bar uses 5 units per legend plus a leading
        ''' gap, with bars 4 units wide: node length 100 with 3 legends gives a unit of 100/16 =
        ''' 6.25 and bars 25 wide. StackedBar uses 6 units, a 4-unit bar with one unit on each side.
        ''' Area and Line need no width.
        ''' </summary>
        Private Sub CalculateSeriePosition(Axis As ChartAxes.Axis, Legends As ChartLegend.SerieLegend)
            Select Case (m_Type)

                Case ChartRender.ChartType.Bar
                    Dim LegLen As Integer = 1
                    If Legends.Count > 0 Then LegLen = Legends.Count
                    m_SerieSpace = Axis.NodeLength / (4 * LegLen + LegLen + 1)
                    m_SerieWidth = m_SerieSpace * 4

                Case ChartRender.ChartType.StackedBar
                    m_SerieSpace = Axis.NodeLength / 6
                    m_SerieWidth = m_SerieSpace * 4

                Case ChartRender.ChartType.Area, ChartRender.ChartType.Line
                    m_SerieSpace = 0
                    m_SerieWidth = 0

                ' Pie and Donut leave m_SerieSpace and m_SerieWidth at whatever they already hold.
                ' The donut ring search uses m_SerieWidth as the ring thickness.
                Case ChartRender.ChartType.Donut
                Case ChartRender.ChartType.Pie
            End Select
        End Sub

        ''' <summary>
        ''' Returns the indexes of rows in the given legend, in table order. With no legends and an
        ''' empty value, every row qualifies. HasNullValue True keeps rows whose data text is "0" or
        ''' "0.0"; False drops them.
        ''' </summary>
        Private Function GetRowIndexByLegend(LegendValue As String, Optional HasNullValue As Boolean = True) As ArrayList
            Dim list As New ArrayList
            If m_SerieLegend.Count = 0 AndAlso LegendValue.Equals("") Then
                For i As Integer = 0 To m_TblData.RowCount - 1
                    If HasNullValue OrElse Not (m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0") Or m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0.0")) Then
                        list.Add(i)
                    End If
                Next
            Else
                For i As Integer = 0 To m_TblData.RowCount - 1

                    Dim LegValue As String = GetLegendValues(i)
                    If LegValue.Equals(LegendValue) Then
                        If HasNullValue OrElse Not (m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0") Or m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0.0")) Then
                            list.Add(i)
                        End If
                    End If
                Next
            End If
            Return list
        End Function

        ''' <summary>
        ''' Same as the other overload, except that in the legend branch a row is kept only if its
        ''' first category column, read with CDate, is a date on CircleAxis. The branch for no
        ''' legends applies no date filter.
        ''' </summary>
        Private Function GetRowIndexByLegend(LegendValue As String, CircleAxis As ChartAxes.Axis, Optional HasNullValue As Boolean = True) As ArrayList
            Dim List As New ArrayList
            If m_SerieLegend.Count = 0 AndAlso LegendValue.Equals("") Then
                For i As Integer = 0 To m_TblData.RowCount - 1
                    If HasNullValue OrElse Not (m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0") Or m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0.0")) Then
                        List.Add(i)
                    End If
                Next
            Else
                For i As Integer = 0 To m_TblData.RowCount - 1
                    Dim LegValue As String = GetLegendValues(i)
                    If LegValue.Equals(LegendValue) Then
                        If HasNullValue OrElse Not (m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0") Or m_TblData.GetValue(i, m_ColData.InternalName).ToString.Equals("0.0")) Then
                            ' The date is wrapped in a one-element list to match the list form
                            ' that CircleAxis.IndexOf takes.
                            Dim DateValue As DateTime = CDate(m_TblData.GetValue(i, m_ColCatAxis(0).InternalName))
                            Dim ListDate As New ArrayList
                            ListDate.Add(DateValue)
                            If CircleAxis.IndexOf(ListDate) > -1 Then List.Add(i)
                        End If

                    End If
                Next
            End If
            Return List
        End Function

        ''' <summary>
        ''' Totals the data column over rows whose legend key matches. Zero rows are included but
        ''' add nothing.
        ''' </summary>
        Private Function GetSumValueByLegend(LegendValue As String) As Double
            Dim Sum As Double = 0
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim LegValue As String = GetLegendValues(RowIndex)
                If LegValue.Equals(LegendValue) Then Sum += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
            Next
            Return Sum
        End Function

        ''' <summary>
        ''' Date-filtered total used by time-scale pies: a matching row must also have its first
        ''' category date on CircleAxis.
        ''' </summary>
        Private Function GetSumValueByLegend(LegendValue As String, CircleAxis As ChartAxes.Axis) As Double
            Dim Sum As Double = 0
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim LegValue As String = GetLegendValues(RowIndex)
                If LegValue.Equals(LegendValue) Then
                    Dim DateValue As DateTime = CDate(m_TblData.GetValue(RowIndex, m_ColCatAxis(0).InternalName))
                    Dim ListDate As New ArrayList
                    ListDate.Add(DateValue)
                    If CircleAxis.IndexOf(ListDate) > -1 Then
                        Sum += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
                    End If
                End If
            Next
            Return Sum
        End Function

        ''' <summary>
        ''' Returns rows whose every category cell equals the matching entry of CatValues. The index
        ''' n is walked from the end, so column 0 is compared with the last entry. Equality is
        ''' Object.Equals, so a boxed Integer 5 does not match a boxed Long 5. HasNullValue False
        ''' also drops zero rows.
        ''' </summary>
        Private Function GetRowIndexByCategory(CatValues As ArrayList, Optional HasNullValue As Boolean = True) As ArrayList
            Dim List As New ArrayList
            Dim CountValue As Integer
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim n As Integer = CatValues.Count - 1
                CountValue = 0
                For Each catColumn As Column In m_ColCatAxis
                    Dim ColName As String = IIf(catColumn.TranslatedColumnName = "", catColumn.InternalName, catColumn.TranslatedColumnName).ToString
                    If m_TblData.GetValue(RowIndex, ColName).Equals(CatValues(n)) Then CountValue += 1
                    n -= 1
                Next
                If HasNullValue OrElse Not (m_TblData.GetValue(RowIndex, m_ColData.InternalName).ToString.Equals("0") Or m_TblData.GetValue(RowIndex, m_ColData.InternalName).ToString.Equals("0.0")) Then
                    If CountValue = CatValues.Count Then List.Add(RowIndex)
                End If
            Next
            Return List
        End Function

        ''' <summary>
        ''' Totals the data column over rows matching CatValues, using the same reversed comparison
        ''' as GetRowIndexByCategory and without dropping zero rows.
        ''' </summary>
        Private Function GetSumValueByCategory(CatValues As ArrayList) As Double
            Dim Sum As Double = 0
            Dim CountValue As Integer
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim n As Integer = CatValues.Count - 1
                CountValue = 0
                For Each catColumn As Column In m_ColCatAxis
                    Dim ColName As String = IIf(catColumn.TranslatedColumnName = "", catColumn.InternalName, catColumn.TranslatedColumnName).ToString
                    If m_TblData.GetValue(RowIndex, ColName).Equals(CatValues(n)) Then CountValue += 1
                    n -= 1
                Next
                If CountValue = CatValues.Count Then Sum += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
            Next
            Return Sum
        End Function

        ''' <summary>
        ''' Total of the data column over the whole table; this is the ring total of a donut without
        ''' category columns.
        ''' </summary>
        Private Function GetSumValue() As Double
            Dim Sum As Double = 0
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Sum += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
            Next
            Return Sum
        End Function

        ''' <summary>
        ''' Rebuilds nodes for a time-based category axis. Day, Week, Month and WorkWeek scales
        ''' reuse the normal loaders, and pies are also filtered to dates on the circle axis. The
        ''' Year scale instead buckets rows into the twelve months of SelectedDate's year rather
        ''' than looking categories up on the axis.
        ''' </summary>
        Public Sub CreateNodesTimeScale(Chart As ChartControl, TimeScaleType As ChartAxes.AxisXType, SelectedDate As Date, CategoryAxis As ChartAxes.Axis, Optional ValueAxis As ChartAxes.Axis = Nothing, Optional JustResize As Boolean = True)
            m_Nodes.Clear()
            CalculateSeriePosition(CategoryAxis, m_SerieLegend)
            Dim LegendIndex As Integer = m_ColValueAxis.Count
            Dim CatIndex As Integer = m_ColCatAxis.Count

            Select Case TimeScaleType
                Case ChartAxes.AxisXType.Day, ChartAxes.AxisXType.Week, ChartAxes.AxisXType.Month, ChartAxes.AxisXType.WorkWeek
                    Select Case (m_Type)

                        Case ChartRender.ChartType.Area, ChartRender.ChartType.Bar, ChartRender.ChartType.Line
                            LoadBarNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis)

                        Case ChartRender.ChartType.StackedBar
                            LoadStackedNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis, Nothing)

                        Case ChartRender.ChartType.Pie
                            LoadPieNodes(CatIndex, LegendIndex, True)

                        Case ChartRender.ChartType.Donut
                            LoadDonutNodes(CatIndex, LegendIndex)
                    End Select


                Case ChartAxes.AxisXType.Year
                    Select Case m_Type
                        Case ChartRender.ChartType.Area, ChartRender.ChartType.Bar, ChartRender.ChartType.Line
                            LoadBarNodes_Year(SelectedDate, CategoryAxis, ValueAxis)

                        Case ChartRender.ChartType.StackedBar
                            LoadStackedNodes_Year(SelectedDate, CategoryAxis, ValueAxis, Nothing)

                        Case ChartRender.ChartType.Pie
                            LoadPieNodes_Year(SelectedDate)

                        Case ChartRender.ChartType.Donut
                            LoadDonutNodes_Year(SelectedDate)

                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' For each legend, sums the non-zero rows of SelectedDate's year into twelve month
        ''' buckets, reading the date from the first category column with CDate. It makes a bar node
        ''' for each month whose total is not 0. CategoryIndex is the month index 0-11, so
        ''' CategoryAxis.Node(i) stands for month i + 1. Placement matches LoadBarNodes, but heights
        ''' are scaled by GetMaxValue.
        ''' </summary>
        Private Sub LoadBarNodes_Year(SelectedDate As DateTime, CategoryAxis As ChartAxes.Axis, ValueAxis As ChartAxes.Axis, Optional SerieNoSpace As Integer = 0)
            Dim CountLeg As Integer = 0
            If SerieNoSpace = 0 Then SerieNoSpace = 1

            ' With no legends, one pass runs with an empty legend value, which selects all rows.
            If m_SerieLegend.Count > 0 Then CountLeg = m_SerieLegend.Count - 1
            For j As Integer = 0 To CountLeg
                Dim LegendValue As String = ""
                If m_SerieLegend.Count > 0 Then LegendValue = m_SerieLegend.GetLegend(j).Value.ToString
                Dim ListIndex As ArrayList = GetRowIndexByLegend(LegendValue, False)
                Dim MonthArray(11) As Double
                Dim DateValue As DateTime
                For Each i As Integer In ListIndex
                    DateValue = CDate(m_TblData.GetValue(i, m_ColCatAxis(0).InternalName))
                    If DateValue.Year = SelectedDate.Year Then
                        MonthArray(DateValue.Month - 1) += CDbl(m_TblData.GetValue(i, m_ColData.InternalName))
                    End If

                Next
                For i As Integer = 0 To 11
                    Dim YValue As Double = MonthArray(i)
                    ' Only months totalling exactly 0 are skipped, so a month with a negative
                    ' total still gets a node.
                    If YValue = 0 Then Continue For
                    Dim MyNode As New SerieNode
                    MyNode.CategoryIndex = i
                    MyNode.LegendIndex = j
                    MyNode.Value = YValue
                    MyNode.Visible = True

                    Dim CatNode As ChartAxes.Node = CategoryAxis.Node(MyNode.CategoryIndex)
                    Dim Y As Single = CSng(MyNode.Value) * ValueAxis.Length / CSng(ValueAxis.GetMaxValue)
                    Dim MultiplySeries As Single = SerieNoSpace + (4 * MyNode.LegendIndex) + MyNode.LegendIndex
                    MyNode.DataPoint = New PointF(CatNode.Position.X + (m_SerieSpace * MultiplySeries) + m_PriorityOffset, CatNode.Position.Y - Y)
                    m_Nodes.Add(MyNode)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Month-bucket version of LoadStackedNodes. Legends are stacked in order per month,
        ''' starting from each category node's Y or from an ArrYPos shared with earlier series. Each
        ''' month and legend pair is produced once, so no merging is needed.
        ''' </summary>
        Private Sub LoadStackedNodes_Year(SelectedDate As DateTime, CategoryAxis As ChartAxes.Axis, ValueAxis As ChartAxes.Axis, ByRef ArrYPos As ArrayList)
            Dim ListYPos As ArrayList
            If ArrYPos Is Nothing Then
                ListYPos = New ArrayList
                Dim CatNode As ChartAxes.Node
                For i As Integer = 0 To CategoryAxis.CountNodes - 1
                    CatNode = CategoryAxis.Node(i)
                    Dim FloatYPos As Single = CatNode.Position.Y
                    ListYPos.Add(FloatYPos)
                Next
            Else
                ListYPos = ArrYPos
            End If

            Dim CountLeg As Integer = 0
            If m_SerieLegend.Count > 0 Then CountLeg = m_SerieLegend.Count - 1
            For j As Integer = 0 To CountLeg
                Dim LegendValue As String = ""
                If m_SerieLegend.Count > 0 Then LegendValue = m_SerieLegend.GetLegend(j).Value.ToString
                Dim ListIndex As ArrayList = GetRowIndexByLegend(LegendValue, False)
                Dim MonthArray(11) As Double
                Dim DateValue As DateTime
                For Each i As Integer In ListIndex
                    DateValue = CDate(m_TblData.GetValue(i, m_ColCatAxis(0).InternalName))
                    If DateValue.Year = SelectedDate.Year Then
                        MonthArray(DateValue.Month - 1) += CDbl(m_TblData.GetValue(i, m_ColData.InternalName))
                    End If

                Next
                For i As Integer = 0 To 11
                    Dim YValue As Double = MonthArray(i)
                    If YValue = 0 Then Continue For
                    Dim MyNode As New SerieNode
                    MyNode.CategoryIndex = i
                    MyNode.LegendIndex = j
                    MyNode.Value = YValue
                    MyNode.Visible = True
                    Dim CatNode As ChartAxes.Node = CategoryAxis.Node(MyNode.CategoryIndex)
                    Dim Y As Single = CSng(MyNode.Value) * ValueAxis.Length / CSng(ValueAxis.GetMaxValue)
                    ListYPos(MyNode.CategoryIndex) = CSng(ListYPos(MyNode.CategoryIndex)) - Y
                    MyNode.DataPoint = New PointF(CatNode.Position.X + m_SerieSpace, CSng(ListYPos(MyNode.CategoryIndex)))
                    m_Nodes.Add(MyNode)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds one pie per legend whose slices are the months of SelectedDate's year with a
        ''' non-zero total, starting at -90 degrees. Example: January 10 and March 30 give a total
        ''' of 40. January starts at -90 with a sweep of 90, and March starts at 0 with a sweep of
        ''' 270.
        ''' </summary>
        Private Sub LoadPieNodes_Year(SelectedDate As DateTime)
            Dim CountLeg As Integer = 0
            If m_SerieLegend.Count > 0 Then CountLeg = m_SerieLegend.Count - 1
            For j As Integer = 0 To CountLeg
                Dim LegendValue As String = ""
                If m_SerieLegend.Count > 0 Then LegendValue = m_SerieLegend.GetLegend(j).Value.ToString
                'List contiene los Indices
                Dim List As ArrayList = GetRowIndexByLegend(LegendValue, False)
                Dim MonthArray(11) As Double
                Dim DateValue As DateTime
                For Each i As Integer In List
                    DateValue = CDate(m_TblData.GetValue(i, m_ColCatAxis(0).InternalName))
                    If DateValue.Year = SelectedDate.Year Then
                        MonthArray(DateValue.Month - 1) += CDbl(m_TblData.GetValue(i, m_ColData.InternalName))
                    End If

                Next
                Dim LenMonth As Integer = 0
                Dim SumValueAtLegend As Double = 0
                For Each val As Double In MonthArray
                    ' Only positive months count toward the pie total, so a negative month's slice
                    ' is sized against the positive months alone.
                    If val > 0 Then
                        LenMonth = LenMonth + 1
                        SumValueAtLegend += val
                    End If
                Next
                Dim StartAngle As Single = -90
                Dim Node As SerieNode
                Dim AngleNode As Single

                For i As Integer = 0 To 11
                    Dim YValue As Double = MonthArray(i)
                    If YValue = 0 Then Continue For
                    Node = New SerieNode
                    Node.CategoryIndex = i
                    Node.LegendIndex = j
                    Node.Value = YValue
                    Node.Visible = True
                    Node.StartAngle = StartAngle
                    AngleNode = 360 * CSng(Node.Value) / CSng(SumValueAtLegend)
                    StartAngle += AngleNode
                    m_Nodes.Add(Node)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds one ring per month (CategoryIndex 0-11) and one slice per legend in each ring,
        ''' starting at 270 degrees. Every legend gets a node even when its month total is 0. Such a
        ''' slice gets a sweep of 0, which also avoids dividing by a zero ring total. Legend rows
        ''' are re-read for every month, so the table is scanned 12 × legend-count times.
        ''' </summary>
        Private Sub LoadDonutNodes_Year(SelectedDate As DateTime)
            Dim CountLeg As Integer = 0
            If m_SerieLegend.Count > 0 Then CountLeg = m_SerieLegend.Count - 1
            For k As Integer = 0 To 11
                ' Holds one total per legend for month k.
                Dim MonthArray(CountLeg) As Double
                Dim SumValueAtCategory As Double = 0
                Dim DateValue As DateTime
                For j As Integer = 0 To CountLeg
                    Dim LegendValue As String = ""
                    If m_SerieLegend.Count > 0 Then LegendValue = m_SerieLegend.GetLegend(j).Value.ToString
                    Dim ListIndex As ArrayList = GetRowIndexByLegend(LegendValue, False)
                    MonthArray(j) = 0
                    For Each i As Integer In ListIndex
                        DateValue = CDate(m_TblData.GetValue(i, m_ColCatAxis(0).InternalName))
                        If DateValue.Year = SelectedDate.Year AndAlso DateValue.Month = (k + 1) Then MonthArray(j) += CDbl(m_TblData.GetValue(i, m_ColData.InternalName))
                    Next
                    SumValueAtCategory += MonthArray(j)
                Next
                Dim StartAngle As Single = 270
                Dim AngleNode As Single
                For i As Integer = 0 To MonthArray.Length - 1
                    Dim Node As SerieNode
                    Node = New SerieNode
                    Node.CategoryIndex = k
                    Node.LegendIndex = i
                    Node.Value = MonthArray(i)
                    Node.Visible = True
                    Node.StartAngle = StartAngle
                    If MonthArray(i) = 0 Then
                        AngleNode = 0
                    Else
                        AngleNode = 360 * CSng(Node.Value) / CSng(SumValueAtCategory)
                    End If
                    StartAngle += AngleNode
                    m_Nodes.Add(Node)
                Next
            Next

        End Sub
        '------------------------'
        Private Sub CalcSerPos_NextTo(Axis As ChartAxes.Axis, Legends As ChartLegend.SerieLegend, SumLegCount As Integer)
            ' Sets spacing for series placed side by side in one category slot. The Bar unit is
            ' based on SumLegCount, the legend count of all series sharing the slot, so every
            ' serie's bars fit together. Example: two series with 2 and 1 legends give SumLegCount
            ' 3 and a unit of NodeLength/16. Every type other than Bar and StackedBar gets 0,
            ' including Pie and Donut.
            Select Case (m_Type)

                Case ChartRender.ChartType.Bar
                    Dim LegLen As Integer = 1
                    If SumLegCount > 0 Then LegLen = SumLegCount
                    m_SerieSpace = Axis.NodeLength / (4 * LegLen + LegLen + 1)
                    m_SerieWidth = m_SerieSpace * 4
                Case ChartRender.ChartType.StackedBar
                    m_SerieSpace = Axis.NodeLength / 6
                    m_SerieWidth = m_SerieSpace * 4
                Case Else
                    m_SerieSpace = 0
                    m_SerieWidth = 0
            End Select
        End Sub

        ''' <summary>
        ''' Side-by-side node rebuild, called once per serie with the same counter and position
        ''' list. Only Bar and StackedBar get nodes; other types end with an empty node list.
        ''' Afterwards SerieNoSpace advances by five units per legend, counting at least one legend,
        ''' so the next serie's first bar starts after this serie's last.
        ''' </summary>
        Public Sub CreateNodes_NextTo(CategoryAxis As ChartAxes.Axis, ValueAxis As ChartAxes.Axis, ByRef SerieNoSpace As Integer, SumLegCount As Integer, ByRef ArrayYPositions As ArrayList)
            m_Nodes.Clear()
            CalcSerPos_NextTo(CategoryAxis, m_SerieLegend, SumLegCount)
            Dim LegendIndex As Integer = m_ColValueAxis.Count
            Dim CatIndex As Integer = m_ColCatAxis.Count
            Select Case (m_Type)

                Case ChartRender.ChartType.Bar
                    LoadBarNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis, SerieNoSpace)

                Case ChartRender.ChartType.StackedBar
                    LoadStackedNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis, ArrayYPositions)
            End Select
            Dim LenLeg = m_SerieLegend.Count
            If LenLeg = 0 Then LenLeg = 1
            ' Example: starting from 1, a serie with 2 legends puts bars at units 1 and 6 and
            ' moves the counter to 11. A 1-legend serie then sits at units 11 to 15, filling 16
            ' units with the final gap. A counter passed as 0 is treated as 1 inside LoadBarNodes
            ' but still advances from 0.
            SerieNoSpace += (4 * LenLeg) + LenLeg
        End Sub
        ''' <summary>
        ''' Time-scale variant of CreateNodes_NextTo with the same counter handling; the Year scale
        ''' uses the month-bucket loaders.
        ''' </summary>
        Public Sub CreateNodesTimeScale_NextTo(TimeScaleType As ChartAxes.AxisXType, SelectedDate As Date, CategoryAxis As ChartAxes.Axis, ValueAxis As ChartAxes.Axis, ByRef SerieNoSpace As Integer, SumLegCount As Integer, ByRef ArrayYPositions As ArrayList)
            m_Nodes.Clear()
            CalcSerPos_NextTo(CategoryAxis, m_SerieLegend, SumLegCount)
            Dim LegendIndex As Integer = m_ColValueAxis.Count
            Dim CatIndex As Integer = m_ColCatAxis.Count
            Select Case TimeScaleType

                Case ChartAxes.AxisXType.Day, ChartAxes.AxisXType.Week, ChartAxes.AxisXType.Month, ChartAxes.AxisXType.WorkWeek
                    Select Case (m_Type)

                        Case ChartRender.ChartType.Bar
                            LoadBarNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis, SerieNoSpace)

                        Case ChartRender.ChartType.StackedBar
                            LoadStackedNodes(CatIndex, LegendIndex, CategoryAxis, ValueAxis, ArrayYPositions)

                    End Select

                Case ChartAxes.AxisXType.Year

                    Select Case m_Type
                        Case ChartRender.ChartType.Bar
                            LoadBarNodes_Year(SelectedDate, CategoryAxis, ValueAxis, SerieNoSpace)

                        Case ChartRender.ChartType.StackedBar
                            LoadStackedNodes_Year(SelectedDate, CategoryAxis, ValueAxis, ArrayYPositions)
                    End Select
            End Select
            Dim LenLeg = m_SerieLegend.Count
            If LenLeg = 0 Then LenLeg = 1
            SerieNoSpace += (4 * LenLeg) + LenLeg
        End Sub
        '------------------------'
        Public Function GetInternalMaxValue() As Double
            'Used on Dinamic Serie Column
            Dim Rows As New Dictionary(Of String, Double)

            ' Groups rows by a key made of their category cells plus, except for StackedBar, their
            ' value-axis cells. It sums the data column per key and returns the largest sum, or 0
            ' when the table is empty or no sum is positive. Example: rows (A, x, 5), (A, y, 7)
            ' and (A, x, 3) give 8 for a bar, with keys "A_x_" and "A_y_", and 15 for a stacked
            ' bar, with key "A_". Cells are read by InternalName, not by the translated name.
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim Val As New System.Text.StringBuilder
                For Each catColumn As Column In m_ColCatAxis
                    Dim Value As Object = m_TblData.GetValue(RowIndex, catColumn.InternalName)
                    Val.Append(IIf(Value Is Nothing, "", Value).ToString)
                    Val.Append("_")
                Next
                If m_Type <> ChartRender.ChartType.StackedBar Then
                    For Each valueColumn As Column In m_ColValueAxis
                        Dim Value As Object = m_TblData.GetValue(RowIndex, valueColumn.InternalName)
                        Val.Append(IIf(Value Is Nothing, "", Value).ToString)
                        Val.Append("_")
                    Next
                End If

                Dim sValue As String = Val.ToString
                If Rows.ContainsKey(sValue) Then
                    Dim OldValue As Double = Rows(sValue)
                    OldValue += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
                    Rows(sValue) = OldValue
                Else
                    Rows.Add(sValue, CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName)))
                End If

            Next

            Dim MaxValue As Double = 0
            For Each Value As Double In Rows.Values
                If MaxValue < Value Then MaxValue = Value
            Next

            Return MaxValue

        End Function

        ''' <summary>
        ''' Uses the same grouping, restricted to rows whose first category date falls in the
        ''' selected day, month or week, with the date text replacing the category cells in the key.
        ''' For a Year scale, CompareDateTimeValue has no matching case and returns False, so the
        ''' result is 0.
        ''' </summary>
        Public Function GetInternalMaxByTime(SelectedDate As DateTime, TimeScaleType As ChartAxes.AxisXType, XAxis As ChartAxes.Axis) As Double
            'Used on Dinamic Serie Column
            Dim Rows As New Dictionary(Of String, Double)
            Dim ColumnCategory As Column = m_ColCatAxis(0)
            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim DateTimeValue As DateTime = CDate(m_TblData.GetValue(RowIndex, ColumnCategory.InternalName))
                If CompareDateTimeValue(DateTimeValue, SelectedDate, TimeScaleType) Then
                    Dim Val As New System.Text.StringBuilder
                    Val.Append(GetDateTimeString(DateTimeValue, TimeScaleType))
                    Val.Append("_")
                    If m_Type <> ChartRender.ChartType.StackedBar Then
                        For Each valueColumn As Column In m_ColValueAxis
                            Dim Value As Object = m_TblData.GetValue(RowIndex, valueColumn.InternalName)
                            Val.Append(IIf(Value Is Nothing, "", Value).ToString)
                            Val.Append("_")
                        Next
                    End If

                    Dim sValue As String = Val.ToString
                    If Rows.ContainsKey(sValue) Then
                        Dim OldValue As Double = Rows(sValue)
                        OldValue += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
                        Rows(sValue) = OldValue
                    Else
                        Rows.Add(sValue, CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName)))
                    End If
                End If
            Next

            Dim MaxValue As Double = 0
            For Each Value As Double In Rows.Values
                If MaxValue < Value Then MaxValue = Value
            Next

            Return MaxValue
        End Function

        ''' <summary>
        ''' Year version: keeps rows of SelectedYear and keys them by year and month, so each
        ''' month's rows are summed per legend key unless the serie is StackedBar. The result is the
        ''' largest month total, or 0.
        ''' </summary>
        Public Function GetInternalMaxByYear(SelectedYear As Integer, XAxis As ChartAxes.Axis, Optional IsStackedType As Boolean = False) As Double
            'Used on Dinamic Serie Column
            Dim Rows As New Dictionary(Of String, Double)

            For RowIndex As Integer = 0 To m_TblData.RowCount - 1
                Dim DateTimeValue As DateTime = CDate(m_TblData.GetValue(RowIndex, m_ColCatAxis(0).InternalName))
                If DateTimeValue.Year = SelectedYear Then
                    Dim Val As New System.Text.StringBuilder
                    Val.Append(SelectedYear.ToString + "_" + DateTimeValue.Month.ToString)
                    Val.Append("_")
                    If m_Type <> ChartRender.ChartType.StackedBar Then
                        For Each valueColumn As Column In m_ColValueAxis
                            Dim Value As Object = m_TblData.GetValue(RowIndex, valueColumn.InternalName)
                            Val.Append(IIf(Value Is Nothing, "", Value).ToString)
                            Val.Append("_")
                        Next
                    End If

                    Dim sValue As String = Val.ToString
                    If Rows.ContainsKey(sValue) Then
                        Dim OldValue As Double = Rows(sValue)
                        OldValue += CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName))
                        Rows(sValue) = OldValue
                    Else
                        Rows.Add(sValue, CDbl(m_TblData.GetValue(RowIndex, m_ColData.InternalName)))
                    End If
                End If

            Next

            Dim MaxValue As Double = 0
            For Each Value As Double In Rows.Values
                If MaxValue < Value Then MaxValue = Value
            Next

            Return MaxValue
        End Function

        ''' <summary>
        ''' Returns the drawn bar width, four spacing units, for a node of the given length. A
        ''' serie whose legend is empty counts as one legend. Types other than
        ''' Bar and StackedBar return 0.
        ''' </summary>
        Public Function CalculateExternalSerieWidth(XAxisNodeLen As Single) As Single
            Dim SerieSpace As Single = 0
            Select Case m_Type
                Case ChartRender.ChartType.Bar
                    Dim LenLeg As Integer = 1
                    If m_SerieLegend IsNot Nothing AndAlso m_SerieLegend.Count > 0 Then LenLeg = m_SerieLegend.Count
                    ' Example: a node length of 100 with 3 legends gives a unit of 100/16 = 6.25
                    ' and a width of 25, the same figures CalculateSeriePosition produces.
                    SerieSpace = XAxisNodeLen / (4 * LenLeg + LenLeg + 1)

                Case ChartRender.ChartType.StackedBar
                    SerieSpace = XAxisNodeLen / 6

            End Select

            Return 4 * SerieSpace
        End Function

        ''' <summary>
        ''' Number of computed nodes, not of table rows.
        ''' </summary>
        Public Function Count() As Integer
            Return m_Nodes.Count
        End Function

        ''' <summary>
        ''' SerieNode is a Structure, so returning Nothing yields a default node: Value Nothing,
        ''' both indexes 0 and Visible False. A missing pair can only be recognised from such
        ''' fields.
        ''' </summary>
        Public Function GetSerieNode(CategoryIndex As Integer, LegendIndex As Integer) As SerieNode
            'Used on Release
            For Each Node As SerieNode In m_Nodes
                If Node.CategoryIndex = CategoryIndex And Node.LegendIndex = LegendIndex Then Return Node
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the node under a point, using the geometry from the last node build. Bars use a
        ''' rectangle m_SerieWidth wide from DataPoint down to the axis line at XAxisPosition.Y.
        ''' Area and Line use a 4×4 box centred on the point. Pie matches the point's angle against
        ''' each legend's slices, and Donut picks a ring by distance and then a slice by angle.
        ''' Nothing matching gives a default node.
        ''' </summary>
        Public Function GetSerieNodeByPosition(X As Single, Y As Single, XAxisPosition As PointF) As SerieNode
            'Used on Move
            Select Case m_Type
                Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                    ' For stacked bars every rectangle reaches down to the axis, so a point inside
                    ' a lower segment is also inside the segments above it. The node added first,
                    ' which is lower in the stack, is returned.
                    For Each node As SerieNode In m_Nodes
                        Dim Area As New RectangleF(
                                        X:=node.DataPoint.X,
                                        Y:=node.DataPoint.Y,
                                        width:=m_SerieWidth,
                                        height:=XAxisPosition.Y - node.DataPoint.Y)
                        If Area.Contains(X, Y) Then Return node
                    Next

                Case ChartRender.ChartType.Area, ChartRender.ChartType.Line
                    For Each Node As SerieNode In m_Nodes
                        Dim Area As New RectangleF(
                                        X:=Node.DataPoint.X - 2,
                                        Y:=Node.DataPoint.Y - 2,
                                        Width:=4,
                                        Height:=4)
                        If Area.Contains(X, Y) Then Return Node
                    Next

                Case ChartRender.ChartType.Pie
                    If IsPieContains(X, Y) Then
                        ' The angle is in screen degrees clockwise from three o'clock, within -90
                        ' to 270, the range pie start angles use. Example: a point 10 right of and
                        ' 10 above the centre gives -45, inside a first slice that starts at -90
                        ' with a sweep of 90.
                        Dim ACoord As Single = TransformAngle(X, Y)
                        Dim LegLen As Integer = 0
                        If m_SerieLegend.Count > 0 Then LegLen = m_SerieLegend.Count - 1
                        For i As Integer = 0 To LegLen
                            Dim SumLegend = CSng(SumValueByLegend(i))
                            ' Legends totalling 0 are skipped, so no sweep is computed with a zero
                            ' divisor.
                            If SumLegend <> 0 Then
                                Dim ListSerieNodes As List(Of SerieNode) = GetNodesByLegend(i)
                                For Each Node As SerieNode In ListSerieNodes
                                    Dim AngleNode As Single
                                    AngleNode = 360 * CSng(Node.Value) / SumLegend
                                    If ACoord >= Node.StartAngle AndAlso ACoord <= Node.StartAngle + AngleNode Then
                                        Return Node
                                    End If
                                Next
                            End If
                        Next
                    End If

                Case ChartRender.ChartType.Donut
                    If IsPieContains(X, Y) Then
                        ' Rings are numbered from the outside in, so the outer ring is the last
                        ' circle-axis category. Example: radius 100, ring width 20, hole width 40.
                        ' A point 70 from the centre fails the 100-80 band, matches the 80-60
                        ' band, and maps to the second-to-last category.
                        Dim idxCatCircle As Integer = m_CircleAxis.CountNodes - 1
                        For Radius As Single = m_Radius To m_CenterWidth / 2 Step -m_SerieWidth
                            Dim R2 As Double = Math.Pow(Radius, 2)
                            Dim RMinusW2 As Double = Math.Pow(Radius - m_SerieWidth, 2)
                            Dim Res As Double = Math.Pow(X - m_IPoint.X, 2) + Math.Pow(Y - m_IPoint.Y, 2)
                            If Res <= R2 And Res > RMinusW2 Then Exit For
                            idxCatCircle -= 1
                        Next
                        Dim ACoord As Single = TransformDonutAngle(X, Y)
                        ' Slice sweeps are rebuilt from the node values of that ring, the same way
                        ' LoadDonutNodes computed them.
                        Dim SumCat As Single = CSng(SumValueByCategory(idxCatCircle))
                        Dim LegLen As Integer = 0
                        If m_SerieLegend.Count > 0 Then LegLen = m_SerieLegend.Count - 1
                        For j As Integer = 0 To LegLen

                            ' A legend without a node in this ring returns a default node with
                            ' Value Nothing, giving a sweep of 0 at angle 0, which lies outside
                            ' the donut's 270-630 range.
                            Dim Node As SerieNode = GetSerieNode(idxCatCircle, j)
                            Dim AngleNode As Single
                            ' A ring totalling 0 gives each slice a full 360 sweep, so a point can
                            ' still match.
                            If SumCat = 0 Then
                                AngleNode = 360
                            Else
                                AngleNode = 360 * CSng(Node.Value) / SumCat
                            End If

                            If ACoord >= Node.StartAngle AndAlso ACoord <= Node.StartAngle + AngleNode Then
                                Return Node
                            End If
                        Next
                    End If
            End Select

            Return Nothing
        End Function

        ''' <summary>
        ''' Largest node value, floored at 0.
        ''' </summary>
        Public Function GetMaxValueNode() As Double
            Dim Max As Double = 0
            For Each N As SerieNode In m_Nodes
                Dim Val As Double = CDbl(N.Value)
                If Val > Max Then Max = Val
            Next
            Return Max
        End Function

        Public Function CountNodesByLengend(LegendIndex As Integer) As Integer
            Dim Count As Integer = 0
            For Each Node As SerieNode In m_Nodes
                If Node.LegendIndex = LegendIndex Then Count += 1
            Next
            Return Count
        End Function

        ''' <summary>
        ''' Total of node values for one legend; the pie hit test uses it as the divisor for each
        ''' sweep.
        ''' </summary>
        Public Function SumValueByLegend(LegendIndex As Integer) As Double
            Dim Sum As Double = 0
            For Each Node As SerieNode In m_Nodes
                If Node.LegendIndex = LegendIndex Then
                    Sum += CDbl(Node.Value)
                End If
            Next
            Return Sum
        End Function

        ''' <summary>
        ''' Total of one category's node values across legends, which is the ring total in the donut
        ''' hit test.
        ''' </summary>
        Public Function SumValueByCategory(CategoryIndex As Integer) As Double
            Dim Value As Double = 0
            For Each Node As SerieNode In m_Nodes
                If Node.CategoryIndex = CategoryIndex Then Value += CDbl(Node.Value)
            Next
            Return Value
        End Function

        ''' <summary>
        ''' Returns the nodes of one legend in list order, which is the order their start angles
        ''' were assigned. Item is named explicitly because the default property of Serie is
        ''' SerieRegion.
        ''' </summary>
        Public Function GetNodesByLegend(LegendIndex As Integer) As List(Of SerieNode)
            Dim List As New List(Of SerieNode)
            For i As Integer = 0 To m_Nodes.Count - 1
                Dim Node As SerieNode = Item(i)
                If Node.LegendIndex = LegendIndex Then
                    List.Add(Node)
                End If
            Next
            Return List
        End Function

        ' ==========================================================================================================
        '  Public functions
        ' ==========================================================================================================
        Public Function IsContains(X As Integer, Y As Integer, YAxis As ChartAxes.Axis) As Boolean
            ' Tells whether a point lies on the serie. Pie and Donut use the circle test. Area and
            ' Line test the stored regions from the last legend down, and the answer is False when
            ' no region is stored. Bars test a rectangle from DataPoint downward whose height is
            ' the node value on the same GetYMaxNodeValue scale that LoadBarNodes uses.
            Select Case m_Type
                Case ChartRender.ChartType.Donut, ChartRender.ChartType.Pie
                    Return IsPieContains(X, Y)
                Case ChartRender.ChartType.Area, ChartRender.ChartType.Line
                    Dim LegLen As Integer = 0
                    If m_SerieLegend.Count > 0 Then LegLen = m_SerieLegend.Count - 1
                    For i As Integer = LegLen To 0 Step -1
                        Dim Reg As Region = Nothing
                        ' Regions are indexed by legend, so once any region is stored, one is read
                        ' per legend position.
                        If m_Regions.Count > 0 Then Reg = m_Regions(i)
                        If Reg IsNot Nothing AndAlso Reg.IsVisible(X, Y) Then
                            Return True
                        End If
                    Next
                    Return False
                Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                    For Each Node As SerieNode In m_Nodes
                        Dim Val As Double = CDbl(Node.Value) * YAxis.Length / YAxis.GetYMaxNodeValue
                        Dim Area As New RectangleF(
                                        X:=Node.DataPoint.X,
                                        Y:=Node.DataPoint.Y,
                                        width:=m_SerieWidth,
                                        height:=CSng(Val))
                        If Area.Contains(X, Y) Then Return True
                    Next
                    Return False
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Key text for grouping by date: day, month and year digits joined without separators.
        ''' Other scales give an empty prefix.
        ''' </summary>
        Private Function GetDateTimeString(Value As DateTime, Type As ChartAxes.AxisXType) As String
            Select Case Type
                Case ChartAxes.AxisXType.Day, ChartAxes.AxisXType.Week, ChartAxes.AxisXType.WorkWeek, ChartAxes.AxisXType.Month

                    Return Value.Day.ToString + Value.Month.ToString + Value.Year.ToString

                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Tells whether Value lies in SelectedDate's period: the same calendar day, the same
        ''' month, or the week around it. Weeks run Monday to Sunday, and WorkWeek runs Monday to
        ''' Friday. A Sunday selection takes the six days before it through that Sunday for both
        ''' week types. The bounds keep SelectedDate's time of day, since only whole days are added.
        ''' Any other scale returns False.
        ''' </summary>
        Private Function CompareDateTimeValue(Value As DateTime, SelectedDate As DateTime, Type As ChartAxes.AxisXType) As Boolean
            Select Case Type
                Case ChartAxes.AxisXType.Day
                    If Value.Year = SelectedDate.Year AndAlso Value.Month = SelectedDate.Month AndAlso Value.Day = SelectedDate.Day Then Return True Else Return False
                Case ChartAxes.AxisXType.Month
                    If Value.Year = SelectedDate.Year AndAlso Value.Month = SelectedDate.Month Then Return True Else Return False
                Case ChartAxes.AxisXType.Week, ChartAxes.AxisXType.WorkWeek
                    Dim StartDate As Date
                    Dim EndDate As Date
                    ' DayOfWeek 0 is Sunday. For other days, going back DayOfWeek - 1 days lands
                    ' on Monday; for example, a Wednesday (3) goes back 2 days.
                    If SelectedDate.DayOfWeek = 0 Then
                        StartDate = SelectedDate.AddDays(-6)
                        EndDate = SelectedDate
                    Else
                        StartDate = SelectedDate.AddDays(-SelectedDate.DayOfWeek + 1)
                        If Type = ChartAxes.AxisXType.Week Then
                            EndDate = StartDate.AddDays(6)
                        Else
                            EndDate = StartDate.AddDays(4)
                        End If
                    End If

                    If Value >= StartDate AndAlso Value <= EndDate Then Return True Else Return False
            End Select
        End Function

        ''' <summary>
        ''' Converts a point into the pie's angle system. Asin of opposite over hypotenuse gives the
        ''' angle from the horizontal, 0 to 90. The quadrant tests then map it to degrees clockwise
        ''' from three o'clock: upper right becomes -90 to 0, lower right stays 0 to 90, lower left
        ''' becomes 90 to 180 and upper left 180 to 270. Screen Y grows downward, so a Y less than
        ''' the centre's is above it.
        ''' </summary>
        Private Function TransformAngle(X As Single, Y As Single) As Single
            'Respecto a la perpendicular (este caso vertical)
            Dim Opuesto As Single = Math.Abs(Y - (m_IPoint.Y))
            Dim Adyacente As Single = Math.Abs(X - (m_IPoint.X))
            Dim Value As Single = CSng(Math.Asin(Opuesto / Math.Sqrt((Opuesto * Opuesto) + (Adyacente * Adyacente))) * 180 / Math.PI)
            If X > m_IPoint.X And Y < m_IPoint.Y Then
                Value = Value * -1
            ElseIf X < m_IPoint.X And Y > m_IPoint.Y Then
                Value = 180 - Value
            ElseIf X < m_IPoint.X And Y < m_IPoint.Y Then
                Value = Value + 180
            End If
            Return Value
        End Function

        ''' <summary>
        ''' Same angle, shifted into the donut's 270-630 range that starts at twelve o'clock: upper
        ''' right 270 to 360, lower right 360 to 450, lower left 450 to 540, upper left 540 to 630.
        ''' Example: a point 45 degrees below three o'clock gives 405.
        ''' </summary>
        Private Function TransformDonutAngle(X As Single, Y As Single) As Single
            Dim Opuesto As Single = Math.Abs(Y - (m_IPoint.Y))
            Dim Adyacente As Single = Math.Abs(X - (m_IPoint.X))
            Dim Value As Single = CSng(Math.Asin(Opuesto / Math.Sqrt((Opuesto * Opuesto) + (Adyacente * Adyacente))) * 180 / Math.PI)
            If X > m_IPoint.X And Y < m_IPoint.Y Then
                Value = 360 - Value
            ElseIf X > m_IPoint.X And Y > m_IPoint.Y Then
                Value = Value + 360
            ElseIf X < m_IPoint.X And Y > m_IPoint.Y Then
                Value = 540 - Value
            ElseIf X < m_IPoint.X And Y < m_IPoint.Y Then
                Value = Value + 540
            End If
            Return Value
        End Function

        ''' <summary>
        ''' Runs a cheap bounding-square test first, then compares the squared distance with the
        ''' squared radius. A donut also requires the distance to reach the hole radius, half of
        ''' m_CenterWidth. Example: with centre (100,100), radius 50 and hole width 40, (130,100) is
        ''' inside both, while (110,100) is inside the pie but in the donut's hole.
        ''' </summary>
        Private Function IsPieContains(x As Single, y As Single) As Boolean
            If x >= m_IPoint.X - m_Radius AndAlso x <= m_IPoint.X + m_Radius AndAlso
                y >= m_IPoint.Y - m_Radius AndAlso y <= m_IPoint.Y + m_Radius Then
                Dim C2 As Double = Math.Pow(x - m_IPoint.X, 2) + Math.Pow(y - m_IPoint.Y, 2)
                Dim R2 As Double = Math.Pow(m_Radius, 2)
                If C2 <= R2 Then
                    If m_Type = ChartRender.ChartType.Donut Then
                        Dim W2 As Double = Math.Pow(m_CenterWidth / 2, 2)
                        If C2 >= W2 Then Return True Else Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' Definition of one table column used by a serie: its role, caption, name in the table, and
    ''' the optional translated column and formats used when reading or showing its values.
    ''' </summary>
    Public Class Column
        Private m_Type As ColumnType
        Private m_Caption As String
        Private m_InternalName As String
        Private m_DataType As DataTypeEnum
        ''' <summary>
        ''' Name of the translated column read instead of InternalName. It is Nothing until set,
        ''' which VB string comparison with "" treats as empty.
        ''' </summary>
        Private m_TransColName As String
        Private m_TransName As String
        Private m_TransFormat As String
        Private m_ValueFormat As String
        Private m_SortType As ChartRender.SortType

        ''' <summary>
        ''' Used for the data column; the translated column name is left Nothing.
        ''' </summary>
        Public Sub New(Type As ColumnType, CaptionName As String, InternalName As String)
            m_Type = Type
            m_InternalName = InternalName
            m_Caption = CaptionName
            m_TransName = ""
            m_TransFormat = ""
            m_ValueFormat = ""
        End Sub

        ''' <summary>
        ''' TranslationFormat is stored as given here; only the TranslatedFormat setter lowercases
        ''' it.
        ''' </summary>
        Public Sub New(type As ColumnType, CaptionName As String, InternalName As String, TranslatedName As String, TranslationFormat As String)
            m_Type = type
            m_InternalName = InternalName
            m_Caption = CaptionName
            m_TransName = TranslatedName
            m_TransFormat = TranslationFormat
            m_ValueFormat = ""
        End Sub

        Public Enum ColumnType
            CategoryAxis
            Data
            ValueAxis
        End Enum

        Public Property Type() As ColumnType
            Get
                Return m_Type
            End Get
            Set(value As ColumnType)
                m_Type = value
            End Set
        End Property

        Public Property Caption As String
            Get
                Return m_Caption
            End Get
            Set(value As String)
                m_Caption = value
            End Set
        End Property

        Public Property InternalName() As String
            Get
                Return m_InternalName
            End Get
            Set(value As String)
                m_InternalName = value
            End Set
        End Property

        Public Property DataType() As DataTypeEnum
            Get
                Return m_DataType
            End Get
            Set(value As DataTypeEnum)
                m_DataType = value
            End Set
        End Property

        Public Property TranslatedColumnName() As String
            Get
                Return m_TransColName
            End Get
            Set(value As String)
                m_TransColName = value
            End Set
        End Property

        Public Property TranslatedName() As String
            Get
                Return m_TransName
            End Get
            Set(value As String)
                m_TransName = value
            End Set
        End Property

        Public Property TranslatedFormat() As String
            Get
                Return m_TransFormat
            End Get
            Set(value As String)
                ' Lowercased with the invariant culture, so the result does not depend on the
                ' current locale; a Nothing value throws NullReferenceException.
                m_TransFormat = value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property

        Public Property ValueFormat() As String
            Get
                Return m_ValueFormat
            End Get
            Set(value As String)
                m_ValueFormat = value
            End Set
        End Property

        Public Property SortType As ChartRender.SortType
            Get
                Return m_SortType
            End Get
            Set(value As ChartRender.SortType)
                m_SortType = value
            End Set
        End Property

        ''' <summary>
        ''' Sets both fields directly, bypassing the lowercasing in the TranslatedFormat setter.
        ''' </summary>
        Public Sub SetTranslateFormat(TranslatedColumnName As String, TranslatedFormat As String)
            m_TransColName = TranslatedColumnName
            m_TransFormat = TranslatedFormat
        End Sub
    End Class

    ''' <summary>
    ''' Comparer that orders series by GroupIndex, ascending or descending. Any other SerieSort
    ''' value reaches the end of Compare without a Return, which yields 0 and treats every pair as
    ''' equal.
    ''' </summary>
    Public Class SeriesSort
        Implements IComparer(Of Serie)
        Private m_Sort As SerieSort

        Public Sub New(SortType As SerieSort)
            m_Sort = SortType
        End Sub

        Public Function Compare(serie1 As Serie, serie2 As Serie) As Integer Implements IComparer(Of Serie).Compare
            Select Case m_Sort
                Case SerieSort.IndexAsc
                    If serie1.GroupIndex < serie2.GroupIndex Then
                        Return -1
                    ElseIf serie1.GroupIndex > serie2.GroupIndex Then
                        Return 1
                    Else
                        Return 0
                    End If
                Case SerieSort.IndexDesc
                    If serie1.GroupIndex < serie2.GroupIndex Then
                        Return 1
                    ElseIf serie1.GroupIndex > serie2.GroupIndex Then
                        Return -1
                    Else
                        Return 0
                    End If
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Orders nodes by CategoryIndex ascending; every other SerieSort value yields 0 for all pairs.
    ''' </summary>
    Public Class SerieNodeSort
        Implements IComparer(Of SerieNode)
        Private m_Sort As SerieSort

        Public Sub New(SortType As SerieSort)
            m_Sort = SortType
        End Sub

        Public Function Compare(serie1 As SerieNode, serie2 As SerieNode) As Integer Implements IComparer(Of SerieNode).Compare
            Select Case m_Sort
                Case SerieSort.IndexCategoryAsc
                    If serie1.CategoryIndex < serie2.CategoryIndex Then
                        Return -1
                    ElseIf serie1.CategoryIndex > serie2.CategoryIndex Then
                        Return 1
                    Else
                        Return 0
                    End If
            End Select
        End Function

    End Class

    Public Enum SerieIndex
        Normal
        AlwaysTop
        AlwaysBottom
    End Enum

    ''' <summary>
    ''' Value type, so every read from a list or return value is a copy, and changes must be written
    ''' back as the loaders do. DataPoint is a bar or segment top, or a line point. StartAngle is
    ''' set only for pie and donut slices.
    ''' </summary>
    Public Structure SerieNode
        Public DataPoint As PointF
        ''' <summary>
        ''' Holds either the raw table cell or a Double sum; readers convert it with CDbl or CSng.
        ''' </summary>
        Public Value As Object
        Public CategoryIndex As Integer
        Public LegendIndex As Integer
        Public Visible As Boolean
        Public StartAngle As Single
    End Structure

    ''' <summary>
    ''' Only IndexAsc, IndexDesc and IndexCategoryAsc are handled by the comparers in this file.
    ''' </summary>
    Public Enum SerieSort
        IndexAsc
        IndexDesc
        IndexLegendAsc
        IndexLegendDesc
        IndexCategoryAsc
        IndexCategoryDesc
    End Enum

    Public Enum TextPosition
        Over = 1
        Inside = 2
    End Enum

    ''' <summary>
    ''' Combined label mode over all series; Mix means some series use Value and others use
    ''' LegendValue.
    ''' </summary>
    Public Enum ListRenderText
        None
        Value
        LegendValue
        Mix
    End Enum

    Public Enum BarRenderText
        None
        Value
        LegendValue
    End Enum

End Class
