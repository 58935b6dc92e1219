' Wraps a late-bound Excel chart object so chart settings from the program's ChartRenderer and
' ChartSeries types can be applied to a chart in a workbook. The outer class holds the chart and
' hands out Serie and Axis wrappers around its series and axes, and each of these writes
' properties straight onto the underlying object. A typical path feeds a sheet's used range in
' through SetData, sets the chart type, title and legend, then looks up single series by index or
' by header text found in the sheet and styles them. Serie methods read back the series ChartType,
' so SetLineProperties, SetColor and SetPointsColor act according to the type codes that
' SetRendererType writes.
Imports OblaTec.BW2Browser.Controls

Namespace Tools.OfficeIntegration.Excel
    Public Class Chart
        ''' <summary>
        ''' The chart object passed to the constructor; every member calls it late-bound, so a wrong
        ''' member name or argument type fails only at run time.
        ''' </summary>
        Private m_XLChart As Object = Nothing
        ''' <summary>
        ''' Values are passed unchanged as the second argument of SetSourceData in SetData.
        ''' </summary>
        Public Enum PlotBy
            Rows = 1
            Columns = 2
        End Enum
        ''' <summary>
        ''' Each value equals the code that SetLegend writes to Legend.Position for it.
        ''' </summary>
        Public Enum LegendPosition
            Bottom = -4107
            Corner = 2
            Left = -4131
            Right = -4152
            Top = -4160
        End Enum
        ''' <summary>
        ''' The numeric value is the axis-type argument of HasAxis in AxisVisible and matches the
        ''' first argument that GetAxis passes to Axes.
        ''' </summary>
        Public Enum AxisType
            Category = 1
            Value = 2
        End Enum
        ''' <summary>
        ''' Wraps one series from the chart's series collection; only GetSerie creates it, through
        ''' the Friend constructor.
        ''' </summary>
        Public Class Serie
            ''' <summary>
            ''' Cast to Integer and written to the series MarkerStyle by SetLineProperties.
            ''' </summary>
            Public Enum MarkerStyle
                None = -4142
                [Square] = 2
                Triangle = 3
                Star = 5
                Circle = 8
            End Enum
            Private m_XLSerie As Object
            Friend Sub New(ByVal Serie As Object)
                m_XLSerie = Serie
            End Sub
            ''' <summary>
            ''' Uses the same code table as the chart-level SetRendererType, but for this series
            ''' alone; any renderer not listed throws. Later checks compare ChartType with 4 (Line)
            ''' and with 5 or -4120 (Pie, Donut) from this table.
            ''' </summary>
            Friend Sub SetRendererType(ByVal Type As ChartRenderer.Type)
                Select Case Type
                    Case ChartRenderer.Type.Bar
                        m_XLSerie.ChartType = 51
                    Case ChartRenderer.Type.StackedBar
                        m_XLSerie.ChartType = 52
                    Case ChartRenderer.Type.Line
                        m_XLSerie.ChartType = 4
                    Case ChartRenderer.Type.Area
                        m_XLSerie.ChartType = 1
                    Case ChartRenderer.Type.Pie
                        m_XLSerie.ChartType = 5

                    Case ChartRenderer.Type.Donut
                        m_XLSerie.ChartType = -4120
                    Case Else
                        Throw New Exception("BW2ChartRendererNotSupported")
                End Select
            End Sub
            ''' <summary>
            ''' Values and Names apply data labels with different label type codes, no legend key
            ''' and automatic text; None, like any unlisted value, leaves existing labels as they
            ''' are.
            ''' </summary>
            Friend Sub SetBarInscription(ByVal Type As ChartSeries.Serie.InscriptionType)
                Select Case Type
                    Case ChartSeries.Serie.InscriptionType.Values
                        m_XLSerie.ApplyDataLabels(2, LegendKey:=False, AutoText:=True)
                    Case ChartSeries.Serie.InscriptionType.Names
                        m_XLSerie.ApplyDataLabels(4, LegendKey:=False, AutoText:=True)
                    Case ChartSeries.Serie.InscriptionType.None
                        Return
                End Select
            End Sub
            ''' <summary>
            ''' Acts only when ChartType is 4, the code set for Line; other types ignore both
            ''' arguments. Size falls into four weight bands: Size 3 gives 1, 7 gives 2, 12 gives
            ''' -4138, and 15 or more gives 4.
            ''' </summary>
            Friend Sub SetLineProperties(ByVal Size As Integer, ByVal Marker As MarkerStyle)
                If m_XLSerie.ChartType = 4 Then
                    If Size < 5 Then
                        m_XLSerie.Border.Weight = 1
                    ElseIf Size < 10 Then
                        m_XLSerie.Border.Weight = 2
                    ElseIf Size < 15 Then
                        m_XLSerie.Border.Weight = -4138
                    Else
                        m_XLSerie.Border.Weight = 4
                    End If
                    m_XLSerie.MarkerStyle = CInt(Marker)
                End If
            End Sub
            ''' <summary>
            ''' A line series (code 4) takes the colour on its border and both marker colours; every
            ''' other type fills its interior with a solid pattern (Pattern 1).
            ''' </summary>
            Friend Sub SetColor(ByVal Color As Drawing.Color)
                If m_XLSerie.ChartType = 4 Then
                    ' RGB packs the channels as R + G*256 + B*65536, so pure red (255,0,0) becomes
                    ' 255.
                    Dim Value As Integer = RGB(Color.R, Color.G, Color.B)
                    m_XLSerie.Border.Color = Value
                    m_XLSerie.MarkerBackgroundColor = Value
                    m_XLSerie.MarkerForegroundColor = Value
                Else
                    m_XLSerie.Interior.Color = RGB(Color.R, Color.G, Color.B)
                    m_XLSerie.Interior.Pattern = 1
                End If
            End Sub
            ''' <summary>
            ''' Colours one slice of a Pie (5) or Donut (-4120) series and leaves other types alone.
            ''' Index is zero-based and is matched against a counter over Points, so Index 0 is the
            ''' first point.
            ''' </summary>
            Friend Sub SetPointsColor(ByVal Color As Drawing.Color, ByVal Index As Integer)
                Dim SeriesType As Object = m_XLSerie.ChartType
                If SeriesType = 5 OrElse SeriesType = -4120 Then
                    Dim PointIndex As Integer = 0
                    For Each XLPoint As Object In m_XLSerie.Points
                        ' Points past counter 256 are not visited, so an Index above 256 never
                        ' matches; the loop does not stop after a match.
                        If PointIndex > 256 Then
                            Exit For
                        ElseIf PointIndex = Index Then
                            XLPoint.Interior.Color = RGB(Color.R, Color.G, Color.B)
                            XLPoint.Interior.Pattern = 1
                        End If
                        PointIndex = PointIndex + 1
                    Next
                End If
            End Sub
        End Class
        ' Excel axis check for bar / column chart 
        Public Class Axis
            Private m_XLAxis As Object
            ''' <summary>
            ''' The category type is set inside Try and any exception is dropped, so the wrapper is
            ''' still built when the axis rejects the assignment.
            ''' </summary>
            Friend Sub New(ByVal Axis As Object)
                m_XLAxis = Axis
                Try
                    m_XLAxis.CategoryType = -4105
                Catch ex As Exception

                End Try
            End Sub
            Public Property ShowMajorGridlines As Boolean
                Get
                    Return m_XLAxis.HasMajorGridlines
                End Get
                Set(ByVal value As Boolean)
                    m_XLAxis.HasMajorGridlines = value
                End Set
            End Property
            Public Property ShowMinorGridlines As Boolean
                Get
                    Return m_XLAxis.HasMinorGridlines
                End Get
                Set(ByVal value As Boolean)
                    m_XLAxis.HasMinorGridlines = value
                End Set
            End Property
            Public Property IsBarStyle As Boolean
                Get
                    Return m_XLAxis.AxisBetweenCategories
                End Get
                Set(ByVal value As Boolean)
                    m_XLAxis.AxisBetweenCategories = value
                End Set
            End Property
            ''' <summary>
            ''' Writes only the four auto flags; explicit limits and units come from SetScale.
            ''' </summary>
            Public Sub SetScaleAuto(ByVal IsMinAuto As Boolean, ByVal IsMaxAuto As Boolean, ByVal IsMinorUnitAuto As Boolean, ByVal IsMajorUnitAuto As Boolean)
                m_XLAxis.MinimumScaleIsAuto = IsMinAuto
                m_XLAxis.MaximumScaleIsAuto = IsMaxAuto
                m_XLAxis.MinorUnitIsAuto = IsMinorUnitAuto
                m_XLAxis.MajorUnitIsAuto = IsMajorUnitAuto
            End Sub
            ''' <summary>
            ''' The Decimal arguments go to the axis through late-bound assignments, minimum first,
            ''' then maximum, minor unit and major unit.
            ''' </summary>
            Public Sub SetScale(ByVal Min As Decimal, ByVal Max As Decimal, ByVal MinorUnit As Decimal, ByVal MajorUnit As Decimal)
                m_XLAxis.MinimumScale = Min
                m_XLAxis.MaximumScale = Max
                m_XLAxis.MinorUnit = MinorUnit
                m_XLAxis.MajorUnit = MajorUnit
            End Sub
        End Class
        ''' <summary>
        ''' Takes an existing chart object unchecked, so Nothing fails only on the first member
        ''' call.
        ''' </summary>
        Public Sub New(ByVal Chart As Object)
            m_XLChart = Chart
        End Sub
        ''' <summary>
        ''' The whole used range becomes the source, so every filled cell on that sheet is charted;
        ''' Plotby goes in as its integer value (Rows 1, Columns 2).
        ''' </summary>
        Public Sub SetData(ByVal FromSheet As Workbook.Sheet, Optional ByVal Plotby As PlotBy = PlotBy.Rows)
            Dim XLSource As Object = FromSheet.InnerSheet.usedrange
            m_XLChart.SetSourceData(XLSource, Plotby)
        End Sub
        ''' <summary>
        ''' Index is one-based like the series collection: 0, negatives or values past Count return
        ''' Nothing instead of raising an error.
        ''' </summary>
        Public Function GetSerie(ByVal Index As Integer) As Serie
            If Index > 0 AndAlso Index <= m_XLChart.seriescollection.Count Then
                Dim XLSerie As Object = m_XLChart.seriescollection.Item(Index)
                Return New Serie(XLSerie)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Find returns the first match in the used range and is then called again from the
        ''' previous hit until a cell lies within the first XCount columns (SwitchAxis) or rows
        ''' (otherwise). Find wraps round, so coming back to FirstAddress means no cell qualified,
        ''' and the search ends with Nothing.
        ''' </summary>
        Public Function GetSerie(ByVal Sheet As Workbook.Sheet, ByVal Name As String, ByVal SwitchAxis As Boolean, ByVal XCount As Integer) As Serie
            Dim XLRange As Object = Sheet.InnerSheet.usedrange
            Dim XLCell As Object = XLRange.Find(Name)
            Dim FirstAddress As String = If(XLCell Is Nothing, Nothing, CStr(XLCell.Address))
            If SwitchAxis Then
                ' The first hit is tested before any further Find, so it is used at once if it
                ' already qualifies.
                Do Until XLCell Is Nothing OrElse XLCell.Column <= XCount
                    XLCell = XLRange.Find(Name, XLCell)
                    If XLCell IsNot Nothing AndAlso CStr(XLCell.Address) = FirstAddress Then XLCell = Nothing
                Loop
            Else
                Do Until XLCell Is Nothing OrElse XLCell.Row <= XCount
                    XLCell = XLRange.Find(Name, XLCell)
                    If XLCell IsNot Nothing AndAlso CStr(XLCell.Address) = FirstAddress Then XLCell = Nothing
                Loop
            End If
            ' The series number is the other coordinate minus one: unswitched, a hit at row 1,
            ' column 3 with XCount 1 qualifies and gives series 2; switched, the row minus one is
            ' used.
            If XLCell IsNot Nothing Then
                Dim Index As Integer = XLCell.Column - 1
                If SwitchAxis Then Index = XLCell.Row - 1
                Return GetSerie(Index)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Same wrap-round search as the previous overload, but with two bounds; AndAlso binds
        ''' tighter than OrElse, so the loop stops at Nothing or at a cell that passes both tests.
        ''' </summary>
        Public Function GetSerie(ByVal Sheet As Workbook.Sheet, ByVal Name As String, ByVal SwitchAxis As Boolean, ByVal LegendCount As Integer, ByVal SerieIndex As Integer) As Serie
            Dim XLRange As Object = Sheet.InnerSheet.usedrange
            Dim XLCell As Object = XLRange.Find(Name)
            Dim FirstAddress As String = If(XLCell Is Nothing, Nothing, CStr(XLCell.Address))
            If SwitchAxis Then
                Do Until XLCell Is Nothing OrElse XLCell.Row <= LegendCount AndAlso XLCell.Column >= SerieIndex
                    XLCell = XLRange.Find(Name, XLCell)
                    If XLCell IsNot Nothing AndAlso CStr(XLCell.Address) = FirstAddress Then XLCell = Nothing
                Loop
            Else
                ' Unswitched, a hit must lie in the first LegendCount columns and on row
                ' SerieIndex or below; switched, in the first LegendCount rows and in column
                ' SerieIndex or later.
                Do Until XLCell Is Nothing OrElse XLCell.Column <= LegendCount AndAlso XLCell.Row >= SerieIndex
                    XLCell = XLRange.Find(Name, XLCell)
                    If XLCell IsNot Nothing AndAlso CStr(XLCell.Address) = FirstAddress Then XLCell = Nothing
                Loop
            End If
            If XLCell IsNot Nothing Then
                ' The roles are the reverse of the other overload: unswitched, a hit at column 1,
                ' row 4 gives series 3.
                Dim Index As Integer = XLCell.Row - 1
                If SwitchAxis Then Index = XLCell.Column - 1
                Return GetSerie(Index)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Wraps the category or value axis of axis group 1; any other AxisType value returns
        ''' Nothing.
        ''' </summary>
        Public Function GetAxis(ByVal Type As AxisType) As Axis
            Select Case Type
                Case AxisType.Category
                    Dim XLAxis As Object = m_XLChart.Axes(1, 1)
                    Return New Axis(XLAxis)
                Case AxisType.Value
                    Dim XLAxis As Object = m_XLChart.Axes(2, 1)
                    Return New Axis(XLAxis)
            End Select
            Return Nothing
        End Function
        ''' <summary>
        ''' Get reports group 1 only; Set shows or hides the group 1 axis of that type and always
        ''' hides the group 2 axis of the same type.
        ''' </summary>
        Public Property AxisVisible(ByVal Type As AxisType) As Boolean
            Get
                Return m_XLChart.HasAxis(CInt(Type), 1)
            End Get
            Set(ByVal value As Boolean)
                m_XLChart.HasAxis(CInt(Type), 1) = value
                m_XLChart.HasAxis(CInt(Type), 2) = False
            End Set
        End Property
        ''' <summary>
        ''' Pie (5) and Donut (-4120) series are skipped; every other series is moved to axis group
        ''' 1.
        ''' </summary>
        Friend Sub SetSeriesToPrimaryAxis()
            For Each XLSerie As Object In m_XLChart.SeriesCollection
                If XLSerie.ChartType <> 5 AndAlso XLSerie.ChartType <> -4120 Then
                    XLSerie.AxisGroup = 1
                End If
            Next
        End Sub
        ''' <summary>
        ''' Applies the same code table as Serie.SetRendererType to the whole chart; an unsupported
        ''' renderer throws and leaves the previous type in place.
        ''' </summary>
        Friend Sub SetRendererType(ByVal Type As ChartRenderer.Type)
            Select Case Type
                Case ChartRenderer.Type.Bar
                    m_XLChart.ChartType = 51
                Case ChartRenderer.Type.StackedBar
                    m_XLChart.charttype = 52
                Case ChartRenderer.Type.Line
                    m_XLChart.charttype = 4
                Case ChartRenderer.Type.Area
                    m_XLChart.charttype = 1
                Case ChartRenderer.Type.Pie
                    m_XLChart.charttype = 5
                Case ChartRenderer.Type.Donut
                    m_XLChart.charttype = -4120
                Case Else
                    Throw New Exception("BW2ChartRendererNotSupported")
            End Select
        End Sub
        ''' <summary>
        ''' An empty Caption turns the title off and skips the rest. HasTitle is read back, so the
        ''' font settings run only when the chart has a title. FontStyle goes in as the numeric
        ''' value of the Drawing.FontStyle flags.
        ''' </summary>
        Friend Sub SetTitle(ByVal Caption As String, ByVal FontName As String, ByVal FontStyle As Drawing.FontStyle, ByVal FontSize As Integer)
            m_XLChart.HasTitle = (Caption <> "")
            If m_XLChart.HasTitle Then
                Dim XLTitle As Object = m_XLChart.ChartTitle
                XLTitle.Characters.Text = Caption
                XLTitle.AutoScaleFont = True
                XLTitle.Font.Name = FontName
                XLTitle.Font.FontStyle = FontStyle
                XLTitle.Font.Size = FontSize
                XLTitle.Font.ColorIndex = -4105
                ' Drops the local reference to the title once it is styled.
                XLTitle = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The legend is always switched on first; the Select then writes the code for Position,
        ''' and a value outside the enum leaves the current position unchanged.
        ''' </summary>
        Friend Sub SetLegend(ByVal Position As LegendPosition)
            m_XLChart.HasLegend = True
            If m_XLChart.HasLegend Then
                Select Case Position
                    Case LegendPosition.Top
                        m_XLChart.Legend.Position = -4160
                    Case LegendPosition.Right
                        m_XLChart.Legend.Position = -4152
                    Case LegendPosition.Left
                        m_XLChart.Legend.Position = -4131
                    Case LegendPosition.Bottom
                        m_XLChart.Legend.Position = -4107
                    Case LegendPosition.Corner
                        m_XLChart.Legend.Position = 2
                End Select
            End If
        End Sub
        ''' <summary>
        ''' Calls the chart's Location with the code 1 and the given sheet name.
        ''' </summary>
        Public Sub InsertChart(ByVal SheetName As String)
            m_XLChart.Location(1, SheetName)
        End Sub
    End Class
End Namespace
