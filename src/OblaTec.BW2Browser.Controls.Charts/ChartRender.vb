' Lays out and paints a chart on a GDI+ surface: axes with tick marks and labels, gridlines, bar,
' line, area, pie and donut series, the text drawn on or over bars, and the legend. The caller
' first assigns Graphic, Font and Draw. Measuring uses m_Graphic, while painting goes through
' m_Draw.GetGraphics(). The layout methods run before drawing and write their results back into
' the axes and series, such as label directions, the bar text direction and the bar text font, and
' the drawing methods later read them. DrawSeries also stores the chart area that the pie and
' donut geometry is computed from. The nested Colors class supplies the palette lists that every
' fill and legend square indexes modulo their length.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Skin
Imports Nortavex

Public Class ChartRender

	#Region "Members"
	''' <summary>
	''' Resolved once when the instance is created. It supplies the "empty" placeholder for blank
	''' labels and the translated week, weekday and quarter words.
	''' </summary>
	Private ReadOnly translationService As ITranslationService = ContainerFactory.GetItem(Of ITranslationService)(Nothing)
	''' <summary>
	''' Used only to measure text, so it must be assigned before any Calculate... or layout method
	''' runs.
	''' </summary>
	Private m_Graphic As Graphics
	''' <summary>
	''' Drawing target. Series, axes and legend paint through its GetGraphics() and FontBrush.
	''' </summary>
	Private m_Draw As Drawing
	Private m_Font As Font
	Private m_Colors As Colors
	''' <summary>
	''' Font for text over bars. GetLenMaxText sets it to either m_Font or a smaller font it created
	''' itself. It stays Nothing until one of those overloads has run.
	''' </summary>
	Private m_BarTxtFont As Font
	Private m_chart As ChartControl
	Private m_ChartStyle As ChartStyle
	''' <summary>
	''' Assigned through the ChartArea property or by DrawSeries. CalculatePiePosition reads it to
	''' size and centre pies and donuts.
	''' </summary>
	Private m_ChartArea As ChartControl.DrawContainer
	''' <summary>
	''' Side of the square pie bounding box, written by CalculatePiePosition.
	''' </summary>
	Private m_PieWidth As Single
	''' <summary>
	''' Top-left corner of the pie bounding box, written by CalculatePiePosition.
	''' </summary>
	Private m_PiePoint As PointF
	#End Region

	Public Enum IndicatorType
		Overlayed = 0
		NextTo = 1
		Stacked = 2
	End Enum

	Public Enum SortType
		Acsending = 1
		Descending = 2
	End Enum

	''' <summary>
	''' Its values select the layout and drawing branch in every Select Case of this class.
	''' </summary>
	Public Enum ChartType
		Area = 0
		Bar = 1
		Donut = 2
		Line = 3
		Pie = 4
		StackedBar = 5
	End Enum

	''' <summary>
	''' Colors.GetColorList also reuses this value as the blue component of the ShadesBlue base
	''' colour.
	''' </summary>
	Public Const CHARTCONTROL_SIZE_HEIGHT As Integer = 200
	Public Const CHARTCONTROL_SIZE_WIDTH As Integer = 300

	''' <summary>
	''' Added to the width reserved for Y-axis labels and subtracted from the usable legend width.
	''' </summary>
	Public Const CHARTAREA_OFFSET As Integer = 10

	Public Const AXES_NODE_TEXTOFFSET As Integer = 5
	Public Const AXES_GRIDBORDER_WIDTH As Integer = 1

	Public Const AXISX_SPACE_TEXT As Integer = 5
	Public Const AXISX_NODE_OFFSET As Integer = 3
	Public Const AXISY_NODE_WIDTH As Integer = 3

	''' <summary>
	''' Inset of the legend contents, and the vertical gap added after each series block in
	''' DrawLegend and IsOutOfLegendArea.
	''' </summary>
	Public Const LEGEND_PADDING As Integer = 15
	Public Const LEGEND_LINE_SPACE As Integer = 15
	Public Const LEGEND_NODE_SPACE As Integer = 5
	Public Const LEGEND_NODE_LINE_SPACE As Integer = 2
	Public Const LEGEND_SQUARE_WIDTH As Integer = 10

	Public Const LEGEND_RATE As Integer = 5

	Public Const LINE_WIDTH_OFFSET As Integer = 4

	''' <summary>
	''' When an axis TextFormat equals "month" (case ignored), FormatAxisTextValue prints month
	''' numbers 1 to 12 as month names. A format containing "quarter" has that word translated
	''' before formatting.
	''' </summary>
	Public Const VALUEFORMAT_MONTH As String = "month"
	Public Const VALUEFORMAT_QUARTER As String = "quarter"

	''' <summary>
	''' Only the chart, the style and a palette helper are set here. The graphics, font and draw
	''' target arrive later through the write-only properties.
	''' </summary>
	Public Sub New(ByVal Chart As ChartControl, ByVal chartStyle As ChartStyle)
		m_chart = Chart
		m_Colors = New Colors()
		m_ChartStyle = chartStyle
	End Sub


	''' <summary>
	''' Measuring surface for all text sizes computed by the layout methods.
	''' </summary>
	Public WriteOnly Property Graphic() As Graphics
		Set(ByVal value As Graphics)
			m_Graphic = value
		End Set
	End Property

	Public WriteOnly Property Font() As Font
		Set(ByVal value As Font)
			m_Font = value
		End Set
	End Property

	Public WriteOnly Property Draw() As Drawing
		Set(ByVal value As Drawing)
			m_Draw = value
		End Set
	End Property

	''' <summary>
	''' Lets layout code set the area before pie geometry is needed. DrawSeries overwrites it on
	''' every call.
	''' </summary>
	Public WriteOnly Property ChartArea() As ChartControl.DrawContainer
		Set(ByVal value As ChartControl.DrawContainer)
			m_ChartArea = value
		End Set
	End Property

	#Region "Axes Rendering"
	''' <summary>
	''' For the Y axis, returns the label column width: the widest label (the largest node value as
	''' an integer) plus tick, text gap and chart offset. A 24 px label gives 24 + 3 + 5 + 10 = 42.
	''' For the X axis, Height is the total band below the axis, starting at 18 px and adding each
	''' column row plus 5 px between rows. Width is the longest text of the last column measured.
	''' </summary>
	Public Function CalculateAxisTextSize(ByVal Axis As ChartAxes.Axis, Optional ByVal FirstNodeText As String = "") As SizeF
		Dim StringSize As SizeF
		If Axis.Type = ChartAxes.AxisType.AxisY Then
			Dim MaxLen As Double =Axis.GetYMaxNodeValue
			Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, CInt(MaxLen).ToString, m_Font)
			StringSize = New SizeF(TextSize.Width + AXISY_NODE_WIDTH + AXES_NODE_TEXTOFFSET + CHARTAREA_OFFSET, TextSize.Height)

		ElseIf Axis.Type = ChartAxes.AxisType.AxisX Then
			Dim W As Single =18
			Dim SingleW As Single =0
			Dim No As Integer =Axis.CountValueColumns

			For I As Integer =0 To No - 1
				Dim Text As String = GetXAxisMaxLenText(Axis, I)
				' A column whose values all format to empty text is still measured with a
				' placeholder word, so its row keeps a height.
				If Text.Equals("") Then Text = "blank"
				Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, Text, m_Font)
				SingleW =TextSize.Width

				' Direction decides what each row costs: horizontal adds the text height, vertical
				' adds the text width, and rotated adds the 45° extent plus CHARTAREA_OFFSET. Two
				' horizontal rows of 13 px give 18 + 13 + 5 + 13 = 49.
				Dim Dir As ChartAxes.AxisTextDirection = CType(Axis.TextDirection(I), ChartAxes.AxisTextDirection)
				If Dir = ChartAxes.AxisTextDirection.Horizotal Then
					W +=TextSize.Height
				Else
					If Dir = ChartAxes.AxisTextDirection.Vertical Then
						W +=TextSize.Width
					Else
						Dim offset As Single =0
						offset =CalculateAxisTextOffset(Text)
						W += offset + CHARTAREA_OFFSET
					End If
				End If

				' The 5 px gap between rows matches the gap GetXAxisTextYPosition leaves when it
				' places the baselines.
				If (I < No - 1) Then W +=5

			Next I

			StringSize = New SizeF(SingleW, W)
		End If

		Return StringSize
	End Function


	''' <summary>
	''' Computes how far the first X label sticks out past its node, so the caller can reserve room.
	''' Multi-column axes return an empty size. Horizontal labels on line or area charts are centred
	''' on the point, so half the text width overhangs, while bar labels sit inside their slot and
	''' need none. Rotated labels overhang by width/√2, less half a slot for bars. For example, 100
	''' px text on a 400 px axis with 10 bars gives 70.7 − 20 = 50.7. Vertical labels return zero.
	''' </summary>
	Public Function CalculateNodeTextOffset(XAxis As ChartAxes.Axis, IndexNode As Integer, Optional XAxisLen As Single = 0) As SizeF


		Dim ReturnValue As SizeF
		Dim SizeOffset As New SizeF
		If (XAxis.IsMultiColumnValue = False) Then
			Dim Text As String = FormatAxisTextValue(XAxis, CType(XAxis(0).Value, ArrayList)(0), 0)
			Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, Text, m_Font)
			Dim NodeWidth As Single =0
			Dim NodeH As Single =0

			Dim Dir As ChartAxes.AxisTextDirection = CType(XAxis.TextDirection(0), ChartAxes.AxisTextDirection)
			If Dir = ChartAxes.AxisTextDirection.Horizotal Then
				If XAxis.ChartType = ChartType.Area Or XAxis.ChartType = ChartType.Line Then
					NodeWidth =(TextSize.Width / 2)
				ElseIf XAxis.ChartType = ChartType.Bar Or XAxis.ChartType = ChartType.StackedBar Then
					NodeWidth =0
				End If
				NodeH =TextSize.Height
			ElseIf Dir = ChartAxes.AxisTextDirection.Rotated Then
				If XAxis.ChartType = ChartType.Area Or XAxis.ChartType = ChartType.Line Then

					NodeWidth =CalculateAxisTextOffset(Text)
				ElseIf XAxis.ChartType = ChartType.Bar Or XAxis.ChartType = ChartType.StackedBar Then
					NodeWidth =CalculateAxisTextOffset(Text) - (XAxisLen / (XAxis.CountNodes * 2))
				End If
				NodeH =NodeWidth
			End If

			ReturnValue  =New SizeF(NodeWidth, NodeH)
		Else
			ReturnValue = SizeOffset
		End If
		Return ReturnValue
	End Function

	''' <summary>
	''' Node spacing is AxisLength/CountNodes for bars, which sit in slots, and
	''' AxisLength/(CountNodes−1) for lines and areas, whose points lie on both ends. Each value
	''' column's longest label is then tested against CountMinNodes(i) spacings. For example, 300 px
	''' with 10 bars gives 30 px per slot, so a column with CountMinNodes 3 has 90 px. For any other
	''' chart type the spacing stays 0, so any non-empty label fails the fit test.
	''' </summary>
	Public Sub SetTextDirection(Axis As ChartAxes.Axis, AxisLength As Single)

		Dim NoVal As Integer =Axis.CountValueColumns
		Dim NodeLen As Single =0

		Select Case Axis.ChartType
			Case ChartType.Bar, ChartType.StackedBar
				NodeLen =AxisLength / Axis.CountNodes
			Case ChartType.Line, ChartType.Area
				NodeLen =AxisLength / (Axis.CountNodes - 1)
		End Select

		Dim IsMultiColumn As Boolean =False
		If (NoVal > 1) Then IsMultiColumn = True

		For i As Integer =0 To NoVal - 1
			Dim NoMinNodes As Integer =Axis.CountMinNodes(i)
			Dim MaxText As String = GetXAxisMaxLenText(Axis, i)

			Dim IsMonth As Boolean =False
			If Axis.TimeScaleType = ChartAxes.AxisXType.Month Then IsMonth = True

			Dim Dir  As ChartAxes.AxisTextDirection = GetTextDirection(NoMinNodes * NodeLen, MaxText, IsMultiColumn, IsMonth)

			Axis.SetTextDirection(i, Dir)
		Next i

	End Sub

	''' <summary>
	''' Text that fits in NodeLen stays horizontal. Otherwise multi-column axes and month scales use
	''' vertical text, because their labels span grouped slots or sit in narrow day slots, and
	''' everything else is rotated 45°.
	''' </summary>
	Private Function GetTextDirection(NodeLen As Single, Text As String, Optional IsMultiColumn As Boolean = True, Optional IsMonth As Boolean = False) As ChartAxes.AxisTextDirection
		Dim Dir As ChartAxes.AxisTextDirection

		If (m_chart.Skin.ControlSkin.MeasureString(m_Graphic, Text, m_Font).Width > NodeLen) Then
			If IsMultiColumn Then
				Dir = ChartAxes.AxisTextDirection.Vertical
			Else
				If IsMonth Then
					Dir = ChartAxes.AxisTextDirection.Vertical
				Else
					Dir = ChartAxes.AxisTextDirection.Rotated
				End If
			End If
		Else
			Dir = ChartAxes.AxisTextDirection.Horizotal
		End If

		Return Dir
	End Function

	''' <summary>
	''' Returns how many Y node steps to add (positive) or how many could be dropped (negative) so
	''' the text over the tallest bar still fits under the top of the Y axis. It returns 0 when any
	''' length is non-positive, when there is no text, when the text sits inside the bars, when the
	''' maximum is 0, or when the text alone is as long as the axis. An exception is logged and the
	''' function yields the default 0.
	''' </summary>
	Public Function CalculateNoAddedYNodes(YAxis As ChartAxes.Axis, XAxis As ChartAxes.Axis, Serie As ChartSeries.Serie, CategoryNodeLen As Single, SelectedDate As DateTime, MaxSerieValue As Double, Optional TimeScaleType As ChartAxes.AxisXType = ChartAxes.AxisXType.Normal, Optional SumLegCount As Integer = -1) As Integer
		Try
			If YAxis.Length <= 0 Or XAxis.Length <= 0 Or CategoryNodeLen <= 0 Then
				Return 0
			End If

			If Serie.BarTextRender = ChartSeries.BarRenderText.None Or Serie.TextPosition = ChartSeries.TextPosition.Inside Then
				Return 0
			End If

			Dim MaxValue As Double =0
			Dim IsStacked As Boolean =False
			If Serie.Type = ChartType.StackedBar Then IsStacked = True

			' The maximum the text must clear depends on the time scale. A year scale takes the
			' selected year, a normal scale takes the overall maximum (or the largest stacked
			' column total for stacked bars), and the other scales take the period around
			' SelectedDate.
			If TimeScaleType = ChartAxes.AxisXType.Year Then
				MaxValue =Serie.GetInternalMaxByYear(SelectedDate.Year, XAxis, IsStacked)
			ElseIf TimeScaleType = ChartAxes.AxisXType.Normal Then
				If IsStacked Then
					MaxValue =XAxis.CalculateExternalMaxStackedValue(Serie.DataTable, Serie.ColumnData, Serie.ColumnCategoryAxis)
				Else
					MaxValue =Serie.GetInternalMaxValue()
				End If
			Else
				MaxValue =Serie.GetInternalMaxByTime(SelectedDate, TimeScaleType, XAxis)
			End If

			If MaxValue = 0 Then
				Return 0
			End If

			Dim MaxText As String =""
			If Serie.BarTextRender = ChartSeries.BarRenderText.Value Then
				MaxText =Format(MaxValue, Serie.ColumnData.ValueFormat)
			ElseIf Serie.BarTextRender = ChartSeries.BarRenderText.LegendValue Then
				MaxText =CStr(Serie.Legend.GetMaxValue())
			End If

			Dim SerieWidth As Single =0
			' −1 lets the series compute its own bar width. A positive count instead splits the
			' category slot into 5n+1 units and gives each bar 4 of them: 120 px with 2 legends
			' gives 120/11×4 ≈ 43.6 px. A count of 0 leaves the width at 0.
			If SumLegCount = -1 Then
				SerieWidth =Serie.CalculateExternalSerieWidth(CategoryNodeLen)
			ElseIf SumLegCount > 0 Then
				SerieWidth =CategoryNodeLen / (4 * SumLegCount + SumLegCount + 1) * 4
			End If

			' Also sets the series text direction and m_BarTxtFont as a side effect, and
			' DrawBarRenderTxt_Over relies on them.
			Dim LenMaxText As Single =GetLenMaxText(MaxText, Serie, SerieWidth)
			If YAxis.Length <= LenMaxText Then
				Return 0
			End If

			' The step is taken from the first two Y nodes, so the axis needs at least two nodes.
			' Both values are converted to integers first.
			Dim NodeStep As Integer =CInt(YAxis(1).Value) - CInt(YAxis(0).Value)
			Dim YMaxValue As Double =CDbl(YAxis.GetMaxValue())
			Dim ValueLen As Double =MaxValue * YAxis.Length / YMaxValue
			Dim NoAddedNodes As Integer =0
			Dim IsAdded As Boolean =False

			' Raises the Y maximum one step at a time until bar height plus text fits. With length
			' 200, maximum 100, step 20, MaxValue 95 and text 20: the bar is 190 px and 200 ≤ 210,
			' so the maximum becomes 120 and the bar 158.3 px, the test fails, and 1 is returned.
			While YAxis.Length <= LenMaxText + ValueLen
				NoAddedNodes +=1
				YMaxValue +=NodeStep
				ValueLen =MaxValue * YAxis.Length / YMaxValue
				IsAdded = True
			End While

			' When no step was added, counts the whole node spacings free above bar and text. It
			' reports them as removable only if the remaining nodes still exceed those the largest
			' value reaches. Example: 10 nodes of 20 px, text 15, bar 100 gives floor(85/20) = 4
			' free nodes. If the values reach 5 nodes, 10 − 4 > 5, so −4 is returned.
			If Serie.TextPosition = ChartSeries.TextPosition.Over AndAlso YAxis.NodeLength > 0 AndAlso Not IsAdded AndAlso LenMaxText > 0 Then
				Dim NoValueNodes As Integer =CInt(Math.Floor(MaxSerieValue * YAxis.CountNodes() / CDbl(YAxis.GetMaxValue())))
				Dim NoFreeNodes As Integer =CInt(Math.Floor((YAxis.Length - (LenMaxText + ValueLen)) / YAxis.NodeLength))
				If YAxis.CountNodes() - NoFreeNodes > NoValueNodes Then
					NoAddedNodes =NoFreeNodes * -1
				End If
			End If

			Return NoAddedNodes
		Catch ex As Exception
			m_chart.Portal.Trace.Log(ex, m_chart)
		End Try
	End Function

	''' <summary>
	''' Returns the vertical space the over-bar text needs and sets the series text direction and
	''' m_BarTxtFont. Text no wider than the bar stays horizontal and costs its height. Wider text
	''' turns vertical and tries a pixel font 2 smaller than the bar width (or than the text height
	''' if that is smaller). For example, text 40×14 on a 10 px bar tries an 8 px font. If that font
	''' measures shorter than 14 it is kept and its width is the cost; otherwise the full width with
	''' m_Font is used.
	''' </summary>
	Private Function GetLenMaxText(MaxText As String, Serie As ChartSeries.Serie, SerieW As Single) As Single
		Try
			Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, m_Font)
			Dim LenText As Single

			If TextSize.Width > SerieW Then
				Serie.TextRenderDirection = ChartAxes.AxisTextDirection.Vertical
				Dim FontSize As Single
				If TextSize.Height > SerieW Then
					If SerieW > 2 Then
						FontSize =SerieW - 2
					Else
						FontSize =SerieW
					End If
				ElseIf TextSize.Height > 2 Then
					FontSize =TextSize.Height - 2
				Else
					FontSize =TextSize.Height
				End If

				Dim SmallFont As New Font(m_Font.FontFamily, FontSize, m_Font.Style, GraphicsUnit.Pixel)
				If m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, SmallFont).Height < TextSize.Height Then
					LenText =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, SmallFont).Width
					' The previous reduced font is disposed before it is replaced. m_Font itself
					' is never disposed here, because it is also the axis and legend font.
					If m_BarTxtFont IsNot Nothing AndAlso m_BarTxtFont IsNot m_Font Then m_BarTxtFont.Dispose()
					m_BarTxtFont = SmallFont
				Else
					LenText =TextSize.Width
					SmallFont.Dispose()
					m_BarTxtFont = m_Font
				End If
			Else
				Serie.TextRenderDirection = ChartAxes.AxisTextDirection.Horizotal
				LenText =TextSize.Height
				m_BarTxtFont = m_Font
			End If

			Return LenText
		Catch ex As Exception
			m_chart.Portal.Trace.Log(ex, m_chart)
		End Try
	End Function

	''' <summary>
	''' Same fitting as CalculateNoAddedYNodes, but for all series together. It uses the summed
	''' maximum and the list-wide text type, where Mix picks the longer string of formatted value
	''' and legend text. Bars are assumed to be 4/6 of the category slot. The starting maximum comes
	''' from GetYMaxNodeValue. Once the count is known, each series gets its own text direction.
	''' </summary>
	Public Function CalculateSumAddedYNodes(YAxis As ChartAxes.Axis, XAxis As ChartAxes.Axis, ListSeries As ChartSeries, CategoryNodeLen As Single, SelectedDate As DateTime, MaxSerieValue As Double, Optional TimeScaleType As ChartAxes.AxisXType = ChartAxes.AxisXType.Normal) As Integer
		If YAxis.Length <= 0 Or XAxis.Length <= 0 Or CategoryNodeLen <= 0 Then
			Return 0
		End If

		ListSeries.SetBarRenderTxtType()
		Dim MaxText As String =""
		Dim MaxValue As Double

		If TimeScaleType = ChartAxes.AxisXType.Normal Then
			MaxValue =ListSeries.GetInternalSumMaxValue()
		Else
			MaxValue =ListSeries.GetInternalSumMaxByTime(SelectedDate, TimeScaleType, XAxis)
		End If

		If MaxValue = 0 Then
			Return 0
		End If

		Select Case ListSeries.RenderTextType
			Case ChartSeries.ListRenderText.LegendValue
				MaxText =ListSeries.GetMaxLegendText()
			Case ChartSeries.ListRenderText.Value
				MaxText =Format(MaxValue, ListSeries.FormatMaxValue)
			Case ChartSeries.ListRenderText.Mix
				Dim strValue As String =Format(MaxValue, ListSeries.FormatMaxValue)
				Dim strLegend As String =ListSeries.GetMaxLegendText()
				If strValue.Length > strLegend.Length Then
					MaxText =strValue
				Else
					MaxText =strLegend
				End If
		End Select

		' This overload sets only m_BarTxtFont. The per-series directions are set afterwards by
		' SetTxtRenderDirection.
		Dim LenMaxText As Single =GetLenMaxText(MaxText, CategoryNodeLen)
		If YAxis.Length <= LenMaxText Then
			Return 0
		End If

		Dim NodeStep As Integer =CInt(YAxis(1).Value) - CInt(YAxis(0).Value)
		Dim YMaxValue As Double =YAxis.GetYMaxNodeValue()
		Dim ValueLen As Double =MaxValue * YAxis.Length / YMaxValue
		Dim NoAddedNodes As Integer =0
		Dim IsAdded As Boolean =False

		While YAxis.Length <= LenMaxText + ValueLen
			NoAddedNodes +=1
			YMaxValue +=NodeStep
			ValueLen =MaxValue * YAxis.Length / YMaxValue
			IsAdded = True
		End While

		If YAxis.NodeLength > 0 AndAlso Not IsAdded AndAlso LenMaxText > 0 Then
			Dim NoValueNodes As Integer =CInt(Math.Floor(MaxSerieValue * YAxis.CountNodes() / CDbl(YAxis.GetMaxValue())))
			Dim NoFreeNodes As Integer =CInt(Math.Floor((YAxis.Length - (LenMaxText + ValueLen)) / YAxis.NodeLength))
			If YAxis.CountNodes() - NoFreeNodes > NoValueNodes Then
				NoAddedNodes =NoFreeNodes * -1
			End If
		End If

		If ListSeries.RenderTextType <> ChartSeries.ListRenderText.None Then
			SetTxtRenderDirection(CategoryNodeLen, ListSeries, XAxis, SelectedDate, TimeScaleType)
		End If

		Return NoAddedNodes
	End Function

	''' <summary>
	''' For every series that shows bar text, measures that series' own longest text with m_Font
	''' against a bar width of 4/6 of the slot (a 60 px slot gives a 40 px bar). Text that is wider
	''' turns vertical; text that fits stays horizontal.
	''' </summary>
	Private Sub SetTxtRenderDirection(XAxisNodeLen As Single, ListSerie As ChartSeries, XAxis As ChartAxes.Axis, SelectedDate As DateTime, Optional TimeScaleType As ChartAxes.AxisXType = ChartAxes.AxisXType.Normal)
		For Each Serie As ChartSeries.Serie In ListSerie.SerieList
			If Serie.BarTextRender <> ChartSeries.BarRenderText.None Then
				Dim MaxText As String =""

				Select Case Serie.BarTextRender
					Case ChartSeries.BarRenderText.Value
						Dim MaxValue As Double =0
						If TimeScaleType = ChartAxes.AxisXType.Normal Then
							MaxValue =Serie.GetInternalMaxValue()
						Else
							MaxValue =Serie.GetInternalMaxByTime(SelectedDate, TimeScaleType, XAxis)
						End If
						MaxText =Format(MaxValue, Serie.ColumnData.ValueFormat)
					Case ChartSeries.BarRenderText.LegendValue
						MaxText =Serie.Legend.GetMaxValue().ToString()
				End Select

				Dim SerieWidth As Single =XAxisNodeLen / 6 * 4
				Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, m_Font)
				If TextSize.Width > SerieWidth Then
					Serie.TextRenderDirection = ChartAxes.AxisTextDirection.Vertical
				Else
					Serie.TextRenderDirection = ChartAxes.AxisTextDirection.Horizotal
				End If
			End If
		Next Serie
	End Sub

	''' <summary>
	''' Same font-shrinking rule as the series overload, but the bar width is derived as
	''' XAxisNodeLen/6×4 and no series direction is set.
	''' </summary>
	Private Function GetLenMaxText(MaxText As String, XAxisNodeLen As Single) As Single
		Dim SerieWidth As Single =XAxisNodeLen / 6 * 4
		Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, m_Font)
		Dim LenText As Single

		If TextSize.Width > SerieWidth Then
			Dim FontSize As Single
			If TextSize.Height > SerieWidth Then
				If SerieWidth > 2 Then
					FontSize =SerieWidth - 2
				Else
					FontSize =SerieWidth
				End If
			ElseIf TextSize.Height > 2 Then
				FontSize =TextSize.Height - 2
			Else
				FontSize =TextSize.Height
			End If

			Dim SmallFont As New Font(m_Font.FontFamily, FontSize, m_Font.Style, GraphicsUnit.Pixel)
			Dim SmallSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, SmallFont)
			If SmallSize.Height < TextSize.Height Then
				LenText =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxText, SmallFont).Width
				If m_BarTxtFont IsNot Nothing AndAlso m_BarTxtFont IsNot m_Font Then m_BarTxtFont.Dispose()
				m_BarTxtFont = SmallFont
			Else
				LenText =TextSize.Width
				SmallFont.Dispose()
				m_BarTxtFont = m_Font
			End If
		Else
			LenText =TextSize.Height
			m_BarTxtFont = m_Font
		End If

		Return LenText
	End Function

	''' <summary>
	''' Pie and donut charts have no axes. For every visible, non-circle axis with positive length,
	''' the axis line, the ticks and the labels are drawn with smoothing off, so 1 px lines stay
	''' sharp. A multi-column X axis first gets its row baselines and group boundaries, which ticks
	''' and labels both use. An exception is logged and the remaining axes are skipped.
	''' </summary>
	Public Sub DrawAxes(ByVal RenderType As ChartType, ByVal axes As ChartAxes)

		Select Case RenderType
			Case ChartType.Donut, ChartType.Pie
				Return
			Case ChartType.Area, ChartType.Bar, ChartType.Line, ChartType.StackedBar
				Try
					m_Draw.GetGraphics().SmoothingMode = SmoothingMode.None
					For i As Integer =0 To axes.CountAxis() - 1
						Dim Axis As ChartAxes.Axis = axes.GetAxis(i)

						If Axis.Visible = False Or Axis.Length <= 0 Or Axis.Type = ChartAxes.AxisType.Circle Then
							Continue For
						End If

						m_chart.Skin.ControlSkin.DrawLine(m_Draw, Axis.Position, Axis.EndPoint, m_ChartStyle.AxisLineColor, DashStyle.Solid, CInt(Axis.BorderWidth))
						Dim TexYPosition As New ArrayList()
						Dim NodePosition As New ArrayList()

						If Axis.Type = ChartAxes.AxisType.AxisX Then
							If Axis.IsMultiColumnValue Then
								GetXAxisTextYPosition(Axis, TexYPosition, NodePosition)
							End If
						End If
						DrawAxisNodePoint(Axis, TexYPosition, NodePosition)
						DrawAxisText(Axis, TexYPosition, NodePosition)
					Next i
				Catch ex As Exception
					m_chart.Portal.Trace.Log(ex, m_chart)
				End Try
			Case Else
				Return
		End Select

	End Sub

	''' <summary>
	''' Node 0 lies on the other axis, so both loops start at 1. The X axis flag draws horizontal
	''' lines from each Y node to the end of the X axis. The Y axis flag draws vertical lines from
	''' each X node up to the Y axis position.
	''' </summary>
	Public Sub DrawAxisGridlines(ByVal axes As ChartAxes)

		Dim xAxis As ChartAxes.Axis = axes.GetXAxis()
		Dim yAxis As ChartAxes.Axis = axes.GetYAxis()

		If xAxis.Length <= 0 Or yAxis.Length <= 0 Then
			Return
		End If
		m_Draw.GetGraphics().SmoothingMode = SmoothingMode.None

		'gridlines parallel with x-axis (for y-axis)
		If xAxis.GridLines Then
			For i As Integer =1 To yAxis.CountNodes - 1
				Dim Node As ChartAxes.Node = yAxis(i)
				m_chart.Skin.ControlSkin.DrawLine(m_Draw, Node.Position, New PointF(xAxis.EndPoint.X, Node.Position.Y), m_ChartStyle.GridLine, DashStyle.Solid, 1)
			Next i
		End If

		'gridlines parallel with y-axis(for x-axis)
		If (yAxis.GridLines) Then
			For i As Integer =1 To xAxis.CountNodes - 1
				Dim Node As ChartAxes.Node = xAxis(i)
				m_chart.Skin.ControlSkin.DrawLine(m_Draw, Node.Position, New PointF(Node.Position.X, yAxis.Position.Y), m_ChartStyle.GridLine, DashStyle.Solid, 1)
			Next i
		End If

	End Sub
	''' <summary>
	''' The X axis gets one tick per node plus one at the end point. On multi-column axes a tick
	''' runs down to the baseline of the lowest row in which its node starts a new group, so group
	''' borders get longer ticks. The end tick reaches the last baseline. Y ticks point left by
	''' AXISY_NODE_WIDTH, or by NodeLength/10 when nodes are closer than that.
	''' </summary>
	Private Sub DrawAxisNodePoint(ByVal Axis As ChartAxes.Axis, Optional ByRef TextYPositions As ArrayList = Nothing, Optional ByRef NodeLenPosition As ArrayList = Nothing)
		Select Case Axis.Type

			Case ChartAxes.AxisType.AxisX
				For i As Integer =0 To Axis.CountNodes
					Dim point, point2 As PointF
					Dim IndexFirstNodeValueColumn As Integer =0

					If (i < Axis.CountNodes) Then
						point = Axis(i).Position

						If Axis.IsMultiColumnValue Then
							IndexFirstNodeValueColumn = CInt(NodeLenPosition(i))
							point2 = New PointF(point.X, CSng(TextYPositions(IndexFirstNodeValueColumn)))
						Else
							point2 = point
						End If
					Else
						point = Axis.EndPoint
						If Axis.IsMultiColumnValue Then
							point2 = New PointF(point.X, CSng(TextYPositions(TextYPositions.Count - 1)))
						Else
							point2 = point
						End If
					End If

					point2.Y +=AXISX_NODE_OFFSET
					m_chart.Skin.ControlSkin.DrawLine(m_Draw, point, point2, m_ChartStyle.AxisLineColor, DashStyle.Solid, CInt(Axis.BorderWidth))

				Next i
			Case ChartAxes.AxisType.AxisY
				Dim NodeWidth As Integer =AXISY_NODE_WIDTH
				' For example, nodes 2 px apart give CInt(0.2) = 0, so ticks on such a dense axis
				' have no length.
				If Axis.NodeLength < AXISY_NODE_WIDTH Then NodeWidth = CInt(Axis.NodeLength / 10)

				Dim StartNode, EndNode As New PointF()
				For i As Integer =0 To Axis.CountNodes
					If i = Axis.CountNodes Then
						StartNode = Axis.EndPoint
					Else
						StartNode = Axis.Node(i).Position
					End If

					EndNode = StartNode
					EndNode.X -=NodeWidth

					m_chart.Skin.ControlSkin.DrawLine(m_Draw, StartNode, EndNode, m_ChartStyle.AxisLineColor, DashStyle.Solid, CInt(Axis.BorderWidth))
				Next i
		End Select
	End Sub
	''' <summary>
	''' Multi-column X labels are drawn row by row. Row i shows column Count−1−i, and its baseline
	''' comes from TextYPositions. Single-column X labels are thinned by CalculateXAxisNoNode and
	''' placed according to direction. Y labels are right-aligned left of their node and vertically
	''' centred.
	''' </summary>
	Private Sub DrawAxisText(ByVal Axis As ChartAxes.Axis, Optional ByRef TextYPositions As ArrayList = Nothing, Optional ByRef NodeLenPosition As ArrayList = Nothing)
		Select Case Axis.Type

			Case ChartAxes.AxisType.AxisX
				If Axis.IsMultiColumnValue Then
					Dim index As Integer =TextYPositions.Count - 1
					' Count is the number of consecutive nodes that share this row's label. A
					' label is drawn when the next node starts a group at this row or a lower one,
					' and it is centred over Count slots from the group's first node. Example for
					' row 1 with NodeLenPosition 0,0,2,0: node 0 continues (Count 2), node 1
					' closes a two-slot label at node 0, and the last node closes one at node 2.
					For i As Integer =0 To TextYPositions.Count - 1
						Dim TextPositionY As Single =CSng(TextYPositions(i))
						Dim Dir As ChartAxes.AxisTextDirection = CType(Axis.TextDirection(index), ChartAxes.AxisTextDirection)
						Dim Count As Integer =1
						For j As Integer =0 To Axis.CountNodes - 1
							Dim Node As ChartAxes.Node = Axis(j)
							Dim NodeLenPosit As Integer  =0
							If j = Axis.CountNodes - 1 Then
								NodeLenPosit =TextYPositions.Count - 1
							Else
								NodeLenPosit =CInt(NodeLenPosition(j + 1))
							End If

							Dim text As String = FormatAxisTextValue(Axis, CType(Node.Value, ArrayList)(index), index)
							If (text.Equals("")) Then text = translationService.GetTranslationByKey("empty")

							If NodeLenPosit < i Then
								Count +=1
								Continue For
							End If

							' Horizontal labels sit just above their row baseline, which is why
							' the text height is subtracted.
							If Dir = ChartAxes.AxisTextDirection.Horizotal Then
								Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, text, m_Font)
								Dim TextOffset As Single =0
								Dim IndexNode As Integer =j - (Count - 1)
								Dim NodePosit As PointF =Axis(IndexNode).Position
								Dim PositionX As Single=NodePosit.X
								TextOffset =(Axis.NodeLength * Count - TextSize.Width) / 2
								Dim TextPosition As New PointF(PositionX + TextOffset, TextPositionY- TextSize.Height)
								m_chart.Skin.ControlSkin.DrawTextPosition(m_Draw, TextPosition, text, m_Font)
								Count  =1
							Else

								' Only horizontal and vertical labels are drawn on multi-column
								' axes. Count is reset after each group all the same.
								If Dir = ChartAxes.AxisTextDirection.Vertical Then
									Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, text, m_Font)
									Dim TextOffset As Single =0
									Dim IndexNode As Integer =j - (Count - 1)
									Dim NodePosit As PointF =Axis(IndexNode).Position
									Dim PositionX As Single=NodePosit.X
									TextOffset =(Axis.NodeLength * Count - TextSize.Height) / 2
									Dim TextPosition As New PointF(PositionX + TextOffset, TextPositionY)
									m_chart.Skin.ControlSkin.DrawAxisText(Me.m_Draw, TextPosition, text, -90)
								End If
								Count  =1
							End If

						Next j

						index -=1
					Next i
				Else
					Dim NoSkippedNode, IndexNodeCounter As Integer

					' Number of nodes skipped between single-column labels when a line of text is
					' taller than a slot. Example: text 15 px high and slots 6 px wide give
					' ceil(2.5) = 3, so every fourth node is labelled. Node 0 is always labelled
					' because the counter starts at the skip count.
					NoSkippedNode =CalculateXAxisNoNode(Axis)
					IndexNodeCounter =NoSkippedNode
					Dim Dir As ChartAxes.AxisTextDirection =CType(Axis.TextDirection(0), ChartAxes.AxisTextDirection)
					For i As Integer =0 To Axis.CountNodes - 1

						If (IndexNodeCounter <> NoSkippedNode) Then

							IndexNodeCounter +=1
							Continue For
						End If

						IndexNodeCounter =0
						Dim Node As ChartAxes.Node = Axis(i)
						Dim text As String = FormatAxisTextValue(Axis, CType(Node.Value, ArrayList)(0), 0)
						If (text.Equals("")) Then text = translationService.GetTranslationByKey("empty")


						' width/√2 is the horizontal and vertical extent of a 45° label, so moving
						' left and down by it puts the end of the text at the anchor. Bars add
						' half a slot so labels start from the slot centre.
						If Dir = ChartAxes.AxisTextDirection.Rotated Then
							Dim Offset As Single =CalculateAxisTextOffset(text)
							Dim TextPosition As PointF
							Select Case Axis.ChartType
								Case ChartType.Bar, ChartType.StackedBar
									TextPosition =New PointF(Node.Position.X + (Axis.NodeLength / 2) - Offset, Node.Position.Y + Offset)
								Case ChartType.Area, ChartType.Line
									TextPosition =New PointF(Node.Position.X - Offset, Node.Position.Y + 5 + Offset)
							End Select

							m_chart.Skin.ControlSkin.DrawAxisText(Me.m_Draw, TextPosition, text, -45)
						Else
							If Dir = ChartAxes.AxisTextDirection.Vertical	Then
								Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, text, m_Font)
								Dim TextOffset As Single =(Axis.NodeLength - TextSize.Height) / 2
								' Text rotated by −90° runs upward from its anchor, so the anchor
								' is placed one text length below the axis to keep the label under
								' it.
								Dim TextPosition As New PointF(Node.Position.X + TextOffset, Node.Position.Y + TextSize.Width)
								m_chart.Skin.ControlSkin.DrawAxisText(Me.m_Draw, TextPosition, text, -90)
							Else
								Dim Offset As Single =0
								Dim TextPosition As PointF

								' Bar labels are centred in their slot, and line or area labels
								' are centred on the point. This branch measures and draws with
								' the skin's own font, not m_Font.
								Select Case Axis.ChartType
									Case ChartType.Bar, ChartType.StackedBar
										Offset =(Axis.NodeLength - m_chart.Skin.ControlSkin.MeasureString(m_Draw.GetGraphics(), text).Width) / 2
										TextPosition =New PointF(Node.Position.X + Offset, Node.Position.Y + 5)
									Case ChartType.Area, ChartType.Line
										Offset =m_chart.Skin.ControlSkin.MeasureString(m_Draw.GetGraphics(), text).Width / 2
										TextPosition =New PointF(Node.Position.X - Offset, Node.Position.Y + 5)
								End Select

								m_chart.Skin.ControlSkin.DrawTextPosition(Me.m_Draw, TextPosition, text, m_chart.Skin.ControlSkin.Font)
							End If
						End If

					Next i
				End If

			Case ChartAxes.AxisType.AxisY

				For i As Integer =0 To Axis.CountNodes - 1
					Dim Node As ChartAxes.Node = Axis(i)
					Dim value As String = CInt(Node.Value).ToString()
					If value.Equals("") Then value = translationService.GetTranslationByKey("empty")

					' Each value is converted with CInt, measured, placed AXES_NODE_TEXTOFFSET px
					' left of the node and centred on the node's Y.
					m_chart.Skin.ControlSkin.DrawTextPosition(Me.m_Draw, New PointF(Node.Position.X - m_chart.Skin.ControlSkin.MeasureString(m_Draw.GetGraphics(), value).Width - AXES_NODE_TEXTOFFSET, Node.Position.Y - m_chart.Skin.ControlSkin.MeasureString(m_Draw.GetGraphics(), value).Height / 2), value, m_Font)
				Next i
		End Select
	End Sub

	''' <summary>
	''' Uses the height of one measured line as the space a label needs. The result is 0 when nodes
	''' are wider than that, and for multi-column axes, which group labels instead.
	''' </summary>
	Private Function CalculateXAxisNoNode(ByVal XAxis As ChartAxes.Axis) As Integer
		If XAxis.IsMultiColumnValue Then
			Return 0
		End If

		Dim oneElementLen As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, "Test", m_Font)
		If oneElementLen.Height < XAxis.NodeLength Then
			Return 0
		End If

		Return CInt(Math.Ceiling(oneElementLen.Height / XAxis.NodeLength))

	End Function

	''' <summary>
	''' offset of 'X' axis text, the text of a 'X' axis is rotated by 45 degrees
	''' </summary>
	Private Function CalculateAxisTextOffset(ByVal TextValue As String) As Single
		' For example, a 100 px label gives an offset of about 70.7 px.
		Return m_chart.Skin.ControlSkin.MeasureString(m_Graphic, TextValue, m_Font).Width / CSng(Math.Sqrt(2))
	End Function

	'text value from axis is a MultiColumnValue
	Private Sub GetXAxisTextYPosition(Axis As ChartAxes.Axis, ByRef TextYPositions As ArrayList, ByRef NodeLenPosition As ArrayList)

		' Builds one baseline per row, top to bottom, starting 5 px below the axis. Row 0 is the
		' last value column. Each row adds its text height (horizontal) or width (vertical), and
		' rows are 5 px apart. It then records, for each node, the lowest row in which its value
		' differs from the preceding node. Node 0 starts every row.
		Dim countColumn As Integer =Axis.CountValueColumns()

		Dim Y As Single =Axis.Position.Y + 5
		Dim ColumnPositionX As Integer


		For i As Integer =countColumn - 1 To 0 Step - 1

			Dim text As String = GetXAxisMaxLenText(Axis, i)
			If text.Equals("") Then
				text = "blank"
			End If
			Dim optimalSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, text, m_Font)
			Dim Dir As ChartAxes.AxisTextDirection = CType(Axis.TextDirection(i), ChartAxes.AxisTextDirection)
			If Dir = ChartAxes.AxisTextDirection.Horizotal Then
				Y +=optimalSize.Height
			Else
				If Dir = ChartAxes.AxisTextDirection.Vertical Then
					Y +=optimalSize.Width
				End If
			End If

			TextYPositions.Add(Y)

			If i > 0 Then
				Y +=5
			End If
		Next i

		NodeLenPosition.Add(countColumn - 1)
		For i As Integer =1 To Axis.CountNodes - 1
			NodeLenPosition.Add(0)
		Next i

		ColumnPositionX = 1

		' Row r compares column countColumn−1−r, and later rows overwrite earlier ones, so the
		' lowest changing row wins. Two columns with outer values A, A, B and inner values x, y, x
		' give NodeLenPosition 1, 0, 1.
		For j As Integer =countColumn - 2 To 0 Step - 1
			Dim PreviousText As Object =CType(Axis(0).Value, ArrayList)(j)
			For i As Integer =1 To Axis.CountNodes - 1
				Dim CurrentText As Object =CType(Axis(i).Value, ArrayList)(j)
				If PreviousText.Equals(CurrentText) = False Then
					NodeLenPosition(i) = ColumnPositionX
					PreviousText = CurrentText
				End If
			Next i
			ColumnPositionX +=1
		Next j


	End Sub

