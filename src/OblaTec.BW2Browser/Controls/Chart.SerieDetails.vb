' Models one chart series: the SQL clauses and origin tables behind it, the columns it uses in
' each role, its colour palette, render hint, legend and per-category data rows. A Serie owns five
' Columns lists, and AddColumn and RemoveColumn send a column to the list that matches its m_Type.
' Persistence is a fixed field sequence. Serie writes its scalars, then five Columns blocks that
' each carry their own version and count, then its style values, and ReadFromStream must consume
' them in exactly that order. Colors builds an ordered list of Color values from a palette type,
' and some palettes are sized to a requested count. DataRows keeps DataRow maps from a category
' value to a Decimal, each read from a Tools.Table.
Option Explicit On
Option Strict On

Imports System.IO

Namespace Controls
    Partial Public Class ChartSeries
        ''' <summary>
        ''' One chart series, owned by the ChartSeries passed to its constructor. That owner's chart
        ''' and container supply the axes, the legend and caption lookups. A Serie starts empty
        ''' through New, or is restored from a stream.
        ''' </summary>
        Public Class Serie
            Implements IDisposable
            ''' <summary>
            ''' Back-reference used by SetCaption, AxesHint and LegendHint. Init assigns it first,
            ''' so it is set before ReadFromStream calls SetCaption.
            ''' </summary>
            Friend m_Series As ChartSeries
            Friend m_InternalName As String = "" 'internally  (per chart object) defined name
            Private m_CaptionKey As String = "" 'For localisation
            Private m_Caption As String = "" 'Actual display name of the serie
            Friend m_ChartException As Boolean = False
            Friend m_AddedByCode As Boolean = False
            Friend m_Enabled As Boolean = True
            Friend m_SQLSelect As String = ""
            Friend m_SQLWhere As String = ""
            Friend m_SQLOrderBy As String = ""
            Friend m_SQLGroupBy As String = ""
            Friend m_SQLHaving As String = ""
            ''' <summary>
            ''' The only source HasData inspects.
            ''' </summary>
            Friend m_OriginTables() As Tools.Table
            Friend m_OriginOLAPTables() As Grid.OLAPTable
            Friend m_KeyValuePair As Hashtable = New Hashtable
            ''' <summary>
            ''' Role lists that AddColumn and RemoveColumn fill by column type. AddColumn never
            ''' routes a column to m_ColumnsAvailable; that list changes only through the stream or
            ''' direct access.
            ''' </summary>
            Public ColumnsCategoryAxis As Columns = New Columns(Me)
            Public ColumnsValueAxis As Columns = New Columns(Me)
            Public ColumnsData As Columns = New Columns(Me)
            Friend m_ColumnsPool As Columns = New Columns(Me)
            Friend m_ColumnsAvailable As Columns = New Columns(Me)
            Friend m_Datarows As DataRows
            Friend m_Colors As Colors
            Private m_Renderer As ChartRenderer.Hint
            Friend m_X As ChartAxes.SerieX
            Friend m_Legend As ChartLegend.SerieLegend
            Friend m_XRegions() As Chart.RegionInfo
            Friend m_Inscription As InscriptionType = InscriptionType.None
            ''' <summary>
            ''' Kept within 1 to 20 by the LineSize setter.
            ''' </summary>
            Private m_LineSize As Integer = 1
            ''' <summary>
            ''' Kept within 1 to 100 by the TransparencyValue setter.
            ''' </summary>
            Private m_TransparencyValue As Integer = 100

            ''' <summary>
            ''' Shared by both constructors so that the colour, legend, render, data-row and axis
            ''' objects exist before ReadFromStream writes into them. The new Colors object starts
            ''' on the Colorful palette.
            ''' </summary>
            Private Sub Init(ByVal Series As ChartSeries)
                m_Series = Series
                m_Colors = New Serie.Colors
                m_Legend = New ChartLegend.SerieLegend(Me)
                m_Renderer = New ChartRenderer.Hint
                m_Datarows = New ChartSeries.Serie.DataRows
                m_X = New ChartAxes.SerieX
            End Sub
            Public Sub New(ByVal Series As ChartSeries)
                Init(Series)
            End Sub
            ''' <summary>
            ''' Version is the one read by ChartSeries.ReadFromStream at the head of the series
            ''' block, and it is passed through unchanged.
            ''' </summary>
            Friend Sub New(ByVal Series As ChartSeries, ByVal Version As Integer, ByRef Reader As BinaryReader)
                Init(Series)
                ReadFromStream(Version, Reader)
            End Sub
            ''' <summary>
            ''' On Error Resume Next lets every later release still run if an earlier one throws.
            ''' Afterwards all members are Nothing, so the Serie cannot be used again.
            ''' </summary>
            Friend Sub Dispose() Implements IDisposable.Dispose
                On Error Resume Next
                m_Colors.Dispose() : m_Colors = Nothing
                m_Renderer.Dispose() : m_Renderer = Nothing
                m_Datarows.Dispose() : m_Datarows = Nothing
                m_X.Dipose() : m_X = Nothing
                m_Legend.Dispose() : m_Legend = Nothing
                ' Each region is disposed and then cleared before the array itself is dropped.
                If m_XRegions IsNot Nothing Then
                    For Index As Integer = 0 To m_XRegions.GetUpperBound(0)
                        m_XRegions(Index).Dispose() : m_XRegions(Index) = Nothing
                    Next
                    m_XRegions = Nothing
                End If
                ColumnsCategoryAxis.Clear() : ColumnsCategoryAxis = Nothing
                ColumnsValueAxis.Clear() : ColumnsValueAxis = Nothing
                ColumnsData.Clear() : ColumnsData = Nothing
                m_ColumnsPool.Clear() : m_ColumnsPool = Nothing
                m_ColumnsAvailable.Clear() : m_ColumnsAvailable = Nothing
                ' Array.Clear only empties the slots; the tables themselves are not disposed here.
                If m_OriginTables IsNot Nothing Then Array.Clear(m_OriginTables, 0, m_OriginTables.Length) : m_OriginTables = Nothing
                If m_OriginOLAPTables IsNot Nothing Then Array.Clear(m_OriginOLAPTables, 0, m_OriginOLAPTables.Length) : m_OriginOLAPTables = Nothing
                m_KeyValuePair.Clear() : m_KeyValuePair = Nothing
            End Sub
            Friend ReadOnly Property RenderHint() As ChartRenderer.Hint
                Get
                    Return m_Renderer
                End Get
            End Property
            ''' <summary>
            ''' Returns the chart-wide axes, not a per-series object, so the Serie must be attached
            ''' to a ChartSeries that has a chart.
            ''' </summary>
            Friend ReadOnly Property AxesHint() As ChartAxes
                Get
                    Return m_Series.m_Chart.m_Axes
                End Get
            End Property
            Friend ReadOnly Property LegendHint() As ChartLegend
                Get
                    Return m_Series.m_Chart.m_Legend
                End Get
            End Property
            ''' <summary>
            ''' True as soon as any origin table has at least one row. With no tables, or only empty
            ''' ones, the getter falls through and returns the Boolean default False.
            ''' </summary>
            Friend ReadOnly Property HasData() As Boolean
                Get
                    If m_OriginTables IsNot Nothing Then
                        For Index As Integer = 0 To m_OriginTables.GetUpperBound(0)
                            If m_OriginTables(Index).RowCount > 0 Then Return True
                        Next
                    End If
                End Get
            End Property
            ''' <summary>
            ''' A legend entry exists only when at least one value-axis column is assigned.
            ''' </summary>
            Friend ReadOnly Property HasLegend() As Boolean
                Get
                    Return ColumnsValueAxis.Count > 0
                End Get
            End Property
            ''' <summary>
            ''' Falls back to the internal name when no localized caption has been resolved.
            ''' </summary>
            Friend ReadOnly Property Caption() As String
                Get
                    If m_Caption = "" Then Return m_InternalName Else Return m_Caption
                End Get
            End Property
            ''' <summary>
            ''' Values are clamped rather than rejected: 0 becomes 1 and 25 becomes 20.
            ''' </summary>
            Friend Property LineSize() As Integer
                Get
                    Return m_LineSize
                End Get
                Set(ByVal value As Integer)
                    If value < 1 Then m_LineSize = 1 : Exit Property
                    If value > 20 Then m_LineSize = 20 : Exit Property
                    m_LineSize = value
                End Set
            End Property
            ''' <summary>
            ''' An unchanged value is skipped. An out-of-range value such as 0 or 150 resets to 100,
            ''' while 50 is stored as is.
            ''' </summary>
            Friend Property TransparencyValue() As Integer
                Get
                    Return m_TransparencyValue
                End Get
                Set(ByVal value As Integer)
                    If m_TransparencyValue <> value Then
                        If value < 1 OrElse value > 100 Then m_TransparencyValue = 100 : Exit Property
                        m_TransparencyValue = value
                    End If
                End Set
            End Property
            Public ReadOnly Property InternalName() As String
                Get
                    Return m_InternalName
                End Get
            End Property
            ''' <summary>
            ''' Concatenating with vbNullString turns a Nothing field into an empty string before it
            ''' reaches BinaryWriter.Write(String). Only the caption key is stored; the caption text
            ''' is resolved again on read. The order here must match ReadFromStream exactly,
            ''' including GroupBy before OrderBy.
            ''' </summary>
            Friend Sub WriteToStream(ByRef Writer As BinaryWriter)
                Writer.Write(m_InternalName & vbNullString)
                Writer.Write(m_CaptionKey & vbNullString)
                Writer.Write(m_Enabled)
                Writer.Write(m_SQLSelect & vbNullString)
                Writer.Write(m_SQLWhere & vbNullString)
                Writer.Write(m_SQLGroupBy & vbNullString)
                Writer.Write(m_SQLOrderBy & vbNullString)
                Writer.Write(m_SQLHaving & vbNullString)

                ' Five Columns blocks follow, each starting with its own version and item count.
                m_ColumnsAvailable.WriteToStream(Writer) : m_ColumnsPool.WriteToStream(Writer) : ColumnsCategoryAxis.WriteToStream(Writer)
                ColumnsValueAxis.WriteToStream(Writer) : ColumnsData.WriteToStream(Writer)
                ' The renderer type, palette and inscription enums are stored as Int32 values, so
                ' the numeric order of those enum members is part of the stored format.
                Writer.Write(CInt(RenderHint.Renderer.m_Type))
                Writer.Write(CInt(m_Colors.Palette))
                Writer.Write(CInt(m_Inscription))
                Writer.Write(m_LineSize)
                Writer.Write(m_Legend.m_Visible)
                Writer.Write(m_TransparencyValue)
            End Sub
            ''' <summary>
            ''' A negative Version reads nothing and leaves every field as it was. The caption key
            ''' goes through SetCaption so that the display text is looked up again.
            ''' </summary>
            Friend Sub ReadFromStream(ByVal Version As Integer, ByRef Reader As BinaryReader)
                If Version >= 0 Then
                    m_InternalName = Reader.ReadString
                    SetCaption(Reader.ReadString)
                    m_Enabled = Reader.ReadBoolean
                    m_SQLSelect = Reader.ReadString
                    m_SQLWhere = Reader.ReadString
                    m_SQLGroupBy = Reader.ReadString
                    m_SQLOrderBy = Reader.ReadString
                    m_SQLHaving = Reader.ReadString

                    ' Each Columns block clears its list before refilling it, so reading replaces
                    ' the columns instead of appending to them.
                    m_ColumnsAvailable.ReadFromStream(Reader) : m_ColumnsPool.ReadFromStream(Reader) : ColumnsCategoryAxis.ReadFromStream(Reader)
                    ColumnsValueAxis.ReadFromStream(Reader) : ColumnsData.ReadFromStream(Reader)
                    RenderHint.SetRenderer(CType(Reader.ReadInt32, ChartRenderer.Type))
                    ' SetColors is called with count 0, so count-based palettes come back at their
                    ' default sizes: 5 items, or 3 for TrafficLight_NumItems.
                    m_Colors.SetColors(CType(Reader.ReadInt32, Colors.Type))
                    m_Inscription = CType(Reader.ReadInt32, InscriptionType)
                    ' Line size and transparency are assigned straight to the fields, so the
                    ' setter clamping does not apply to stored values.
                    m_LineSize = Reader.ReadInt32
                    m_Legend.m_Visible = Reader.ReadBoolean
                    m_TransparencyValue = Reader.ReadInt32
                End If
            End Sub
            Friend ReadOnly Property CaptionKey() As String
                Get
                    Return m_CaptionKey
                End Get
            End Property
            ''' <summary>
            ''' The caption is looked up only when the key changes. Passing the current key again
            ''' keeps the text resolved earlier.
            ''' </summary>
            Friend Sub SetCaption(ByVal Key As String)
                If m_CaptionKey <> Key Then
                    m_CaptionKey = Key
                    m_Caption = m_Series.m_Container.BusinessItem.GetCaptionByKey(Key)
                End If
            End Sub
            ''' <summary>
            ''' A column whose type matches none of the four cases, such as Invisible, is not added
            ''' anywhere. Columns.Add already ignores the same instance added twice.
            ''' </summary>
            Friend Sub AddColumn(ByVal Column As Columns.Column)
                Select Case Column.m_Type
                    Case Columns.Type.ValueAxis : ColumnsValueAxis.Add(Column)
                    Case Columns.Type.Pool : m_ColumnsPool.Add(Column)
                    Case Columns.Type.Data : ColumnsData.Add(Column)
                    Case Columns.Type.CategoryAxis : ColumnsCategoryAxis.Add(Column)
                End Select
            End Sub
            Friend Sub RemoveColumn(ByVal Column As Columns.Column)
                Select Case Column.m_Type
                    Case Columns.Type.ValueAxis : ColumnsValueAxis.Remove(Column)
                    Case Columns.Type.Pool : m_ColumnsPool.Remove(Column)
                    Case Columns.Type.Data : ColumnsData.Remove(Column)
                    Case Columns.Type.CategoryAxis : ColumnsCategoryAxis.Remove(Column)
                End Select
            End Sub
            ''' <summary>
            ''' Ordered list of colours built from a palette type. SetColors decides when the list
            ''' is rebuilt; AddColor and RemoveColor edit it in place.
            ''' </summary>
            Friend Class Colors
                Implements IDisposable
                ''' <summary>
                ''' Stored as Int32 by Serie.WriteToStream, so reordering or inserting members
                ''' changes what existing stored values mean.
                ''' </summary>
                Friend Enum Type
                    Colorful
                    PastelShade
                    HighContrast
                    UniBlue
                    UniGreen
                    UniRed
                    UniYellow
                    ShadesBlue
                    ShadesGreen
                    ShadesRed
                    ShadesYellow
                    ' Palettes built to the number of items shown (one colour per item).
                    CustomNumItems
                    RAG_Bar_NumItems
                    TrafficLight_NumItems
                    RAG_Bar_NumItems_50
                End Enum
                Private m_Colors As New ArrayList
                Private m_Palette As Type = Type.Colorful

                ''' <summary>
                ''' Builds the Colorful palette, since m_Palette starts as Colorful and the list is
                ''' still empty.
                ''' </summary>
                Sub New()
                    SetColors(m_Palette)
                End Sub
                ''' <summary>
                ''' Passes Count on to SetColors; fixed palettes ignore it.
                ''' </summary>
                Friend Sub New(ByVal Palette As Type, ByVal Count As Integer)
                    MyBase.New()
                    SetColors(Palette, Count)
                End Sub
                Friend Sub Dispose() Implements IDisposable.Dispose
                    On Error Resume Next
                    m_Colors.Clear() : m_Colors = Nothing
                End Sub
                Friend ReadOnly Property Palette() As Type
                    Get
                        Return m_Palette
                    End Get
                End Property
                ''' <summary>
                ''' ArrayList.Item throws ArgumentOutOfRangeException for an index outside 0 to
                ''' Count-1. A Nothing entry yields the default empty Color.
                ''' </summary>
                Friend ReadOnly Property Value(ByVal Index As Integer) As Color
                    Get
                        Dim ColorValue As Object = m_Colors.Item(Index)
                        Return If(ColorValue Is Nothing, Nothing, CType(ColorValue, Color))
                    End Get
                End Property
                Friend ReadOnly Property Count() As Integer
                    Get
                        Return m_Colors.Count
                    End Get
                End Property
                ''' <summary>
                ''' Thirteen fixed colours. The first four have the same RGB values as UniBlue,
                ''' UniGreen, UniRed and UniYellow.
                ''' </summary>
                Private Sub SetFat()
                    m_Colors.Clear()
                    With m_Colors
						.Add(Color.FromArgb(81, 121, 214))
						.Add(Color.FromArgb(102, 204, 102))
						.Add(Color.FromArgb(239, 47, 65))
						.Add(Color.FromArgb(255, 199, 0))
						.Add(Color.FromArgb(97, 189, 242))
						.Add(Color.FromArgb(255, 255, 204))
						.Add(Color.FromArgb(117, 136, 221))
						.Add(Color.FromArgb(47, 94, 140))
						.Add(Color.FromArgb(7, 186, 206))
						.Add(Color.ForestGreen)
						.Add(Color.Blue)
						.Add(Color.Brown)
						.Add(Color.BlueViolet)
					End With
                End Sub
                Private Sub SetPastelle()
                    m_Colors.Clear()
                    With m_Colors
						.Add(Color.FromArgb(246, 189, 185))
						.Add(Color.FromArgb(173, 199, 207))
						.Add(Color.FromArgb(184, 220, 185))
						.Add(Color.FromArgb(219, 159, 255))
						.Add(Color.FromArgb(255, 205, 201))
						.Add(Color.FromArgb(159, 166, 255))
						.Add(Color.Bisque)
						.Add(Color.PaleGreen)
						.Add(Color.LightSkyBlue)
						.Add(Color.LightCyan)
						.Add(Color.YellowGreen)
						.Add(Color.LightSalmon)
						.Add(Color.LightSeaGreen)
					End With
                End Sub
                ''' <summary>
                ''' Six fixed colours, with Count ignored.
                ''' </summary>
                Private Sub SetHighContrast()
                    m_Colors.Clear()
                    With m_Colors
						.Add(Color.FromArgb(161, 253, 63))
						.Add(Color.FromArgb(255, 234, 43))
						.Add(Color.FromArgb(255, 157, 0))
						.Add(Color.FromArgb(0, 165, 255))
						.Add(Color.FromArgb(189, 189, 255))
						.Add(Color.FromArgb(255, 44, 159))
					End With
                End Sub
                ''' <summary>
                ''' A single-entry list; Count is ignored.
                ''' </summary>
                Private Sub SetUni(ByVal Color As Color)
                    m_Colors.Clear() : m_Colors.Add(Color)
                End Sub
                ''' <summary>
                ''' Starts with the base colour and adds Count-1 blends toward white. With Count 5,
                ''' the third Blend argument for indexes 1 to 4 is CInt(255*4/5)=204, then 153, 102
                ''' and 51. With Count 1, only the base colour is kept.
                ''' </summary>
                Private Sub SetShades(ByVal Color As Color, ByVal Count As Integer)
                    If Count <= 0 Then Count = 5
                    m_Colors.Clear() : m_Colors.Add(Color)
                    For Index As Integer = 1 To Count - 1
                        Dim NewColor As Color = Forms.ColorAndStyle.Blend(Color, Color.White, CInt((255 * (Count - Index)) / Count))
                        m_Colors.Add(NewColor)
                    Next
                End Sub
                ''' <summary>
                ''' Rebuilds when the palette changes, when the list is empty, or when a non-zero
                ''' Count differs from the current size. For example, asking for ShadesBlue with
                ''' Count 5 while five ShadesBlue colours exist does nothing. Asking for Colorful
                ''' with Count 5 rebuilds every time, because the list always holds 13 entries.
                ''' Count 0 keeps the current count-based list.
                ''' </summary>
                Friend Sub SetColors(ByVal Palette As Type, Optional ByVal Count As Integer = 0)
                    If m_Palette <> Palette OrElse m_Colors.Count <= 0 OrElse (m_Colors.Count <> Count AndAlso Count <> 0) Then
                        m_Palette = Palette
                        Select Case Palette
                            Case Type.Colorful : SetFat()
                            Case Type.HighContrast : SetHighContrast()
                            Case Type.PastelShade : SetPastelle()
                            Case Type.UniBlue : SetUni(Color.FromArgb(81, 121, 214))
                            Case Type.UniGreen : SetUni(Color.FromArgb(102, 204, 102))
                            Case Type.UniRed : SetUni(Color.FromArgb(239, 47, 65))
                            Case Type.UniYellow : SetUni(Color.FromArgb(255, 199, 0))
                            Case Type.ShadesBlue : SetShades(Color.FromArgb(32, 80, 200), Count)
                            Case Type.ShadesGreen : SetShades(Color.FromArgb(27, 121, 27), Count)
                            Case Type.ShadesRed : SetShades(Color.FromArgb(225, 0, 14), Count)
                            Case Type.ShadesYellow : SetShades(Color.FromArgb(255, 199, 0), Count)
                            Case Type.CustomNumItems : SetCustom(Count)
                            Case Type.RAG_Bar_NumItems : SetRAG(Count, False)
                            Case Type.RAG_Bar_NumItems_50 : SetRAG(Count, True)
                            Case Type.TrafficLight_NumItems : SetTrafficLight(Count)
                        End Select
                    End If
                End Sub
                ''' <summary>
                ''' Count colours taken in turn from the Colorful palette (5 when Count is 0 or less).
                ''' </summary>
                Private Sub SetCustom(ByVal Count As Integer)
                    ' For example, Count 15 takes the 13 Colorful entries and then wraps, so items
                    ' 13 and 14 repeat items 0 and 1.
                    If Count <= 0 Then Count = 5
                    SetFat()
                    ' The copy is needed because SetFat refills m_Colors, which is then cleared
                    ' and rebuilt from Base.
                    Dim Base As New ArrayList(m_Colors)
                    m_Colors.Clear()
                    For Index As Integer = 0 To Count - 1
                        m_Colors.Add(Base(Index Mod Base.Count))
                    Next
                End Sub
                ''' <summary>
                ''' Count colours running evenly from red over amber to green. With Half, the middle
                ''' item (the 50 % mark) is exactly amber.
                ''' </summary>
                Private Sub SetRAG(ByVal Count As Integer, ByVal Half As Boolean)
                    ' The three anchors have the same RGB values as the Colorful red, yellow and
                    ' green entries.
                    If Count <= 0 Then Count = 5
                    Dim Red As Color = Color.FromArgb(239, 47, 65)
                    Dim Amber As Color = Color.FromArgb(255, 199, 0)
                    Dim Green As Color = Color.FromArgb(102, 204, 102)
                    m_Colors.Clear()
                    For Index As Integer = 0 To Count - 1
                        ' The guard avoids dividing by zero when Count is 1; that single item is
                        ' red. With Count 5, t runs 0, 0.25, 0.5, 0.75 and 1, giving red, half
                        ' red-amber, amber, half amber-green and green.
                        Dim t As Double = If(Count = 1, 0.0, Index / (Count - 1))
                        m_Colors.Add(If(t < 0.5, Mix(Red, Amber, t * 2), Mix(Amber, Green, (t - 0.5) * 2)))
                    Next
                    ' With Count 5 the middle item is already amber. With Count 4, t at index
                    ' (4-1)\2=1 is 1/3, a red-amber mix, which is overwritten here with amber.
                    ' With fewer than 3 items nothing is replaced.
                    If Half AndAlso Count >= 3 Then
                        ' The middle item is exactly amber.
                        m_Colors((Count - 1) \ 2) = Amber
                    End If
                End Sub
                ''' <summary>
                ''' Count colours in three equal bands: red, yellow, green.
                ''' </summary>
                Private Sub SetTrafficLight(ByVal Count As Integer)
                    ' The default is 3 here, one item per band, not 5 as in the other count-based
                    ' palettes.
                    If Count <= 0 Then Count = 3
                    m_Colors.Clear()
                    For Index As Integer = 0 To Count - 1
                        ' Index*3/Count floored gives the band. With Count 5, indexes 0 to 4 give
                        ' bands 0, 0, 1, 1, 2: red, red, yellow, yellow, green. With Count 2 the
                        ' bands are 0 and 1, so no green appears.
                        Dim Band As Integer = CInt(Math.Floor(Index * 3.0 / Count))
                        Select Case Band
                            Case 0 : m_Colors.Add(Color.FromArgb(239, 47, 65))
                            Case 1 : m_Colors.Add(Color.FromArgb(255, 199, 0))
                            Case Else : m_Colors.Add(Color.FromArgb(102, 204, 102))
                        End Select
                    Next
                End Sub
                ''' <summary>
                ''' Linear interpolation per channel, with t=0 giving a and t=1 giving b. For
                ''' example, red 239 toward 255 at t=0.5 gives CInt(247.0)=247. Alpha comes out
                ''' fully opaque whatever a and b hold.
                ''' </summary>
                Private Shared Function Mix(ByVal a As Color, ByVal b As Color, ByVal t As Double) As Color
                    Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
                End Function
                ''' <summary>
                ''' Appends to the current list. A later SetColors call that rebuilds the list
                ''' discards manual additions.
                ''' </summary>
                Friend Sub AddColor(ByVal Color As Color)
                    m_Colors.Add(Color)
                End Sub
                Friend Sub AddColor(ByVal Index As Integer, ByVal Color As Color)
                    ' ArrayList.Insert accepts indexes 0 through Count and throws outside that
                    ' range.
                    m_Colors.Insert(Index, Color)
                End Sub
                Friend Sub RemoveColor(ByVal Index As Integer)
                    m_Colors.RemoveAt(Index)
                End Sub
                ''' <summary>
                ''' Removes only the first equal entry. Color equality also compares how a colour
                ''' was created, so a named colour and an ARGB colour with the same channels do not
                ''' match.
                ''' </summary>
                Friend Sub RemoveColor(ByVal Color As Color)
                    m_Colors.Remove(Color)
                End Sub
			End Class
			''' <summary>
			''' Ordered list of Column items for one role of a Serie. m_TranslatedCount is the
			''' running suffix used by CreateTranslatedName until ResetTranslatedNames sets it back
			''' to 1.
			''' </summary>
			Public Class Columns
				Dim m_Serie As Serie, m_Columns As New ArrayList, m_TranslatedCount As Integer = 1
				Sub New(ByVal Serie As Serie)
					m_Serie = Serie
				End Sub
				''' <summary>
				''' Each block starts with format version 2, which Column.ReadFromStream uses to
				''' decide which trailing fields to read.
				''' </summary>
				Friend Sub WriteToStream(ByVal Writer As BinaryWriter)
					Writer.Write(CInt(2)) : Writer.Write(CInt(m_Columns.Count))
					For Index As Integer = 0 To m_Columns.Count - 1 : CType(m_Columns(Index), Column).WriteToStream(Writer) : Next
				End Sub
				''' <summary>
				''' The block's own version is applied to every column in it, and the list is
				''' cleared first so the stream replaces its contents.
				''' </summary>
				Friend Sub ReadFromStream(ByVal Reader As BinaryReader)
					Dim Version As Integer = Reader.ReadInt32
					Dim Count As Integer = Reader.ReadInt32
					Clear() : For Index As Integer = 0 To Count - 1 : Add(New Column(Me, Version, Reader)) : Next
				End Sub
				''' <summary>
				''' Stored as Int32 in each column record, so member order is part of the stored
				''' format.
				''' </summary>
				Friend Enum Type
					Invisible
					Pool
					CategoryAxis
					Data
					ValueAxis
				End Enum
				''' <summary>
				''' One column assignment. m_Name refers to the source column, while m_InternalName
				''' identifies it within its Columns list.
				''' </summary>
				Friend Class Column
					Dim m_Columns As Columns
					Friend m_InternalName As String = "" 'Internally uniquely defined name
					Friend m_Type As Columns.Type = Columns.Type.Invisible
					Private m_CaptionKey As String = "" 'For localisation
					Private m_Caption As String = "" 'Actual displayed caption
					Friend m_Name As String = "" 'Actual column name
					Friend m_Datatype As BW2Global.DataTypeEnum
					Friend m_IsIDColumn As Boolean = False
					Friend m_TranslatedName As String = ""
					Friend m_TranslationFormat As String = "Medium"
					Friend m_ValueFormat As String = ""
					Friend m_RelatedColumns As String = ""
					Friend m_SortDescending As Boolean = False
					Friend m_IsCountMeasure As Boolean = False
					Sub New(ByVal Columns As Columns)
						m_Columns = Columns
					End Sub
					''' <summary>
					''' The list owner must be set before ReadFromStream, because SetCaption reaches
					''' the container through it.
					''' </summary>
					Friend Sub New(ByVal Columns As Columns, ByVal Version As Integer, ByVal Reader As BinaryReader)
						m_Columns = Columns : ReadFromStream(Version, Reader)
					End Sub
					''' <summary>
					''' m_Caption, m_TranslatedName and m_IsCountMeasure are not written. The
					''' caption is rebuilt from the key on read, and the other two fall back to
					''' their defaults.
					''' </summary>
					Friend Sub WriteToStream(ByVal Writer As BinaryWriter)
						Writer.Write(m_InternalName & vbNullString)
						Writer.Write(CInt(m_Type))
						Writer.Write(m_CaptionKey & vbNullString)
                        Writer.Write(m_Name & vbNullString)
                        Writer.Write(CInt(m_Datatype))
                        Writer.Write(m_IsIDColumn)
                        Writer.Write(m_TranslationFormat & vbNullString)
                        Writer.Write(m_ValueFormat & vbNullString)
                        Writer.Write(m_SortDescending)
                        Writer.Write(m_RelatedColumns)
					End Sub
                    ''' <summary>
                    ''' Version 0 reads the base fields, version 1 adds the sort flag, and version 2
                    ''' adds the related columns. Fields missing from older data keep their initial
                    ''' values.
                    ''' </summary>
                    Friend Sub ReadFromStream(ByVal Version As Integer, ByVal Reader As BinaryReader)
                        If Version >= 0 Then
                            m_InternalName = Reader.ReadString
                            m_Type = CType(Reader.ReadInt32, Columns.Type)
                            SetCaption(Reader.ReadString)
                            m_Name = Reader.ReadString
                            m_Datatype = CType(CInt(Reader.ReadInt32), BW2Global.DataTypeEnum)
                            m_IsIDColumn = Reader.ReadBoolean
                            m_TranslationFormat = Reader.ReadString
                            m_ValueFormat = Reader.ReadString
                        End If
                        If Version > 0 Then m_SortDescending = Reader.ReadBoolean
                        If Version > 1 Then m_RelatedColumns = Reader.ReadString
                    End Sub
                    Public ReadOnly Property CaptionKey() As String
                        Get
                            Return m_CaptionKey
                        End Get
                    End Property
                    Public ReadOnly Property Caption() As String
                        Get
                            Return m_Caption
                        End Get
                    End Property
                    ''' <summary>
                    ''' Returns True only when the key changed and the caption was looked up again;
                    ''' otherwise it returns the Boolean default False.
                    ''' </summary>
                    Public Function SetCaption(ByVal Key As String) As Boolean
                        If m_CaptionKey <> Key Then
                            m_CaptionKey = Key
                            m_Caption = m_Columns.m_Serie.m_Series.m_Container.BusinessItem.GetCaptionByKey(m_CaptionKey)
                            Return True
                        End If
                    End Function
                End Class
                ''' <summary>
                ''' Adds the column unsorted and untranslated, using the source column's own value
                ''' format.
                ''' </summary>
                Public Sub Add(ByVal Column As Tools.Column)
                    Add(Column, "", "", "", False, Column.ValueFormat, False)
                End Sub
                ''' <summary>
                ''' The internal name is made unique within this list before the column is added. A
                ''' non-empty Translation marks the column as an ID column but is not stored
                ''' anywhere.
                ''' </summary>
                Friend Sub Add(ByVal Column As Tools.Column, ByVal TranslatedColumnName As String, ByVal Translation As String, ByVal TranslationFormat As String, ByVal SortDescending As Boolean, ByVal ValueFormat As String, Optional ByVal IsCountMeasure As Boolean = False)
                    Dim NewColumn As New Column(Me)
                    NewColumn.m_InternalName = CreateInternalName(Column.Name)
					NewColumn.m_Name = Column.Name : NewColumn.m_Datatype = Column.DataType : NewColumn.m_IsIDColumn = Column.IDColumn OrElse Translation <> ""
					NewColumn.m_TranslatedName = TranslatedColumnName : NewColumn.m_TranslationFormat = TranslationFormat
                    NewColumn.m_SortDescending = SortDescending : NewColumn.m_ValueFormat = ValueFormat
                    NewColumn.m_IsCountMeasure = IsCountMeasure
					Add(NewColumn)
				End Sub
				''' <summary>
				''' Returns True when added. Nothing or an instance already in the list is ignored
				''' and returns False.
				''' </summary>
				Friend Function Add(ByVal Column As Column) As Boolean
					If Column IsNot Nothing AndAlso m_Columns.Contains(Column) = False Then
						m_Columns.Add(Column) : Return True
					End If
				End Function
				Friend Function Remove(ByVal Column As Column) As Boolean
					If Column IsNot Nothing AndAlso m_Columns.Contains(Column) Then
						m_Columns.Remove(Column) : Return True
					End If
				End Function
				Public Sub Clear()
					m_Columns.Clear()
				End Sub
				Friend ReadOnly Property Count() As Integer
					Get
						Return m_Columns.Count
					End Get
				End Property
                ''' <summary>
                ''' Out-of-range reads return Nothing, and out-of-range writes are ignored rather
                ''' than thrown.
                ''' </summary>
                Default Friend Property Item(ByVal Index As Integer) As Column
                    Get
                        If Index >= 0 AndAlso Index < m_Columns.Count Then Return CType(m_Columns(Index), Column)
                    End Get
                    Set(ByVal value As Column)
                        If Index >= 0 AndAlso Index < m_Columns.Count Then m_Columns(Index) = value
                    End Set
                End Property
                ''' <summary>
                ''' Linear search that returns the first column whose internal name matches, or
                ''' Nothing when none does.
                ''' </summary>
                Default Friend Property Item(ByVal InternalName As String) As Column
                    Get
                        For Index As Integer = 0 To m_Columns.Count - 1
                            Dim Column As Column = CType(m_Columns(Index), Column)
                            If Column.m_InternalName = InternalName Then Return Column
                        Next
                    End Get
                    Set(ByVal value As Column)
                        For Index As Integer = 0 To m_Columns.Count - 1
                            If CType(m_Columns(Index), Column).m_InternalName = InternalName Then
                            End If
                        Next
                    End Set
                End Property
                Friend Function ContainsKey(ByVal InternalName As String) As Boolean
                    For Index As Integer = 0 To m_Columns.Count - 1
                        Dim Column As Column = CType(m_Columns(Index), Column)
                        If Column.m_InternalName = InternalName Then Return True
                    Next
                End Function
                ''' <summary>
                ''' An empty name yields the first free "Column.N", so with Column.1 taken it
                ''' returns Column.2. A duplicate name such as Sales yields the first free
                ''' "Multiple(Sales)N", starting at Multiple(Sales)1. A new name is returned
                ''' unchanged.
                ''' </summary>
                Friend Function CreateInternalName(ByVal ColumnName As String) As String
                    Dim ColName As String = ColumnName
                    If ColumnName = "" Then
                        Dim Count As Integer = 1
                        While ContainsKey("Column." & Count.ToString)
                            Count += 1
                        End While
                        ColName = "Column." & Count.ToString
                    ElseIf ContainsKey(ColumnName) Then
                        Dim Count As Integer = 1
                        While ContainsKey("Multiple(" & ColumnName & ")" & Count.ToString)
                            Count += 1
                        End While
                        ColName = "Multiple(" & ColumnName & ")" & Count.ToString
                    End If
                    Return ColName
                End Function
                ''' <summary>
                ''' Probes the table for the first free "Translated"+name+counter. The counter is
                ''' not advanced past the returned name, so calling again before the column is added
                ''' returns the same name. For example, with TranslatedAmount1 present, the result
                ''' is TranslatedAmount2 and the counter stays at 2.
                ''' </summary>
                Friend Function CreateTranslatedName(ByVal Table As Tools.Table, ByVal ColName As String) As String
                    While Table.Columns.Exists("Translated" & ColName & m_TranslatedCount.ToString)
                        m_TranslatedCount += 1
                    End While
                    Return "Translated" & ColName & m_TranslatedCount.ToString
                End Function
                ''' <summary>
                ''' Only columns whose m_Name exists in Table are updated; the others keep their
                ''' previous data type.
                ''' </summary>
                Friend Sub ResetDatatypes(ByVal Table As Tools.Table)
					For Index As Integer = 0 To m_Columns.Count - 1
						Dim Column As Column = CType(m_Columns(Index), Column)
						If Table.Columns.Exists(Column.m_Name) Then Column.m_Datatype = Table.Columns.Column(Column.m_Name).DataType
					Next
				End Sub
				''' <summary>
				''' Clears every translated name and restarts the counter, so the next
				''' CreateTranslatedName probe begins at 1.
				''' </summary>
				Friend Sub ResetTranslatedNames()
					For Index As Integer = 0 To m_Columns.Count - 1 : CType(m_Columns(Index), Column).m_TranslatedName = "" : Next
					m_TranslatedCount = 1
				End Sub
				''' <summary>
				''' Builds the text shown for a column. Caption Revenue with name REV gives "Revenue
				''' (REV)". A caption equal to the name, or empty, gives the name alone, or the
				''' internal name when the name is empty as well. A translated column always shows
				''' the translated name in brackets.
				''' </summary>
				Private Function GetDescription(ByVal Column As Column, ByVal List As SortedList) As String
					Dim Description As String = ""
					With Column
						If .m_TranslatedName = "" Then
                            If .Caption <> "" AndAlso .Caption <> .m_Name Then
                                Description = .Caption & " (" & .m_Name & ")"
                            ElseIf .m_Name = "" Then
                                Description = .m_InternalName
                            Else
                                Description = .m_Name
                            End If
                        ElseIf .Caption <> "" Then
                            Description = .Caption & " (" & .m_TranslatedName & ")"
                        ElseIf .m_Name = "" Then
                            Description = .m_InternalName & " (" & .m_TranslatedName & ")"
                        Else
                            Description = .m_Name & " (" & .m_TranslatedName & ")"
						End If
					End With
					' Makes the text unique within List. The first clash adds " (2)", then " (3)",
					' and so on.
					Dim ModifiedDescription As String = Description, Index As Integer = 1
					While List.ContainsKey(ModifiedDescription)
						Index += 1 : ModifiedDescription = Description & " (" & CStr(Index) & ")"
					End While
					Return ModifiedDescription
				End Function
				''' <summary>
				''' Items come out in the SortedList order of their descriptions, not in column
				''' order. An empty list returns an empty ListItems.
				''' </summary>
				Friend Function GetList() As Tools.ListItems
					Dim List As Tools.ListItems = New Tools.ListItems(False)
					If m_Columns.Count <= 0 Then Return List
					Dim ListItems As SortedList = GetList(List, Nothing)
					For Index As Integer = 0 To ListItems.Count - 1 : List.Add(CType(ListItems.GetByIndex(Index), Tools.ListItem)) : Next
					Return List
				End Function
				''' <summary>
				''' Passing the same StoreList across several Columns lists keeps descriptions
				''' unique across all of them. That uniqueness is what lets SortedList.Add succeed,
				''' since it throws on a duplicate key.
				''' </summary>
				Friend Function GetList(ByVal List As Tools.ListItems, ByVal StoreList As SortedList) As SortedList
					If StoreList Is Nothing Then StoreList = New SortedList
					If m_Columns.Count <= 0 Then Return StoreList
					For Index As Integer = 0 To m_Columns.Count - 1
						Dim Column As Column = CType(m_Columns(Index), Column)
						Dim Description As String = GetDescription(Column, StoreList)
						StoreList.Add(Description, New Tools.ListItem(Column, Description, List))
					Next : Return StoreList
				End Function
			End Class
			''' <summary>
			''' Stored as Int32 by Serie.WriteToStream.
			''' </summary>
			Friend Enum InscriptionType
				None
				Values
				Names
			End Enum
			''' <summary>
			''' Plot rows of a Serie. Each row maps a category value to a Decimal taken from a
			''' table.
			''' </summary>
			Friend Class DataRows
                Implements IDisposable
                Private m_Rows As New ArrayList
                Friend Sub Dispose() Implements IDisposable.Dispose
                    Clear() : m_Rows = Nothing
                End Sub
                Friend Sub Add(ByVal Table As Tools.Table, ByVal XIndex As Integer, ByVal ColumnIndex As Integer, ByVal Caption As String)
                    Dim Row As New DataRow(Me, Table, XIndex, ColumnIndex, Caption)
                    m_Rows.Add(Row)
                End Sub
                ''' <summary>
                ''' Rows are disposed before the list is emptied.
                ''' </summary>
                Friend Sub Clear()
                    For Index As Integer = 0 To m_Rows.Count - 1 : CType(m_Rows(Index), DataRow).Dispose() : Next
                    m_Rows.Clear()
                End Sub
                ''' <summary>
                ''' Returns Nothing for an index outside the list.
                ''' </summary>
                Default Friend ReadOnly Property Item(ByVal Index As Integer) As DataRow
                    Get
                        If Index >= 0 AndAlso Index < m_Rows.Count Then Return CType(m_Rows(Index), DataRow)
                    End Get
                End Property
                Friend Function Count() As Integer
                    Return m_Rows.Count
                End Function
                ''' <summary>
                ''' One plotted row: category value to Decimal, plus the fill colour, legend caption
                ''' and region used for drawing it.
                ''' </summary>
                Friend Class DataRow
                    Implements IDisposable
                    Private m_Rows As DataRows
                    Private m_Arr As New Hashtable
                    Friend m_FillColor As Color
                    Friend m_LegendCaption As String = ""
                    Friend m_Region As Chart.RegionInfo
                    Sub New(ByVal DataRows As DataRows, ByVal Table As Tools.Table, ByVal XIndex As Integer, ByVal ColumnIndex As Integer, ByVal Caption As String)
                        m_Rows = DataRows
                        ' When the indexes fail this check, the row stays empty and has no legend
                        ' caption.
                        If ColumnIndex >= 0 AndAlso ColumnIndex <= Table.Columns.Count AndAlso XIndex >= 0 AndAlso XIndex <= Table.Columns.Count Then
                            m_LegendCaption = Caption
                            For TableRowIndex As Integer = 0 To Table.RowCount - 1
                                ' Hashtable.Add throws on a duplicate or Nothing key, so the
                                ' category column must hold distinct, non-null values. Each value
                                ' cell is converted to Decimal.
                                m_Arr.Add(Table.GetValue(TableRowIndex, XIndex), CType(Table.GetValue(TableRowIndex, ColumnIndex), Decimal))
                            Next
                        End If
                    End Sub
                    Friend Sub Dispose() Implements IDisposable.Dispose
                        m_Arr = Nothing : m_Rows = Nothing : m_Region.Dispose()
                    End Sub
                    Default Friend ReadOnly Property Value(ByVal Key As Object) As Decimal
                        Get
                            ' A missing key gives Nothing from the Hashtable, which CDec turns
                            ' into 0.
                            Return CDec(m_Arr.Item(Key))
                        End Get
                    End Property
                    Friend ReadOnly Property Index() As Integer
                        Get
                            ' The position in the owning list, or -1 once the row has been removed
                            ' from it.
                            Return m_Rows.m_Rows.IndexOf(Me)
                        End Get
                    End Property
                    Friend Function Count() As Integer
                        Return m_Arr.Count
                    End Function
                    ''' <summary>
                    ''' An empty row returns Decimal.MinValue.
                    ''' </summary>
                    Friend Function MaxValue() As Decimal
                        Dim Value As Decimal = Decimal.MinValue
                        Dim KeyEnumerator As IEnumerator = m_Arr.Keys.GetEnumerator
                        While KeyEnumerator.MoveNext
                            Value = Math.Max(Value, CDec(m_Arr.Item(KeyEnumerator.Current)))
                        End While
                        Return Value
                    End Function
                    ''' <summary>
                    ''' Entries equal to Decimal.MinValue are skipped. For values 3,
                    ''' Decimal.MinValue and 7 the result is 3, and an empty row returns
                    ''' Decimal.MaxValue.
                    ''' </summary>
                    Friend Function MinValue() As Decimal
                        Dim Value As Decimal = Decimal.MaxValue
                        Dim KeyEnumerator As IEnumerator = m_Arr.Keys.GetEnumerator
                        While KeyEnumerator.MoveNext
                            If CDec(m_Arr.Item(KeyEnumerator.Current)) <> Decimal.MinValue Then
                                Value = Math.Min(Value, CDec(m_Arr.Item(KeyEnumerator.Current)))
                            End If
                        End While
                        Return Value
                    End Function
                End Class
            End Class
        End Class
    End Class
End Namespace