#End Region


#Region "Series"
	''' <summary>
	''' Draws every visible series into the chart area, in series order, from the node positions
	''' the series computed. Bars run from their top point down by the value scaled to the Y axis;
	''' lines and areas join the points of one legend and keep a hit region per legend; pies and
	''' donuts fill their slices from each node's start angle, with separators in BackColor.
	''' </summary>
	Public Sub DrawSeries(ByVal ChartArea As ChartControl.DrawContainer, ByVal Series As ChartSeries, ByVal Axes As ChartAxes, ByVal BackColor As Color)
		' The clip is 1 px larger than the area, so strokes on the right and bottom borders are
		' not cut. ResetClip runs in Finally, so later axis and legend drawing is never left
		' clipped after an exception.
		m_ChartArea = ChartArea
		Dim g As Graphics =m_Draw.GetGraphics()
		g.SetClip(New RectangleF(ChartArea.Position.X, ChartArea.Position.Y, ChartArea.Size.Width + 1, ChartArea.Size.Height + 1))
		Try
			For s As Integer =0 To Series.Count() - 1
				Dim Serie As ChartSeries.Serie =Series(s)
				' Hidden series and series without nodes draw nothing and keep their previous hit
				' regions.
				If Not Serie.Visible OrElse Serie.Count() = 0 Then
					Continue For
				End If

				Select Case Serie.Type
					Case ChartType.Bar, ChartType.StackedBar
						DrawBarSerie(g, Serie, Axes)
					Case ChartType.Line
						DrawLineSerie(g, Serie, Axes)
					Case ChartType.Area
						DrawAreaSerie(g, Serie, Axes)
					Case ChartType.Pie
						DrawPieSerie(g, Serie, BackColor)
					Case ChartType.Donut
						DrawDonutSerie(g, Serie, BackColor)
				End Select
			Next s
		Catch ex As Exception
			m_chart.Portal.Trace.Log(ex, m_chart)
		Finally
			g.ResetClip()
		End Try
	End Sub

	''' <summary>
	''' Each bar's height is value × axis length / top Y value: value 50 on a 200 px axis with a top
	''' value of 100 gives 100 px. The bar is filled downward from its DataPoint, which is its top.
	''' Zero and negative values are skipped, and nothing is drawn when the top value is not
	''' positive.
	''' </summary>
	Private Sub DrawBarSerie(ByVal g As Graphics, ByVal Serie As ChartSeries.Serie, ByVal Axes As ChartAxes)
		Dim XAxis As ChartAxes.Axis =Axes.GetXAxis()
		Dim YAxis As ChartAxes.Axis =Axes.GetYAxis()
		Dim YMax As Double =YAxis.GetYMaxNodeValue()
		If YMax <= 0 Then
			Return
		End If
		Dim Colors As ArrayList =GetColors(Serie)

		For Each Node As ChartSeries.SerieNode In Serie.Nodes
			Dim Height As Single =CSng(CDbl(Node.Value) * YAxis.Length / YMax)
			If Height <= 0 Then
				Continue For
			End If
			' Colours are picked by legend index modulo the palette size, so single-colour
			' palettes repeat the same colour.
			Dim BarColor As Color =CType(Colors(Node.LegendIndex Mod Colors.Count), Color)
			Using b As New SolidBrush(GetColor(Serie, BarColor))
				g.FillRectangle(b, Node.DataPoint.X, Node.DataPoint.Y, Serie.SerieWidth, Height)
			End Using
		Next Node

		DrawBarRenderText(Serie, XAxis)
	End Sub

	Private Function GetLegendPoints(ByVal Serie As ChartSeries.Serie, ByVal LegendIndex As Integer) As ArrayList
		Dim Points As New ArrayList()
		For Each Node As ChartSeries.SerieNode In Serie.GetNodesByLegend(LegendIndex)
			Points.Add(Node.DataPoint)
		Next Node
		Return Points
	End Function

	''' <summary>
	''' A series without legend entries is treated as one slot, index 0.
	''' </summary>
	Private Function CountLegendSlots(ByVal Serie As ChartSeries.Serie) As Integer
		If Serie.Legend.Count > 0 Then
			Return Serie.Legend.Count
		End If
		Return 1
	End Function

	''' <summary>
	''' For each legend slot this draws joined segments, then a dot of radius LineWidth on each
	''' point, then stores the slot's hit region in Serie(l). A slot with no points gets Nothing, so
	''' no region from an earlier draw remains there.
	''' </summary>
	Private Sub DrawLineSerie(ByVal g As Graphics, ByVal Serie As ChartSeries.Serie, ByVal Axes As ChartAxes)
		Dim Colors As ArrayList =GetColors(Serie)
		For l As Integer =0 To CountLegendSlots(Serie) - 1
			Dim Points As ArrayList =GetLegendPoints(Serie, l)
			If Points.Count = 0 Then
				Serie(l) = Nothing
				Continue For
			End If
			Dim LineColor As Color =GetColor(Serie, CType(Colors(l Mod Colors.Count), Color))
			Using p As New Pen(LineColor, Serie.LineWidth)
				For i As Integer =1 To Points.Count - 1
					g.DrawLine(p, CType(Points(i - 1), PointF), CType(Points(i), PointF))
				Next i
			End Using
			Using b As New SolidBrush(LineColor)
				For Each Point As PointF In Points
					g.FillEllipse(b, Point.X - Serie.LineWidth, Point.Y - Serie.LineWidth, Serie.LineWidth * 2, Serie.LineWidth * 2)
				Next Point
			End Using
			Serie(l) = GetLineLegendRegion(Points, Axes, Serie)
		Next l
	End Sub

	Private Sub DrawAreaSerie(ByVal g As Graphics, ByVal Serie As ChartSeries.Serie, ByVal Axes As ChartAxes)
		Dim XAxis As ChartAxes.Axis =Axes.GetXAxis()
		Dim Colors As ArrayList =GetColors(Serie)
		For l As Integer =0 To CountLegendSlots(Serie) - 1
			Dim DataPoints As ArrayList =GetLegendPoints(Serie, l)
			If DataPoints.Count = 0 Then
				Serie(l) = Nothing
				Continue For
			End If
			' The outline starts and ends on the X axis, so the closed path is the area under the
			' points.
			Dim Points As New ArrayList()
			Points.Add(New PointF(CType(DataPoints(0), PointF).X, XAxis.Position.Y))
			Points.AddRange(DataPoints)
			Points.Add(New PointF(CType(DataPoints(DataPoints.Count - 1), PointF).X, XAxis.Position.Y))

			' The fill takes the series transparency through GetColor, while the outline pen uses
			' the palette colour unchanged. The filled path also becomes the slot's hit region.
			Dim AreaColor As Color =CType(Colors(l Mod Colors.Count), Color)
			Dim Path As GraphicsPath =GetAreaNodeRegion(XAxis, Points, 0)
			Using b As New SolidBrush(GetColor(Serie, AreaColor))
				g.FillPath(b, Path)
			End Using
			Using p As New Pen(AreaColor, Serie.LineWidth)
				For i As Integer =1 To DataPoints.Count - 1
					g.DrawLine(p, CType(DataPoints(i - 1), PointF), CType(DataPoints(i), PointF))
				Next i
			End Using
			Serie(l) = New Region(Path)
		Next l
	End Sub

	''' <summary>
	''' Each legend slot is drawn as a full pie in the same square, and a slice sweeps 360 × value /
	''' legend total. A value of 25 out of 100 gives 90° from the node's StartAngle. A BackColor
	''' outline separates the slices, and the palette is sized to the slice count, so shade palettes
	''' give one shade per slice.
	''' </summary>
	Private Sub DrawPieSerie(ByVal g As Graphics, ByVal Serie As ChartSeries.Serie, ByVal BackColor As Color)
		CalculatePiePosition(Serie)
		Dim Rect As New RectangleF(m_PiePoint.X, m_PiePoint.Y, m_PieWidth, m_PieWidth)
		If Rect.Width <= 0 Then
			Return
		End If

		For l As Integer =0 To CountLegendSlots(Serie) - 1
			Dim SumLegend As Single =CSng(Serie.SumValueByLegend(l))
			If SumLegend = 0 Then
				Continue For
			End If
			Dim Nodes As List(Of ChartSeries.SerieNode) =Serie.GetNodesByLegend(l)
			Dim Colors As ArrayList =GetColors(Serie, Nodes.Count)
			For i As Integer =0 To Nodes.Count - 1
				Dim Node As ChartSeries.SerieNode =Nodes(i)
				Dim Sweep As Single =360 * CSng(Node.Value) / SumLegend
				If Sweep <= 0 Then
					Continue For
				End If
				Using b As New SolidBrush(GetColor(Serie, CType(Colors(i Mod Colors.Count), Color)))
					g.FillPie(b, Rect.X, Rect.Y, Rect.Width, Rect.Height, Node.StartAngle, Sweep)
				End Using
				Using p As New Pen(BackColor)
					g.DrawPie(p, Rect.X, Rect.Y, Rect.Width, Rect.Height, Node.StartAngle, Sweep)
				End Using
			Next i
		Next l
	End Sub

	''' <summary>
	''' Each category is a ring. Slices within a ring are sized against that category's total, and a
	''' BackColor line marks where each slice ends.
	''' </summary>
	Private Sub DrawDonutSerie(ByVal g As Graphics, ByVal Serie As ChartSeries.Serie, ByVal BackColor As Color)
		Dim NoCategory As Integer =Serie.CircleAxis.CountNodes()
		If NoCategory <= 0 Then
			Return
		End If
		CalculatePiePosition(Serie, NoCategory)
		Dim Colors As ArrayList =GetColors(Serie)

		' The last category is the outer ring; each ring inward is SerieWidth narrower, as in
		' the series' hit test.
		For c As Integer =0 To NoCategory - 1
			Dim SumCat As Single =CSng(Serie.SumValueByCategory(c))
			If SumCat = 0 Then
				Continue For
			End If
			' With Radius 80, ring width 20 and 3 categories, the rings have radii 40, 60 and 80
			' for categories 0, 1 and 2.
			Dim Radius As Single =Serie.Radius - (NoCategory - 1 - c) * Serie.SerieWidth
			Dim Rect As New RectangleF(Serie.IPoint.X - Radius, Serie.IPoint.Y - Radius, Radius * 2, Radius * 2)
			For l As Integer =0 To CountLegendSlots(Serie) - 1
				Dim Node As ChartSeries.SerieNode =Serie.GetSerieNode(c, l)
				If Node.Value Is Nothing Then
					Continue For
				End If
				Dim Sweep As Single =360 * CSng(Node.Value) / SumCat
				If Sweep <= 0 Then
					Continue For
				End If
				Using r As Region =GetDonutSerieRegion(Rect, Serie.SerieWidth, Node.StartAngle, Sweep)
					Using b As New SolidBrush(GetColor(Serie, CType(Colors(l Mod Colors.Count), Color)))
						g.FillRegion(b, r)
					End Using
				End Using
				Dim Separator As GraphicsPath =GetDonutSerieLine(Serie.IPoint, Radius, Serie.SerieWidth, Node.StartAngle, Sweep)
				If Separator IsNot Nothing Then
					Using p As New Pen(BackColor)
						g.DrawPath(p, Separator)
					End Using
				End If
			Next l
		Next c
	End Sub
#End Region

#Region "Bar Render"
	''' <summary>
	''' Over-bar text uses the font picked during layout, and inside text uses m_Font. An exception
	''' is logged and ends text drawing for this series.
	''' </summary>
	Public Sub DrawBarRenderText(Serie As ChartSeries.Serie, XAxis As ChartAxes.Axis)
		Try
			If Serie.BarTextRender = ChartSeries.BarRenderText.None Then
				Return
			End If

			Select Case Serie.TextPosition
				Case ChartSeries.TextPosition.Over
					DrawBarRenderTxt_Over(Serie)
				Case ChartSeries.TextPosition.Inside
					DrawBarRenderTxt_Inside(Serie, XAxis)
			End Select

		Catch ex As Exception
			m_chart.Portal.Trace.Log(ex, m_chart)
		End Try
	End Sub

	''' <summary>
	''' Uses m_BarTxtFont, so GetLenMaxText must have run during layout. Vertical text is anchored
	''' above the bar top, centred on the bar by half a font height and rotated −90° to read upward.
	''' The whole transform is then reset, which also discards any earlier transform on that
	''' Graphics. Horizontal text is centred over the bar one font height plus 1 px above its top.
	''' </summary>
	Private Sub DrawBarRenderTxt_Over(Serie As ChartSeries.Serie)
		Dim ValueFormat As String =Serie.ColumnData.ValueFormat
		Dim RenderFont As Font =m_BarTxtFont

		If Serie.Type = ChartType.Bar OrElse Serie.Type = ChartType.StackedBar Then
			If Serie.TextRenderDirection = ChartAxes.AxisTextDirection.Vertical Then
				For Each Node As ChartSeries.SerieNode In Serie.Nodes
					Dim si As Single = CType(Node.Value, Single)
					If si = 0 Then
						Continue For
					End If
					Dim strResult As String =""


					If Serie.BarTextRender = ChartSeries.BarRenderText.Value Then
						strResult =Format(Node.Value, ValueFormat)
					Else
						strResult =Serie.Legend.GetLegend(Node.LegendIndex).Caption
					End If
					Dim g As Graphics =m_Draw.GetGraphics()
					g.TranslateTransform(Node.DataPoint.X + Serie.SerieWidth / 2 - RenderFont.Height / 2, Node.DataPoint.Y - AXISY_NODE_WIDTH)
					g.RotateTransform(-90)
					g.DrawString(strResult, RenderFont, m_Draw.FontBrush, 0, 0)
					g.ResetTransform()
				Next Node
			Else
				' Zero values are skipped only in value mode here. Legend captions are still drawn
				' above zero bars.
				If Serie.TextRenderDirection = ChartAxes.AxisTextDirection.Horizotal Then
					For Each Node As ChartSeries.SerieNode In Serie.Nodes
						Dim strResult As String =""
						If Serie.BarTextRender = ChartSeries.BarRenderText.Value Then
							If CType(Node.Value, Single) = 0 Then
								Continue For
							End If
							strResult =Format(Node.Value, ValueFormat)
						Else
							strResult =Serie.Legend.GetLegend(Node.LegendIndex).Caption
						End If
						Dim g As Graphics =m_Draw.GetGraphics()
						Dim Offset As Single =(Serie.SerieWidth - m_chart.Skin.ControlSkin.MeasureString(g, strResult, RenderFont).Width) / 2
						g.DrawString(strResult, RenderFont, m_Draw.FontBrush, Node.DataPoint.X + Offset, Node.DataPoint.Y - RenderFont.Height - 1)
					Next Node
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' The orientation is chosen once from the longest expected text. If it fits the bar width it
	''' is horizontal; otherwise it is rotated, and if even its height exceeds the bar width, no
	''' text is drawn. Per bar, the text is centred in the bar's height (X axis Y minus the bar top)
	''' and skipped if it does not fit.
	''' </summary>
	Private Sub DrawBarRenderTxt_Inside(Serie As ChartSeries.Serie, XAxis As ChartAxes.Axis)
		Dim ValueFormat As String =Serie.ColumnData.ValueFormat
		Dim RenderFont As Font =m_Font
		Dim Rotated As Boolean =True
		Dim strResult As String =""

		If Serie.BarTextRender = ChartSeries.BarRenderText.Value Then
			strResult =Format(Serie.GetMaxValueNode, ValueFormat)
		Else
			strResult =Serie.Legend.GetMaxValue().ToString()
		End If

		Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, strResult, RenderFont)
		If TextSize.Width < Serie.SerieWidth Then
			Rotated = False
		End If
		If Rotated Then
			If TextSize.Height > Serie.SerieWidth Then
				Return
			End If

			For Each Node As ChartSeries.SerieNode In Serie.Nodes
				Dim si As Double = CType(Node.Value, Double)
				If si = 0 Then
					Continue For
				End If
				Dim strVal As String =""

				If Serie.BarTextRender = ChartSeries.BarRenderText.Value Then
					strVal =Format(si, ValueFormat)
				Else
					strVal =Serie.Legend.GetLegend(Node.LegendIndex).Caption
				End If


				Dim StringSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, strVal, RenderFont)
				Dim ChartAreaHeight As Single =XAxis.Position.Y - Node.DataPoint.Y
				If StringSize.Width > ChartAreaHeight Then
					Continue For
				End If

				' For example, a bar 100 px tall with a 40 px rotated text gives an offset of 30.
				' The text starts 30 px above the axis and reads upward to 70 px.
				Dim TextOffset As Single =(ChartAreaHeight - StringSize.Width) / 2
				Dim OffsetLetters As Single =(Serie.SerieWidth - StringSize.Height) / 2
				Dim g As Graphics =m_Draw.GetGraphics()
				g.TranslateTransform(Node.DataPoint.X + OffsetLetters, XAxis.Position.Y - TextOffset)
				g.RotateTransform(-90)
				g.DrawString(strVal, RenderFont, m_Draw.FontBrush, 0, 0)
				g.ResetTransform()
			Next Node
		Else
			For Each Node As ChartSeries.SerieNode In Serie.Nodes
				Dim dblVal As Double = CDbl(Node.Value)
				' only render the non zero values
				If dblVal <> 0 Then
					Dim strVal As String =""
					If Serie.BarTextRender = ChartSeries.BarRenderText.Value Then
						strVal =Format(dblVal, ValueFormat)
					Else
						strVal =Serie.Legend.GetLegend(Node.LegendIndex).Caption
					End If
					Dim StringSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, strVal, RenderFont)
					Dim ChartAreHeight As Single =XAxis.Position.Y - Node.DataPoint.Y
					If StringSize.Height > ChartAreHeight Then
						Continue For
					End If
					' DrawString takes the top-left corner, so the text height is added to the
					' centring offset. A 100 px bar with 14 px text gives 43 + 14 = 57 above the
					' axis.
					Dim TextOffsetY As Single =(ChartAreHeight - StringSize.Height) / 2 + StringSize.Height
					Dim TextOffsetX As Single =(Serie.SerieWidth - StringSize.Width) / 2
					m_Draw.GetGraphics().DrawString(strVal, RenderFont, m_Draw.FontBrush, Node.DataPoint.X + TextOffsetX, XAxis.Position.Y - TextOffsetY)
				End If
			Next Node
		End If
	End Sub

#End Region

#Region "Donut"
	''' <summary>
	''' Both ellipses sit in one path, and a GraphicsPath fills by alternate mode by default, so the
	''' inner ellipse becomes a hole and the region is a ring. Intersecting it with the wedge leaves
	''' one slice. The inner ellipse is inset by SerieWidth on every side: a 160 px rectangle with
	''' width 20 leaves a 120 px hole. The wedge rectangle is rounded to integers.
	''' </summary>
	Private Function GetDonutSerieRegion(ByVal Rect As RectangleF, ByVal SerieWidth As Single, ByVal StartAngel As Single, ByVal SweepAngle As Single) As Region
		Dim HalfWSerie As Single =SerieWidth * 2
		Dim pathEllips As New GraphicsPath()
		pathEllips.AddEllipse(Rect)
		pathEllips.AddEllipse(Rect.Left + SerieWidth, Rect.Top + SerieWidth, Rect.Width - HalfWSerie, Rect.Height - HalfWSerie)

		Dim EllipseRegion As New Region(pathEllips)

		Dim pathPie As New GraphicsPath()
		pathPie.AddPie(New Rectangle(CInt(Rect.Left), CInt(Rect.Top), CInt(Rect.Width), CInt(Rect.Height)), StartAngel, SweepAngle)
		Dim PieRegion As New Region(pathPie)

		EllipseRegion.Intersect(PieRegion)
		PieRegion.Dispose()
		pathPie.Dispose()
		pathEllips.Dispose()

		Return EllipseRegion
	End Function

	''' <summary>
	''' Returns the radial segment at the end angle of a slice, from the outer radius to Radius −
	''' SerieWidth. GDI+ angles run clockwise from +X with Y pointing down. Exact quarter angles are
	''' set directly, and other angles are resolved by quadrant with sine and cosine. For example,
	''' StartAngle 0 and sweep 90 give −270, which is negated to 270, so the segment points straight
	''' down. A zero sweep returns Nothing.
	''' </summary>
	Private Function GetDonutSerieLine(ByVal IPoint As PointF, ByVal Radius As Single, ByVal SerieWidth As Single, ByVal StartAngel As Single, ByVal SweepAngle As Single) As GraphicsPath
		If SweepAngle = 0 Then
			Return Nothing
		End If

		Dim PointP, PointQ As PointF
		Dim pathLine As New GraphicsPath()
		Dim Angel As Single =StartAngel + SweepAngle - 360

		If Angel = 270 Then
			PointP = New PointF(IPoint.X, IPoint.Y - Radius)
			PointQ = New PointF(IPoint.X, IPoint.Y - Radius + SerieWidth)
		ElseIf Angel = 360 Or Angel = 0 Then
			PointP = New PointF(IPoint.X + Radius, IPoint.Y)
			PointQ = New PointF(IPoint.X + Radius - SerieWidth, IPoint.Y)
		ElseIf Angel = 90 Then
			PointP = New PointF(IPoint.X, IPoint.Y + Radius)
			PointQ = New PointF(IPoint.X, IPoint.Y + Radius - SerieWidth)
		ElseIf Angel = 180 Then
			PointP = New PointF(IPoint.X - Radius, IPoint.Y)
			PointQ = New PointF(IPoint.X - Radius + SerieWidth, IPoint.Y)
		ElseIf Angel < 0 Or (Angel > 270 AndAlso Angel < 360) Then
			If Angel < 0 Then
				Angel *= - 1
			End If
			Dim height2 As Single =Radius * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim width2 As Single =Radius * CSng(Math.Cos(Angel * Math.PI / 180))
			PointP = New PointF(IPoint.X + width2, IPoint.Y - height2)

			Dim OXHeight As Single =(Radius - SerieWidth) * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim OXWidth As Single =(Radius - SerieWidth) * CSng(Math.Cos(Angel * Math.PI / 180))

			PointQ = New PointF(IPoint.X + OXWidth, IPoint.Y - OXHeight)
		ElseIf Angel > 0 AndAlso Angel < 90 Then

			Dim height2 As Single =Radius * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim width2 As Single =Radius * CSng(Math.Cos(Angel * Math.PI / 180))
			PointP = New PointF(IPoint.X + width2, IPoint.Y + height2)

			Dim OXHeight As Single =(Radius - SerieWidth) * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim OXWidth As Single =(Radius - SerieWidth) * CSng(Math.Cos(Angel * Math.PI / 180))

			PointQ = New PointF(IPoint.X + OXWidth, IPoint.Y + OXHeight)
		ElseIf Angel > 90 AndAlso Angel < 180 Then
			Angel = 180 - Angel
			Dim height2 As Single =Radius * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim width2 As Single =Radius * CSng(Math.Cos(Angel * Math.PI / 180))
			PointP = New PointF(IPoint.X - width2, IPoint.Y + height2)

			Dim OXHeight As Single =(Radius - SerieWidth) * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim OXWidth As Single =(Radius - SerieWidth) * CSng(Math.Cos(Angel * Math.PI / 180))

			PointQ = New PointF(IPoint.X - OXWidth, IPoint.Y + OXHeight)
		ElseIf Angel > 180 AndAlso Angel < 270 Then
			Angel -=180
			Dim height2 As Single =Radius * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim width2 As Single =Radius * CSng(Math.Cos(Angel * Math.PI / 180))
			PointP = New PointF(IPoint.X - width2, IPoint.Y - height2)

			Dim OXHeight As Single =(Radius - SerieWidth) * CSng(Math.Sin(Angel * Math.PI / 180))
			Dim OXWidth As Single =(Radius - SerieWidth) * CSng(Math.Cos(Angel * Math.PI / 180))

			PointQ = New PointF(IPoint.X - OXWidth, IPoint.Y - OXHeight)
		End If

		pathLine.AddLine(PointP, PointQ)
		Return pathLine
	End Function

	''' <summary>
	''' The pie square is 8/10 of the shorter side of the chart area, centred, and the radius is
	''' 4/10 of that side. A 300×200 area gives an offset of 20, a 160 px square and a radius of 80.
	''' For donuts the centre hole is 2/5 of the radius (32), and each ring is (80 − 16) /
	''' NoCategory wide, so 32 for 2 categories. Only donut callers need a positive NoCategory.
	''' </summary>
	Private Sub CalculatePiePosition(ByVal s As ChartSeries.Serie, Optional ByVal NoCategory As Integer =0)
		Dim Offset As Single =Math.Min(m_ChartArea.Size.Height, m_ChartArea.Size.Width) / 10
		m_PieWidth = Offset * 8
		m_PiePoint = New PointF(m_ChartArea.Position.X + (m_ChartArea.Size.Width / 2) - (m_PieWidth / 2), m_ChartArea.Position.Y + (m_ChartArea.Size.Height / 2) - (m_PieWidth / 2))

		s.Radius =Offset * 4

		s.IPoint =New PointF(m_PiePoint.X + s.Radius, m_PiePoint.Y + s.Radius)
		If s.Type = ChartType.Donut Then
			s.SerieCenterWidth =s.Radius / 5 * 2
			s.SerieWidth =(s.Radius - s.SerieCenterWidth / 2) / NoCategory
		End If
	End Sub
#End Region

#Region "Line, Area"
	''' <summary>
	''' Joins the points, then closes the path through a lower-left corner. For index 0 the corner
	''' is (first X, last Y), which lies on the X axis because DrawAreaSerie ends its list on the
	''' axis. Otherwise the corner is the X node before the first point.
	''' </summary>
	Private Function GetAreaNodeRegion(ByVal X As ChartAxes.Axis, ByVal aP As ArrayList, ByVal IndexFrstPoint As Integer) As GraphicsPath
		Dim pp As GraphicsPath =New GraphicsPath()
		Dim TopLeft, TopRight,	DownLeft As PointF
		For i As Integer =0 To aP.Count - 2
			Dim p1 As PointF = CType(aP(i), PointF)
			Dim p2 As PointF = CType(aP(i + 1), PointF)
			pp.AddLine(p1, p2)
		Next i
		TopLeft = CType(aP(0), PointF)
		TopRight = CType(aP(aP.Count - 1), PointF)

		If IndexFrstPoint = 0 Then
			DownLeft = New PointF(TopLeft.X, TopRight.Y)
		Else
			DownLeft = X(IndexFrstPoint - 1).Position
		End If

		pp.AddLine(TopRight, DownLeft)
		pp.AddLine(DownLeft, TopLeft)

		Return pp
	End Function

	''' <summary>
	''' The hit area is a circle of diameter 2×LineWidth around the point. Strips just outside the
	''' plot (left of the Y axis, above its top, below the X axis, right of its end) are cut away,
	''' so hits stay inside the chart.
	''' </summary>
	Private Function GetLineNodeRegion(ByVal Axes As ChartAxes, ByVal Serie As ChartSeries.Serie, ByVal NodePoint As PointF) As Region
		Dim RegionWidth As Single =Serie.LineWidth * 2
		Dim XAxis As ChartAxes.Axis =Axes.GetXAxis()
		Dim YAxis As ChartAxes.Axis =Axes.GetYAxis()

		Dim LeftX As Single =NodePoint.X - RegionWidth / 2
		Dim TopY As Single =NodePoint.Y - RegionWidth / 2
		Dim p As New GraphicsPath()
		p.AddEllipse(LeftX, TopY, RegionWidth, RegionWidth)
		Dim r As New Region(p)

		If YAxis.Position.X > LeftX Then
			Dim ClipAxis As New GraphicsPath()
			ClipAxis.AddRectangle(New RectangleF(YAxis.Position.X - RegionWidth + YAxis.BorderWidth, YAxis.Position.Y, RegionWidth, YAxis.Length))
			r.Exclude(ClipAxis)
		End If

		If YAxis.Position.Y > TopY Then
			Dim ClipAxis As New GraphicsPath()
			ClipAxis.AddRectangle(New RectangleF(YAxis.Position.X, YAxis.Position.Y, XAxis.Length, RegionWidth))
			r.Exclude(ClipAxis)
		End If

		If XAxis.Position.Y < TopY + RegionWidth Then
			Dim ClipAxis As New GraphicsPath()
			ClipAxis.AddRectangle(New RectangleF(XAxis.Position.X, XAxis.Position.Y - XAxis.BorderWidth, XAxis.Length, RegionWidth))
			r.Exclude(ClipAxis)
		End If

		If XAxis.EndPoint.X < LeftX + RegionWidth Then
			Dim ClipAxis As New GraphicsPath()
			ClipAxis.AddRectangle(New RectangleF(YAxis.Position.X + XAxis.Length, YAxis.Position.Y, RegionWidth, YAxis.Length))
			r.Exclude(ClipAxis)
		End If

		Return r
	End Function

	''' <summary>
	''' The hit area is a band LineWidth wide around the segment, built from four corner points
	''' offset perpendicular to it. Strips along the axes are then excluded, as for the point
	''' circles.
	''' </summary>
	Private Function GetLineRegion(ByVal Axes As ChartAxes, ByVal Serie As ChartSeries.Serie, ByVal P1 As PointF, ByVal P2 As PointF) As Region
		Dim Lwidth As Single =Serie.LineWidth
		Dim Lwidth_2 As Single =Lwidth / 2

		Dim lineRegion As GraphicsPath =New GraphicsPath()
		Dim V3 As PointF =GetLineRegionPoint(Serie.LineWidth, P1, P2, 1)
		Dim V7 As PointF =GetLineRegionPoint(Serie.LineWidth, P1, P2, 2)
		Dim V8 As PointF =GetLineRegionPoint(Serie.LineWidth, P1, P2, 3)
		Dim V4 As PointF =GetLineRegionPoint(Serie.LineWidth, P1, P2, 4)

		lineRegion.AddLine(V3, V7)
		lineRegion.AddLine(V7, V4)
		lineRegion.AddLine(V4, V8)
		lineRegion.AddLine(V8, V3)
		Dim LineArea As Region =New Region(lineRegion)
		Dim XAxis As ChartAxes.Axis =Axes.GetXAxis()
		Dim YAxis As ChartAxes.Axis =Axes.GetYAxis()

		If YAxis.Position.X > P1.X Or YAxis.Position.X > P2.X Then
			Dim objRegionRect As GraphicsPath =New GraphicsPath()
			objRegionRect.AddRectangle(New RectangleF(YAxis.Position.X - Lwidth + YAxis.BorderWidth, YAxis.Position.Y, Lwidth + YAxis.BorderWidth, YAxis.Length))
			LineArea.Exclude(objRegionRect)
		End If

		If YAxis.Position.Y > P1.Y Or YAxis.Position.Y > P2.Y Then
			Dim objRegionRect As GraphicsPath =New GraphicsPath()
			objRegionRect.AddRectangle(New RectangleF(YAxis.Position.X, YAxis.Position.Y, XAxis.Length, Lwidth))
			LineArea.Exclude(objRegionRect)
		End If

		If XAxis.Position.Y < P1.Y + Lwidth Or XAxis.Position.Y < P2.Y + Lwidth Then
			Dim objRegionRect As GraphicsPath =New GraphicsPath()
			objRegionRect.AddRectangle(New RectangleF(XAxis.Position.X, XAxis.Position.Y - XAxis.BorderWidth, XAxis.Length, Lwidth))
			LineArea.Exclude(objRegionRect)
		End If

		If XAxis.EndPoint.X > P1.X + Lwidth Or XAxis.EndPoint.X > P2.X + Lwidth Then
			Dim objRegionRect As GraphicsPath =New GraphicsPath()
			objRegionRect.AddRectangle(New RectangleF(YAxis.Position.X + XAxis.Length, YAxis.Position.Y, Lwidth, YAxis.Length))
			LineArea.Exclude(objRegionRect)
		End If

		Return LineArea
	End Function

	''' <summary>
	''' Forms a right triangle with corner V at (P1.X, P2.Y). x1 is the vertical leg, y3 the
	''' horizontal leg and d0 the segment length, and sina and sinb hold the angles opposite those
	''' legs. Positions 1 and 2 lie on either side of P1, positions 3 and 4 on either side of P2,
	''' each half the line width away. Horizontal segments are offset straight up and down.
	''' </summary>
	Private Function GetLineRegionPoint(ByVal LineWidth As Single, ByVal P1 As PointF, ByVal P2 As PointF, ByVal Position As Integer) As PointF
		Dim Point As PointF
		Dim V As PointF =New PointF(P1.X, P2.Y)

		Dim x1 As Double =Math.Abs(V.Y - P1.Y)
		Dim y3 As Double =Math.Abs(P2.X - V.X)
		Dim d0 As Double =Math.Sqrt(Math.Pow(x1, 2) + Math.Pow(y3, 2))
		Dim sina As Double =Math.Asin(x1 / d0)
		Dim sinb As Double =Math.Asin(y3 / d0)

		Dim Lwidth_2 As Single =LineWidth / 2


		Select Case Position
			Case 1
				Dim y0 As Single =CSng(Math.Sin(sina) * Lwidth_2)
				Dim x0 As Single =CSng(Math.Cos(sina) * Lwidth_2)
				If P1.Y = P2.Y Then
					Point = New PointF(P1.X, P1.Y - Lwidth_2)
				ElseIf P1.Y < P2.Y Then
					Point = New PointF(P1.X - y0, P1.Y + x0)
				Else
					Point = New PointF(P1.X - y0, P1.Y - x0)
				End If

			Case 2
				Dim y0 As Single =CSng(Math.Cos(sinb) * Lwidth_2)
				Dim x0 As Single =CSng(Math.Sin(sinb) * Lwidth_2)
				If P1.Y = P2.Y Then
					Point = New PointF(P1.X, P1.Y + Lwidth_2)
				ElseIf P1.Y < P2.Y Then
					Point = New PointF(P1.X + y0, P1.Y - x0)
				Else
					Point = New PointF(P1.X + y0, P1.Y + x0)
				End If

			Case 3
				Dim y0 As Single =CSng(Math.Cos(sinb) * Lwidth_2)
				Dim x0 As Single =CSng(Math.Sin(sinb) * Lwidth_2)

				If P1.Y = P2.Y Then
					Point = New PointF(P2.X, P2.Y - Lwidth_2)
				ElseIf P1.Y < P2.Y Then
					Point = New PointF(P2.X - y0, P2.Y + x0)
				Else
					Point = New PointF(P2.X - y0, P2.Y - x0)
				End If

			Case 4
				Dim y0 As Single =CSng(Math.Sin(sina) * Lwidth_2)
				Dim x0 As Single =CSng(Math.Cos(sina) * Lwidth_2)

				If P1.Y = P2.Y Then
					Point = New PointF(P2.X, P2.Y + Lwidth_2)
				ElseIf P1.Y < P2.Y Then
					Point = New PointF(P2.X + y0, P2.Y - x0)
				Else
					Point = New PointF(P2.X + y0, P2.Y + x0)
				End If
		End Select

		Return Point
	End Function

	''' <summary>
	''' The first point's circle is copied into a new region through its region data, then each
	''' segment band and the next point's circle are united into it in point order.
	''' </summary>
	Private Function GetLineLegendRegion(ByVal Points As ArrayList, ByVal Axes As ChartAxes, ByVal Serie As ChartSeries.Serie) As Region

		If (Points.Count = 0) Then
			Return Nothing
		End If

		Dim NodeRegion As Region =GetLineNodeRegion(Axes, Serie, CType(Points(0), PointF))
		Dim r As New Region(NodeRegion.GetRegionData())

		For count As Integer =1 To Points.Count - 1
			Dim LineRegion As Region =GetLineRegion(Axes, Serie, CType(Points(count - 1), PointF), CType(Points(count), PointF))
			r.Union(LineRegion)
			NodeRegion = GetLineNodeRegion(Axes, Serie, CType(Points(count), PointF))
			r.Union(NodeRegion)
		Next count

		Return r
	End Function
#End Region


#Region "Legend"
	''' <summary>
	''' Lays rows out top-down from the padded corner and clips to the legend area, so rows that do
	''' not fit are cut off. Each entry has a 10 px colour square over a cell-colour square shifted
	''' by 1 px, with the caption 15 px to the right. A pie gets one block per legend entry, headed
	''' "series (legend)", with one row per slice. A slice row shows its category values joined by "
	''' - ". Headers advance by one row plus 4 px, entries by one row plus 2, and each series by
	''' LEGEND_PADDING.
	''' </summary>
	Public Sub DrawLegend(ByVal Series As ChartSeries, ByVal LegendArea As ChartControl.DrawContainer)
		Try
			Dim IsMultipleSeries As Boolean =False
			If Series.Count() > 1 Then
				IsMultipleSeries = True
			End If

			' The height of one measured word is used as the row height throughout.
			Dim SLegendSize As Integer =CInt(m_chart.Skin.ControlSkin.MeasureString(m_Draw.GetGraphics(), "Test", m_Font).Height)

			Dim X As Integer =CInt(LegendArea.Position.X) + LEGEND_PADDING
			Dim Y As Integer =CInt(LegendArea.Position.Y) + LEGEND_PADDING
			Dim Width As Integer =CInt(LegendArea.Size.Width) - LEGEND_PADDING * 2 - CHARTAREA_OFFSET

			Dim OffsetSquare As Integer =1
			Dim OffsetText As Integer =3

			Dim Graph As Graphics =m_Draw.GetGraphics()
			Graph.SetClip(New RectangleF(LegendArea.Position.X, LegendArea.Position.Y, LegendArea.Size.Width, LegendArea.Size.Height))

			For s As Integer =0 To Series.Count() - 1
				Dim serie As ChartSeries.Serie =Series(s)

				If serie.ShowLegend = False Then
					Continue For
				End If

				If serie.Type = ChartType.Pie Then
					' With no legend entries CountNo stays 0, so one block for slot 0 is still
					' drawn.
					Dim CountNo As Integer =0

					If serie.Legend.Count > 0 Then
						CountNo = serie.Legend.Count - 1
					End If

					For c As Integer =0 To CountNo
						Dim LegendName As String = serie.SerieCaptionName & " (" & serie.Legend.GetLegend(c).Caption & ")"

						m_chart.Skin.ControlSkin.DrawText(m_Draw, New Rectangle(X - OffsetText, Y, Width, SLegendSize), LegendName, TextAlignment.Left, TextCutter.Points)

						Y +=(SLegendSize + LEGEND_NODE_LINE_SPACE*2)
						Dim Nodes As List(Of ChartSeries.SerieNode) = serie.GetNodesByLegend(c)
						Dim nodeColors As ArrayList =GetColors(serie, Nodes.Count)
						For i As Integer =0 To Nodes.Count - 1
							Dim Node As ChartSeries.SerieNode =Nodes(i)

							Dim Indx As Integer =i Mod nodeColors.Count

							Dim aux As Color =CType(nodeColors(Indx), Color)
							m_chart.Skin.ControlSkin.DrawCell(m_Draw, New Rectangle(X + OffsetSquare, Y + OffsetSquare, 10, 10), m_ChartStyle.CellColor, Color.Empty, ColorStyle.Normal)
							m_chart.Skin.ControlSkin.DrawCell(m_Draw, New Rectangle(X, Y, 10, 10), aux, Color.Empty, ColorStyle.Normal)

							Dim NodeText As String = FormatXAxisNodeValue(serie, serie.CircleAxis, CType(serie.CircleAxis(Node.CategoryIndex).Value, ArrayList))
							If NodeText.Equals("") Then
								NodeText = translationService.GetTranslationByKey("empty")
							End If

							m_chart.Skin.ControlSkin.DrawText(m_Draw, New Rectangle(X + 10 + 5, Y - OffsetText, Width, SLegendSize), NodeText, TextAlignment.Left, TextCutter.Points)

							Y +=(SLegendSize + LEGEND_NODE_LINE_SPACE)
						Next i
					Next c
				Else
					Dim Colors As ArrayList =GetColors(serie, 0)

					' Only charts with more than one series show series headers. A series without
					' legend entries then gets a single row with its caption and the first palette
					' colour instead of a header.
					If IsMultipleSeries Then
						If serie.Legend.Count() = 0 Then
							Dim aux As Color =CType(Colors(0), Color)

							m_chart.Skin.ControlSkin.DrawCell(m_Draw, New Rectangle(X + OffsetSquare, Y + OffsetSquare, 10, 10), m_ChartStyle.CellColor, Color.Empty, ColorStyle.Normal)
							m_chart.Skin.ControlSkin.DrawCell(m_Draw, New Rectangle(X, Y, 10, 10), aux, Color.Empty, ColorStyle.Normal)
							m_chart.Skin.ControlSkin.DrawText(m_Draw, New Rectangle(X + 10 + 5, Y - OffsetText, Width, SLegendSize), serie.SerieCaptionName, TextAlignment.Left, TextCutter.Points)
						Else

							m_chart.Skin.ControlSkin.DrawText(m_Draw, New Rectangle(X - OffsetText, Y, Width, SLegendSize), serie.SerieCaptionName, TextAlignment.Left, TextCutter.Points)
							Y +=(SLegendSize + LEGEND_NODE_LINE_SPACE*2)
						End If
					End If

					For c As Integer =0 To serie.Legend.Count() - 1
						Dim Legend As ChartLegend.Legend =serie.Legend.GetLegend(c)
						Dim Indx As Integer =c Mod Colors.Count
						Dim aux As Color =CType(Colors(Indx), Color)

						m_chart.Skin.ControlSkin.DrawCell(m_Draw, New Rectangle(X + OffsetSquare, Y + OffsetSquare, 10, 10), m_ChartStyle.CellColor, Color.Empty, ColorStyle.Normal)
						m_chart.Skin.ControlSkin.DrawCell(m_Draw, New Rectangle(X, Y, 10, 10), aux, Color.Empty, ColorStyle.Normal)

						Dim Caption As String = GetTranslatedText(Legend.Caption)
						' Captions are first passed through the week and quarter translation, and
						' empty results show the translated "empty" word.
						Dim strCaption As String = IIf(Caption = "", translationService.GetTranslationByKey("empty"), Caption).ToString()

						m_chart.Skin.ControlSkin.DrawText(m_Draw, New Rectangle(X + 10 + 5, Y - OffsetText, Width, SLegendSize), strCaption, TextAlignment.Left, TextCutter.Points)

						Y +=(SLegendSize + LEGEND_NODE_LINE_SPACE)
					Next c
				End If
				Y +=LEGEND_PADDING
			Next s
			Graph.ResetClip()
		Catch ex As Exception
			m_chart.Portal.Trace.Log(ex, m_chart)
		End Try
	End Sub

	''' <summary>
	''' Returns 45 px for squares, gaps and padding plus the wider of two values. One is the longest
	''' legend text or pie category text. The other is the caption that is longest by character
	''' count, measured in pixels. Captions are chosen by length, not pixel width. For example, a
	''' caption of 120 px against 90 px of legend text gives 165.
	''' </summary>
	Public Function CalculateWidthLegendArea(Series As ChartSeries) As Single
		Dim TextSize As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, Series.GetMaxLegendText(), m_Font)
		Dim MaxWidth As Single =TextSize.Width
		Dim HasMoreSeries As Boolean =True
		If Series.Count() < 2 Then HasMoreSeries = False

		Dim MaxCaption As String =""

		For Each Serie As ChartSeries.Serie In Series.SerieList
			If Serie.ShowLegend Then
				Dim Caption As String =""
				If Serie.Type = ChartType.Pie Then
					For Each Legend As ChartLegend.Legend In Serie.Legend.LegendList
						Caption =Serie.SerieCaptionName & " (" & Legend.Caption & ")"
						If Caption.Length > MaxCaption.Length Then
							MaxCaption = Caption
						End If
					Next Legend
					If Caption.Length > MaxCaption.Length Then
						MaxCaption = Caption
					End If

					TextSize =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, Serie.CircleAxis.GetMaxText(), m_Font)
					Dim NodeWidth As Single =TextSize.Width
					If NodeWidth > MaxWidth Then
						MaxWidth = NodeWidth
					End If
				ElseIf HasMoreSeries Then
					Caption =Serie.SerieCaptionName
				Else
					Caption =Serie.Legend.GetMaxCaption()
				End If

				If Caption.Length > MaxCaption.Length Then
					MaxCaption = Caption
				End If
			End If
		Next Serie

		TextSize =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, MaxCaption, m_Font)
		Dim CaptionWidth As Single =TextSize.Width
		Dim LegendWidth As Single =45
		If CaptionWidth > MaxWidth Then
			LegendWidth +=CaptionWidth
		Else
			LegendWidth +=MaxWidth
		End If

		Return LegendWidth
	End Function

	''' <summary>
	''' Estimates the height DrawLegend will use and reports whether it exceeds Height. Here a
	''' header is counted for each series whenever the list is not empty. Example for one non-pie
	''' series with 3 entries and a 13 px label: 17 + 39 + 4 + 15 = 75.
	''' </summary>
	Public Function IsOutOfLegendArea(Series As ChartSeries, Height As Single) As Boolean

		Dim SLabel As SizeF =m_chart.Skin.ControlSkin.MeasureString(m_Graphic, "Test", m_Font)
		Dim SLabelH As Integer =CInt(SLabel.Height)
		Dim SLegendSize As Integer =0
		Dim HasMoreSeries As Boolean =False
		If Series.Count() > 0 Then HasMoreSeries = True

		For Each Serie As ChartSeries.Serie In Series.SerieList
			If Serie.ShowLegend = False Then
				Continue For
			End If
			If Serie.Type = ChartType.Pie Then
				If HasMoreSeries Then
					SLegendSize +=(SLabelH + LEGEND_NODE_LINE_SPACE * 2) * Serie.Legend.Count()
				End If
				' Pie slice rows are estimated from the series' total node count, with 2 px
				' between rows.
				SLegendSize +=SLabelH * Serie.Nodes.Count + LEGEND_NODE_LINE_SPACE * (Serie.Nodes.Count - 1)
			Else
				'if has more series add text header of serie
				If HasMoreSeries Then
					SLegendSize +=(SLabelH + LEGEND_NODE_LINE_SPACE * 2)
				End If
				SLegendSize +=Serie.Legend.Count() * SLabelH + (LEGEND_NODE_LINE_SPACE) * (Serie.Legend.Count() - 1)
			End If
			SLegendSize +=LEGEND_PADDING
		Next Serie

		Dim HeightInt As Integer =CInt(Height)
		If SLegendSize > HeightInt Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Picks the longest formatted label by character count, not by measured width. An empty column
	''' yields an empty string.
	''' </summary>
	Private Function GetXAxisMaxLenText(XAxis As ChartAxes.Axis, ByVal ColumnIndex As Integer) As String
		Dim values As ArrayList =XAxis.GetValues(ColumnIndex)
		Dim strMaxValue As String =""

		For Each value As Object In values
			Dim strValue As String =FormatAxisTextValue(XAxis, value, ColumnIndex)
			If strValue.Length > strMaxValue.Length Then
				strMaxValue = strValue
			End If
		Next value
		Return strMaxValue
	End Function

	''' <summary>
	''' Joins the formatted value of each column with " - ", using the column index to pick each
	''' text format.
	''' </summary>
	Private Function FormatXAxisNodeValue(ByVal Serie As ChartSeries.Serie, ByVal Axis As ChartAxes.Axis, ByVal Values As ArrayList) As String
		Dim strTxt As String = ""
		For i As Integer =0 To Values.Count - 1
			Dim val As Object = Values(i)
			strTxt &=FormatAxisTextValue(Axis, val, i)
			If i < Values.Count - 1 Then
				strTxt &=" - "
			End If
		Next i

		Return strTxt
	End Function
#End Region


	''' <summary>
	''' The count only matters for the shade palettes. It is the legend count for axis types and
	''' donuts, or the slice count passed for pies, and at least 1. Fixed palettes return their own
	''' list whatever the count, so callers index colours modulo the list size.
	''' </summary>
	Public Function GetColors(ByVal Serie As ChartSeries.Serie, Optional ByVal PieNodeCount As Integer =0) As ArrayList
		Dim NoNodes As Integer =1
		Select Case Serie.Type
			Case ChartType.Bar, ChartType.StackedBar, ChartType.Area, ChartType.Line, ChartType.Donut
				If Serie.Legend.Count > 0 Then NoNodes = Serie.Legend.Count
			Case ChartType.Pie
				If PieNodeCount > 0 Then
					NoNodes = PieNodeCount
				End If
		End Select

		Return m_Colors.GetColorList(Serie.ColorPallette, NoNodes)
	End Function

	''' <summary>
	''' Maps Transparency from 0–100 onto alpha 0–255, where 100 is opaque and 50 gives CByte(127.5)
	''' = 128. A result outside the byte range throws, and the catch then uses 255.
	''' </summary>
	Public Function GetColor(ByVal Serie As ChartSeries.Serie, ByVal ChosenColor As Color, Optional ByVal Alpha As Integer =- 1) As Color
		If Alpha = -1 Then
			Try
				Alpha = CByte(Serie.Transparency / 100 * 255)
			Catch
				Alpha = 255
			End Try
		End If

		Return Color.FromArgb(Alpha, ChosenColor)
	End Function

#Region "Format Text"
	''' <summary>
	''' Text depends on the axis time scale. Day and month scales print the day of the month, and a
	''' year scale prints the month name. Week and work-week scales apply the column's format. A
	''' normal scale turns "month" formats into culture month names, translates week and quarter
	''' words before formatting, and otherwise formats directly. Out-of-range months and unknown
	''' scales return "".
	''' </summary>
	Private Function FormatAxisTextValue(ByVal Axis As ChartAxes.Axis, ByVal Value As Object, ByVal IndexFormat As Integer) As String
		Select Case Axis.TimeScaleType

			Case ChartAxes.AxisXType.Normal
				Dim strFormat As String = Axis.TextFormat(IndexFormat).ToString
				If String.Equals(strFormat, VALUEFORMAT_MONTH, StringComparison.InvariantCultureIgnoreCase) Then
					Dim monthIndex As Integer = CInt(Value)
					If (monthIndex < 1 OrElse monthIndex > 12) Then
						Exit Select
					End If
					' Only the month name is printed, so the fixed year and day do not matter.
					Return New DateTime(2000, monthIndex, 1).ToString("MMMM")
				End If
				' "weekday" contains "week", so the week test alone already covers it. Parsable
				' values are formatted as numbers so that numeric format codes apply.
				If InStr(strFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture), "weekday", CompareMethod.Text) > 0 Or InStr(strFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture), "week", CompareMethod.Text) > 0 Or InStr(strFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture), VALUEFORMAT_QUARTER, CompareMethod.Text) > 0 Then
					Dim strValue As String =GetTranslatedText(strFormat)
					Dim val As Double =0
					If Double.TryParse(Value.ToString(), val) Then
						Return Format(val, strValue)
					Else
						Return Format(Value, strValue)
					End If
				Else
					Return Format(Value, strFormat)
				End If

			Case ChartAxes.AxisXType.Day, ChartAxes.AxisXType.Month
				Return CStr(CDate(Value).Day)

			Case ChartAxes.AxisXType.Week, ChartAxes.AxisXType.WorkWeek
				Return Format(Value, Axis.TextFormat(IndexFormat).ToString())

			Case ChartAxes.AxisXType.Year
				Return MonthName(CDate(Value).Month, False)
		End Select

		Return ""
	End Function


	''' <summary>
	''' Replaces only the first matching word. "weekday" is tested before "week" so that "day" is
	''' not left behind. When a word matches, the whole result is lower-cased; otherwise the text is
	''' returned unchanged.
	''' </summary>
	Private Function GetTranslatedText(ByVal Text As String) As String
		If InStr(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "weekday") > 0 Then
			Return Replace(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "weekday", translationService.GetTranslationByKey("Weekday"))
		End If
		If InStr(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "week") > 0 Then
			Return Replace(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "week", translationService.GetTranslationByKey("Week"))
		End If
		If InStr(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), VALUEFORMAT_QUARTER) > 0 Then
			Return Replace(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), VALUEFORMAT_QUARTER, translationService.GetTranslationByKey("Quarter"))
		End If

		Return Text
	End Function
#End Region

#Region "Colors"
	''' <summary>
	''' Turns a palette choice into a list of colours. Callers index the list modulo its length.
	''' </summary>
	Public Class Colors

		''' <summary>
		''' pie case, the Count is number of pie nodes
		''' otherwise count is the number of series if the max axis isn't multivalues, else it is the number of max columns
		''' </summary>
		Friend Function GetColorList(ByVal Palette As Type, Optional ByVal Count As Integer =5) As ArrayList
			' Fixed and single-colour palettes ignore Count. Only the shade palettes build Count
			' entries. A value not matched here returns Nothing.
			Select Case Palette
				Case Type.Fat : Return GetFat()
				Case Type.HightContrast : Return GetHighContrast()
				Case Type.Pastelle : Return GetPastelle()
				Case Type.UniBlue : Return GetUni(Color.FromArgb(81, 121, 214))
				Case Type.UniGreen : Return GetUni(Color.FromArgb(102, 204, 102))
				Case Type.UniRed : Return GetUni(Color.FromArgb(239, 47, 65))
				Case Type.UniYellow : Return GetUni(Color.FromArgb(255, 199, 0))
				Case Type.ShadesBlue : Return GetShades(Color.FromArgb(32, 80, ChartRender.CHARTCONTROL_SIZE_HEIGHT), Count)
				Case Type.ShadesGreen : Return GetShades(Color.FromArgb(27, 121, 27), Count)
				Case Type.ShadedRed : Return GetShades(Color.FromArgb(225, 0, 14), Count)
				Case Type.ShadesYellow : Return GetShades(Color.FromArgb(255, 199, 0), Count)
			End Select

			Return Nothing
		End Function

		Public Sub New()
		End Sub

		Private Function GetFat() As ArrayList
			Dim ColorMap As ArrayList =New ArrayList()
			ColorMap.Add(Color.FromArgb(81, 121, 214))
			ColorMap.Add(Color.FromArgb(102, 204, 102))
			ColorMap.Add(Color.FromArgb(239, 47, 65))
			ColorMap.Add(Color.FromArgb(255, 199, 0))
			ColorMap.Add(Color.FromArgb(97, 189, 242))
			ColorMap.Add(Color.FromArgb(255, 255, 204))
			ColorMap.Add(Color.FromArgb(117, 136, 221))
			ColorMap.Add(Color.FromArgb(47, 94, 140))
			ColorMap.Add(Color.FromArgb(7, 186, 206))
			ColorMap.Add(Color.ForestGreen)
			ColorMap.Add(Color.Blue)
			ColorMap.Add(Color.Brown)
			ColorMap.Add(Color.BlueViolet)
			Return ColorMap
		End Function

		Private Function GetPastelle() As ArrayList
			Dim ColorMap As ArrayList =New ArrayList()
			ColorMap.Add(Color.FromArgb(246,189,185))
			ColorMap.Add(Color.FromArgb(173,199,207))
			ColorMap.Add(Color.FromArgb(184,220,185))
			ColorMap.Add(Color.FromArgb(219, 159, 255))
			ColorMap.Add(Color.FromArgb(255, 205, 201))
			ColorMap.Add(Color.FromArgb(159, 166, 255))
			ColorMap.Add(Color.Bisque)
			ColorMap.Add(Color.PaleGreen)
			ColorMap.Add(Color.LightSkyBlue)
			ColorMap.Add(Color.LightCyan)
			ColorMap.Add(Color.YellowGreen)
			ColorMap.Add(Color.LightSalmon)
			ColorMap.Add(Color.LightSeaGreen)
			Return ColorMap
		End Function

		Private Function GetHighContrast() As ArrayList
			Dim ColorMap As ArrayList =New ArrayList()
			ColorMap.Add(Color.FromArgb(161, 253, 63))
			ColorMap.Add(Color.FromArgb(255, 234, 43))
			ColorMap.Add(Color.FromArgb(255, 157, 0))
			ColorMap.Add(Color.FromArgb(0, 165, 255))
			ColorMap.Add(Color.FromArgb(189, 189, 255))
			ColorMap.Add(Color.FromArgb(255, 44, 159))
			Return ColorMap
		End Function

		Private Function GetUni(ByVal Color As Color) As ArrayList
			Dim ColorMap As ArrayList =New ArrayList()
			ColorMap.Add(Color)
			Return ColorMap
		End Function

		''' <summary>
		''' Starts with the base colour and adds Count−1 blends with white. The blend weight is 255
		''' × (Count − i) / Count, so Count 5 gives weights 204, 153, 102 and 51. A count of zero or
		''' less falls back to 5.
		''' </summary>
		Private Function GetShades(ByVal Color As Color, ByVal Count As Integer) As ArrayList
			If Count <= 0 Then
				Count = 5
			End If
			Dim ColorMap As ArrayList =New ArrayList()
			ColorMap.Add(Color)
			For i As Integer =1 To Count - 1
				Dim C As Color =ColorAndStyle.Blend(Color, Color.White, CInt(255 * (Count - i) / Count))
				ColorMap.Add(C)
			Next i

			Return ColorMap
		End Function


		''' <summary>
		''' The palette choice read from a series' ColorPallette.
		''' </summary>
		Public Enum Type
			Fat = 0
			Pastelle = 1
			HightContrast = 2
			UniBlue = 3
			UniGreen = 4
			UniRed = 5
			UniYellow = 6
			ShadesBlue = 7
			ShadesGreen = 8
			ShadedRed = 9
			ShadesYellow = 10
		End Enum
	End Class
#End Region

End Class
