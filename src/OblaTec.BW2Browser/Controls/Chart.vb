' Paints a data chart (background, title, gridlines, series, legend, axes and border) onto a
' Forms.Drawing surface and works out how much room the axes get. The first OnLayout after a
' layout has been set does a one-time setup: it picks a default serie, initialises filters, saves
' the default layout, loads user settings and configures the toolbar. Every OnLayout then calls
' RefreshDataInner. OnRefresh paints the layers in a fixed order and keeps the finished bitmap.
' The draw helpers share m_Background and m_DrawArea as position and size holders, and the sizing
' helpers read the border fields, the legend, the title, the toolbar and the current axis state.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.QueryNodes
Imports OblaTec.BW2Browser.Forms
Imports CYRIVO.Portal
Imports NCrontab
Imports System.Configuration

Namespace Controls
<System.ComponentModel.DesignerCategory("DataControls")> _
    Partial Public Class Chart
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IFilterableControl

#Region "Members"
    Friend Shared m_BarIcon As String = "chart_column"
    Friend Shared m_StackedBarIcon As String = "chart_columnstacked"
    Friend Shared m_LineIcon As String = "chart_line"
    Friend Shared m_AreaIcon As String = "chart_area"
    Friend Shared m_PieIcon As String = "chart_pie"
    Friend Shared m_DonutIcon As String = "chart_doughnut"

    ''' <summary>
    ''' m_IsLayoutSet and m_LayoutInitialised together gate the one-time setup in OnLayout: it runs
    ''' only when a layout is set and setup has not yet happened.
    ''' </summary>
    Dim m_DefaultLayout As Byte()
    Dim m_IsLayoutSet As Boolean = False
    Dim m_LayoutInitialised As Boolean = False
    Dim m_LayoutVersion As Integer = 0
    Friend m_RestoringLayout As Boolean = False
    Dim m_TimeScale_Legend_SQL As String = ""
    Dim m_TimeScale_Legend_TransFormat As String = "Medium"
    Dim m_TimeScale_StartDate As Date = Today()

    Dim m_DefaultSeperator As Char = "_"

    Dim m_KeySeparator As String = ","
    Dim m_CaptionSeperator As String = " - "
    Private m_EmptyKey As String = "EMPTY"

    ''' <summary>
    ''' Pixel margins that GetYAxisHeight and GetXAxisSize subtract from the control size.
    ''' </summary>
    Dim m_UpperBorder As Integer = 10
    Dim m_LeftBorder As Integer = 10
    Dim m_LowerBorder As Integer = 10
    Dim m_RightBorder As Integer = 10
    Dim m_LegendBorder As Integer = 10
    Dim m_TitleBorder As Integer = 10

#End Region

#Region "Item Properties"

    Private WithEvents m_Item As BusinessItem
    Private WithEvents m_Portal As Portal
    Private WithEvents m_Application As Application

    Private WithEvents m_ListColorPalette As ListItems

    ' Actually, makes no sense to use the ChartListSeries listitems here.
    ' The series should be enabled and disabled by setting the xxx itself, 
    ' The listitems, if shown, should represent this wherever posible.
    Private WithEvents m_ListSeries As ListItems


#End Region


#Region " Declares "
    Friend m_Font As Font
    Private m_Pen As Pen
    Private m_Brush As SolidBrush
    Private m_Fontbrush As Brush
    Private m_ErrorBrush As SolidBrush

    ''' <summary>
    ''' When True, OnRefresh paints only the plain background and edge instead of the chart.
    ''' </summary>
    Private m_ChartException As Boolean = False
#End Region


#Region " Structures "

    Friend m_Style As Style = Style.Normal
    Public Series As ChartSeries
    Friend m_Axes As ChartAxes
    Friend m_Legend As ChartLegend
    Friend m_Title As Title

    Friend m_Background As BGInfo

    Friend m_DrawArea As DrawAreaInfo

    Friend m_DatabaseFilters As Forms.Filters

    Private m_SelectedAxis As ChartAxes.Axis = Nothing
    Private m_SelectedSerie As ChartSeries.Serie = Nothing
    Private m_SelectedColumn As ChartSeries.Serie.Columns.Column = Nothing
    ''' <summary>
    ''' The change check compares references, so assigning the serie that is already selected does
    ''' not trigger a toolbar or organize-window update. OnLayout writes m_SelectedSerie directly
    ''' and so skips both calls.
    ''' </summary>
    Friend Property SelectedSerie() As ChartSeries.Serie
        Get
            Return m_SelectedSerie
        End Get
        Set(ByVal Value As ChartSeries.Serie)
            If m_SelectedSerie IsNot Value Then
                m_SelectedSerie = Value
                ' need here than in the function otherwise a lot of re-initialising
                ' (eg otherwise the change the combobox ... which leads in a lot of updates while one is interested on true user actions.
                UpdateTB()
                InitOrganizeWindow()
            End If
        End Set
    End Property


    Friend Property SelectedColumn() As ChartSeries.Serie.Columns.Column
        Get
            Return m_SelectedColumn
        End Get
        Set(ByVal Value As ChartSeries.Serie.Columns.Column)
            m_SelectedColumn = Value
        End Set
    End Property

    Friend Property SelectedAxis() As ChartAxes.Axis
        Get
            Return m_SelectedAxis
        End Get
        Set(ByVal Value As ChartAxes.Axis)
            m_SelectedAxis = Value
        End Set
    End Property

#End Region

#Region " Edit and Toolbar "

    Private m_Edititem As BusinessItem
    Private m_IgnorePropertyChange As Boolean = False

    Private WithEvents m_OrganizeWindow As ChartProps
    Private m_OrganizeWindowGUID As String = "a4a5e2f3-83b5-4db8-9c07-28d18b39c135"

    Private m_TBVisible As Boolean = True
    Friend m_TBHidePageSeries As Boolean = False
    Friend m_TBHidePageAxis As Boolean = False
    Friend m_TBHidePageCommon As Boolean = False
    Friend m_TBHideSubContainerColorPalette As Boolean = False
    Friend m_TBHideSubContainerRenderer As Boolean = False
    Private m_TBShowFilters As Boolean = True

    Friend WithEvents m_TB As ToolBar
    Private WithEvents m_SeriesMenuItem As Tools.MenuItem

    Private m_ShowContextMenu As Boolean = False

    Private m_txtTitleBW2Notification As String = ""
    Private m_txtTitleBW2StatementError As String = ""

    Private m_Bitmap As Bitmap

    ''' <summary>
    ''' Keys are compared case-insensitively under the invariant culture, so "Region" and "REGION"
    ''' address the same entry.
    ''' </summary>
    Private m_SQLAdditionalRestrictionsHT As IDictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)

#End Region

#Region " Construction "

    ''' <summary>
    ''' m_Application must be assigned first, because the portal, the style font and colours, and
    ''' the toolbar factory are all reached through it. The title, series, legend, axes and filters
    ''' are created last and receive Me, so the brushes, font and toolbar already exist when they
    ''' are built.
    ''' </summary>
    Public Sub New(ByVal Container As ControlContainer)
        MyBase.New(Container)
        m_Application = Me.Application
        m_Portal = m_Application.Portal
        m_Item = Container.BusinessItem

        m_txtTitleBW2Notification = GetCaptionByKey("BW2Notification")
        m_txtTitleBW2StatementError = GetCaptionByKey("BW2StatementError")

        EditItemGUID = "15c16af9-7379-49b8-9103-25f34059ad4a"

        m_Font = New Font(m_Application.CurrentStyle.FontName, 8, FontStyle.Regular)
        m_Fontbrush = New SolidBrush(Color.Black)
        m_Pen = New Pen(Color.Black)
        m_Brush = New SolidBrush(Container.Backcolor)
        m_ErrorBrush = New SolidBrush(m_Application.CurrentStyle.Colors.GetColor("Inlay"))

        m_Background.m_Brush = New SolidBrush(Container.Backcolor)
        m_Background.m_InnerBrush = New SolidBrush(m_Application.CurrentStyle.Colors.GetColor("Inlay"))

        m_ListColorPalette = GetColorPaletteList(True)

        ' The toolbar is created by name through the application's control factory and cast to
        ' ToolBar, so the cast fails if that name yields another type.
        m_TB = CType(m_Application.Controls.CreateInstance("ToolBar", Me), ToolBar)
        m_TB.BorderStyle = ToolBarBorderStyle.Frame

        m_Title = New Title(Me)
        Series = New ChartSeries(Me)
        m_Legend = New ChartLegend(Me)
        m_Axes = New ChartAxes(Me)
        m_DatabaseFilters = New Forms.Filters(Me)
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each later member still be released, and MyBase.OnDispose still
    ''' run, when disposing one member raises an error. Optional members are null-checked before
    ''' disposal.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        On Error Resume Next
        If m_SeriesMenuItem IsNot Nothing Then
            m_SeriesMenuItem.Clear()
            m_SeriesMenuItem = Nothing
        End If
        m_Font.Dispose()
        m_Pen.Dispose()
        m_Fontbrush.Dispose()
        m_Brush.Dispose()
        m_ErrorBrush.Dispose()
        m_Background.m_Brush.Dispose()
        m_Background.m_InnerBrush.Dispose()
        m_Title.Dispose()
        m_Title = Nothing
        m_TB.Dispose()
        m_TB = Nothing
        m_Item = Nothing
        m_Portal = Nothing
        m_Application = Nothing
        m_Axes.Dispose()
        m_Axes = Nothing
        m_Legend.Dispose()
        m_Legend = Nothing
        Series.Dispose()
        Series = Nothing
        If m_Title IsNot Nothing Then
            m_Title.Dispose()
            m_Title = Nothing
        End If
        m_OrganizeWindow = Nothing
        If m_ListColorPalette IsNot Nothing Then
            m_ListColorPalette.Dispose()
            m_ListColorPalette = Nothing
        End If
        If m_ListSeries IsNot Nothing Then
            m_ListSeries.Dispose()
            m_ListSeries = Nothing
        End If
        If m_DatabaseFilters IsNot Nothing Then
            m_DatabaseFilters.Dispose()
            m_DatabaseFilters = Nothing
        End If
        If m_Bitmap IsNot Nothing Then
            m_Bitmap.Dispose()
            m_Bitmap = Nothing
        End If
        MyBase.OnDispose()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Visibility is pushed to the toolbar and the toolbar is reconfigured only when the value
    ''' actually changes. GetYAxisHeight and ResizeToolBar read this value to decide whether the
    ''' toolbar takes space.
    ''' </summary>
    Friend Property ToolbarVisible() As Boolean
        Get
            Return m_TBVisible
        End Get
        Set(ByVal Value As Boolean)
            If m_TBVisible <> Value Then
                m_TBVisible = Value
                m_TB.Visible = m_TBVisible
                ConfigureTB()
            End If
        End Set
    End Property

    Private Property ShowFilters() As Boolean
        Get
            Return m_TBShowFilters
        End Get
        Set(ByVal Value As Boolean)
            If m_TBShowFilters <> Value Then
                m_TBShowFilters = Value
                ConfigureTB()
            End If
        End Set
    End Property

#End Region

#Region " Layout and Drawing "

    ''' <summary>
    ''' The default layout is saved before user settings are loaded, so it captures the state before
    ''' any user changes. The Finally sets the flag even after an exception, which is only traced,
    ''' so the setup is never retried. The data refresh runs on every layout, whether or not setup
    ''' ran.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        If m_IsLayoutSet AndAlso Not m_LayoutInitialised Then
            Try
                If Series.Count > 0 AndAlso m_SelectedSerie Is Nothing Then
                    m_SelectedSerie = Series.Item(0)
                End If
                m_DatabaseFilters.Init()
                SaveDefaultLayout()
                LoadUserSettings()
                ConfigureTB()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            Finally
                m_LayoutInitialised = True
            End Try
        End If
        RefreshDataInner(False)
    End Sub

    ''' <summary>
    ''' Closes any open balloons when focus leaves the chart.
    ''' </summary>
    Protected Overrides Sub OnLeave(ByRef cancel As Boolean)
        HideBalloons(Nothing)
    End Sub

    ''' <summary>
    ''' m_Background's position and size serve as working values: each draw helper overwrites them
    ''' before use. Here they cover the whole control from (0,0).
    ''' </summary>
    Private Sub DrawBackground(ByVal Draw As Forms.Drawing)
        With m_Background
            .m_Pos.X = 0
            .m_Pos.Y = 0
            .m_Size = Size
            Draw.Brush = .m_Brush
            Draw.FillRectangle(.m_Pos, .m_Size)
        End With
    End Sub

    ''' <summary>
    ''' Fills the plot rectangle held in m_DrawArea with the inlay brush, then draws an edge around
    ''' it.
    ''' </summary>
    Private Sub DrawInnerBackground(ByVal Draw As Forms.Drawing)
        With m_Background
            .m_Pos = m_DrawArea.m_Pos
            .m_Size = m_DrawArea.m_Size
            Draw.Brush = .m_InnerBrush
            Draw.FillRectangle(.m_Pos, .m_Size)
            Draw.DrawEdge(.m_Pos, .m_Size, True, 1)
        End With
    End Sub

    ''' <summary>
    ''' Draws two nested edges with opposite flags. The inner one is inset one pixel on every side,
    ''' so a 300x200 control gets an outer edge of 300x200 at (0,0) and an inner edge of 298x198 at
    ''' (1,1).
    ''' </summary>
    Private Sub DrawEdge(ByVal Draw As Forms.Drawing)
        With m_Background
            .m_Pos.X = 0
            .m_Pos.Y = 0
            .m_Size = Size
            Draw.DrawEdge(.m_Pos, .m_Size, True, 1)
            Draw.DrawEdge(New Point(.m_Pos.X + 1, .m_Pos.Y + 1), New Size(.m_Size.Width - 2, .m_Size.Height - 2), False, 1)
        End With
    End Sub

    ''' <summary>
    ''' An empty caption draws nothing. Otherwise the caption is drawn at the title's stored
    ''' position in the title's own font.
    ''' </summary>
    Private Sub DrawTitle(ByVal Draw As Forms.Drawing)
        If m_Title.Caption <> "" Then
            Draw.Font = m_Title.Font
            Draw.DrawString(m_Title.m_Pos.X, m_Title.m_Pos.Y, m_Title.Caption)
        End If
    End Sub

    ''' <summary>
    ''' Gridlines are drawn before the series in OnRefresh, so series paint over them.
    ''' </summary>
    Private Sub DrawAxisGridlines(ByVal Draw As Forms.Drawing)
        If m_Axes.m_ToDraw Then
            m_Axes.m_X.DrawGridlines(Draw)
            m_Axes.m_Y.DrawGridlines(Draw)
        End If
    End Sub

    Private Sub DrawAxis(ByVal Draw As Forms.Drawing)
        If m_Axes.m_ToDraw Then
            Draw.Font = m_Font
            Draw.FontBrush = m_Fontbrush
            Draw.Pen = m_Pen
            m_Axes.m_X.Draw(Draw)
            m_Axes.m_Y.Draw(Draw)
        End If
    End Sub

    ''' <summary>
    ''' Each serie is clipped to the plot rectangle so its renderer cannot paint outside it. The
    ''' clip is reset and the region disposed on every pass, even for series that are not available.
    ''' </summary>
    Private Sub DrawSeries(ByVal Draw As Forms.Drawing)
        For i As Integer = 0 To Series.Count - 1
            Dim clipRegion As New Region(New Rectangle(m_DrawArea.m_Pos, m_DrawArea.m_Size))
            Draw.SetClip(clipRegion)
            Dim serie As ChartSeries.Serie = Series.Item(i)
            Dim renderer As ChartRenderer = serie.RenderHint.Renderer
            If IsAvailable(serie) Then
                ' When axes are drawn, the renderer's positive and negative Y sum arrays are
                ' reallocated with one slot per X entry for each serie, so values left by the
                ' previous serie are dropped. For example, 5 X entries give slots 0 to 4.
                If m_Axes.m_ToDraw Then
                    Dim axisCount As Integer = m_Axes.m_X.Count
                    renderer.m_SumPosYValue = New Decimal(axisCount - 1) {}
                    renderer.m_SumNegYValue = New Decimal(axisCount - 1) {}
                End If
                Draw.Font = m_Font
                Draw.FontBrush = m_Fontbrush
                ' For donuts the renderer is called once per X node with no data row and that
                ' node's index. Each node gets a RegionInfo with one slot per data row for
                ' regions, values and row names.
                If renderer.m_Type = ChartRenderer.Type.Donut Then
                    Dim xCount As Integer = serie.m_X.Count
                    Dim rowMax As Integer = serie.m_Datarows.Count() - 1
                    serie.m_XRegions = New RegionInfo(xCount - 1) {}
                    For j As Integer = 0 To xCount - 1
                        Dim node As Nodes.Node = serie.m_X(j)
                        With serie.m_XRegions(j)
                            .m_XName = node.Caption
                            .m_DataMultipleRegions = New Region(rowMax) {}
                            .m_Values = New String(rowMax) {}
                            .m_DataRowNames = New String(rowMax) {}
                        End With
                        renderer.Draw(Draw, serie, Nothing, j)
                    Next
                Else
                    ' For all other renderers, each data row gets region, path, value and X-name
                    ' arrays sized to its value count before the renderer is called with that row
                    ' and index -1.
                    For k As Integer = 0 To serie.m_Datarows.Count() - 1
                        Dim row As ChartSeries.Serie.DataRows.DataRow = serie.m_Datarows(k)
                        Dim valueMax As Integer = row.Count() - 1
                        With row.m_Region
                            .m_DataMultipleRegions = New Region(valueMax) {}
                            .m_DataMultiplePath = New System.Drawing.Drawing2D.GraphicsPath(valueMax) {}
                            .m_Values = New String(valueMax) {}
                            .m_XNames = New String(valueMax) {}
                            ' Rows are named by their legend caption only when the serie has a
                            ' legend; otherwise the name is empty.
                            If serie.HasLegend Then
                                .m_DatarowName = row.m_LegendCaption
                            Else
                                .m_DatarowName = ""
                            End If
                        End With
                        renderer.Draw(Draw, serie, row, -1)
                        ' A pie renders only the first data row and then leaves the loop.
                        If serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.Pie Then
                            Exit For
                        End If
                    Next
                End If
            End If
            Draw.ResetClip()
            clipRegion.Dispose()
        Next
    End Sub

    Private Sub DrawLegend(ByVal Draw As Forms.Drawing)
        If m_Legend.Visible Then
            Draw.Pen = m_Pen
            Draw.Font = m_Font
            Draw.FontBrush = m_Fontbrush
            Draw.Brush = m_Background.m_Brush
            m_Legend.Refresh(Draw)
        End If
    End Sub

    ''' <summary>
    ''' An empty chart, or one flagged by m_ChartException, gets only background and edge. Otherwise
    ''' the layer order matters: axes are drawn after series and legend so their lines and labels
    ''' stay on top, and the edge comes last. The bitmap is taken after all painting.
    ''' </summary>
    Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)
        Draw.Font = m_Font
        Draw.FontBrush = m_Fontbrush
        Draw.Pen = m_Pen
        Draw.Brush = m_Brush
        If IsEmpty() OrElse m_ChartException Then
            Draw.GetGraphics().ResetClip()
            Draw.Brush = m_Background.m_Brush
            Draw.DrawRectangle(Position.X, Position.Y, Size.Width, Size.Height)
            Draw.FillRectangle(Position, Size)
            DrawBackground(Draw)
            DrawEdge(Draw)
        Else
            DrawBackground(Draw)
            DrawInnerBackground(Draw)
            DrawTitle(Draw)
            DrawAxisGridlines(Draw)
            DrawSeries(Draw)
            DrawLegend(Draw)
            DrawAxis(Draw)
            DrawEdge(Draw)
        End If
        m_Bitmap = Draw.GetBitmap()
    End Sub

    Public Overrides Function GetPreferredSize() As Size
        Return New Size(300, 200)
    End Function

    ''' <summary>
    ''' The Y axis takes its step size plus its widest entry when visible, and 0 otherwise.
    ''' </summary>
    Private Function GetYAxisWidth() As Integer
        Dim width As Integer = 0
        If m_Axes.m_Y.m_Visible Then
            width = m_Axes.m_Y.StepSize + m_Axes.m_Y.MaxEntryWidth
        End If
        Return width
    End Function

    ''' <summary>
    ''' The Y axis height is what remains of the control height after the upper and lower borders,
    ''' the X axis height, the title plus its border, the toolbar and, when there is a Y caption,
    ''' one font height plus 10. For example, a height of 200 with an X height of 40 and nothing
    ''' else shown gives 200 - 10 - 40 - 10 = 140.
    ''' </summary>
    Private Function GetYAxisHeight(ByVal XHeight As Integer) As Integer
        Dim height As Integer = CInt(m_Font.Height / 2)
        height = Size.Height - m_UpperBorder - XHeight - m_LowerBorder
        If m_Title.m_Size.Height > 0 Then
            height = height - (m_Title.m_Size.Height + m_TitleBorder)
        End If
        If ToolbarVisible Then
            height = height - m_TB.Size.Height
        End If
        If m_Axes.m_Y.Caption <> "" Then
            height = height - (m_Font.Height + 10)
        End If
        Return height
    End Function

    ''' <summary>
    ''' The X axis starts at the left border, shifted right by the Y axis width when that axis is
    ''' visible: 10 + 40 = 50.
    ''' </summary>
    Private Function GetXAxisPosX() As Integer
        Dim posX As Integer = m_LeftBorder
        If m_Axes.m_Y.m_Visible Then
            posX = posX + m_Axes.m_Y.Size.Width
        End If
        Return posX
    End Function

    ''' <summary>
    ''' Width starts as the control width minus the side borders, the legend plus its border, and
    ''' the Y axis. For example, 300 - 20 - (60 + 10) - 40 = 170. Height starts at half a font
    ''' height. The function also moves m_Axes.m_X.Pos.X to the right when labels need more room on
    ''' the left.
    ''' </summary>
    Private Function GetXAxisSize(ByVal LegendWidth As Integer) As Size
        Dim g As Graphics = Nothing
        Dim width As Integer = Size.Width - m_LeftBorder - m_RightBorder
        Dim height As Integer = CInt(m_Font.Height / 2)
        If m_Legend.Visible Then
            width = width - (LegendWidth + m_LegendBorder)
        End If
        If m_Axes.m_Y.m_Visible Then
            width = width - m_Axes.m_Y.Size.Width
        End If
        If m_Axes.m_X.m_Visible Then
            If m_Axes.m_X.m_Nodes.MaxLevel > 1 Then
                ' Width of one X step, e.g. 170 / 5 = 34. Levels are processed from deepest to 1,
                ' and each adds its step size plus the height its label layout needs.
                Dim stepWidth As Integer = CInt(width / m_Axes.m_X.Steps)
                Dim format As New StringFormat(StringFormatFlags.FitBlackBox)
                For level As Integer = m_Axes.m_X.m_Nodes.MaxLevel To 1 Step -1
                    height = height + m_Axes.m_X.StepSize
                    Dim indices As Integer() = m_Axes.m_X.m_Nodes.GetIndices(level)
                    Dim maxTextWidth As Integer = m_Axes.m_X.MaxTextWidth(level)
                    Dim twoLines As Boolean = False
                    Dim vertical As Boolean = False
                    Try
                        g = Container.CreateGraphics()
                        For m As Integer = 0 To indices.GetUpperBound(0)
                            Dim index As Integer = indices(m)
                            Dim nodeCount As Integer = m_Axes.m_X.m_Nodes.DataNodesCount(index)
                            ' A node spans as many steps as the data nodes below it, so a label
                            ' covering 3 nodes at 34 px has 102 px available.
                            Dim available As Integer = stepWidth * nodeCount
                            Dim lines As Integer = 0
                            Dim text As String = m_Axes.m_X.m_Nodes.Item(index).m_FormattedValue.Trim()
                            If text <> "" Then
                                ' Dividing by 2 twice gives a quarter of the measured width. An 80
                                ' px label gives 20, so the label is measured in a box 102 - 20 =
                                ' 82 px wide (at least 1), and the line count comes back in lines.
                                Dim halfWidth As Integer = CInt(CInt(g.MeasureString(text, m_Font).Width) / 2 / 2)
                                g.MeasureString(text, m_Font, New SizeF(Math.Max(available - halfWidth, 1), height + maxTextWidth), format, 0, lines)
                            End If
                            ' The layout changes only when the level's widest text exceeds the
                            ' available span. Levels 1 and 2 whose label fits in two lines,
                            ' including empty text where lines stays 0, switch to two lines. Any
                            ' other case goes vertical and stops scanning the level, because
                            ' vertical needs the most height.
                            If maxTextWidth > available Then
                                If level <= 2 AndAlso lines <= 2 Then
                                    twoLines = True
                                Else
                                    vertical = True
                                    Exit For
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ' A measuring error clears twoLines. A vertical decision made before the
                        ' error is kept.
                        twoLines = False
                    Finally
                        If g IsNot Nothing Then
                            g.Dispose()
                            g = Nothing
                        End If
                    End Try
                    ' A vertical level adds its widest text width as height, two lines add two
                    ' font heights, and horizontal adds one. The same choice is recorded on the
                    ' axis through SetMaxInfo for that level.
                    If vertical Then
                        height = height + maxTextWidth
                    ElseIf twoLines Then
                        height = height + 2 * m_Font.Height
                    Else
                        height = height + m_Font.Height
                    End If
                    If vertical Then
                        m_Axes.m_X.SetMaxInfo(level, ChartAxes.Axis.X.LevelDrawingDirection.Vertical)
                    ElseIf twoLines Then
                        m_Axes.m_X.SetMaxInfo(level, ChartAxes.Axis.X.LevelDrawingDirection.TwoLines)
                    Else
                        m_Axes.m_X.SetMaxInfo(level, ChartAxes.Axis.X.LevelDrawingDirection.Horizontal)
                    End If
                Next
                format.Dispose()
            Else
                ' A single-level axis measures the first label so it can keep it from crossing the
                ' left border.
                Dim firstWidth As Integer = 0
                Dim maxTextWidth As Integer
                If m_Axes.m_X.Count > 0 Then
                    Dim firstNode As Nodes.Node = m_Axes.m_X(0)
                    firstWidth = GetStringWidth(firstNode.m_FormattedValue, m_Font)
                End If
                maxTextWidth = m_Axes.m_X.MaxTextWidth(1)
                ' When the widest label exceeds one step, labels are slanted at π/4, where sine
                ' and cosine are both about 0.707. With a widest label of 100, a font height of 13
                ' and a step size of 5, the height is CInt(5 + 70.7 + 9) = 85.
                If maxTextWidth > CInt(width / m_Axes.m_X.Steps) Then
                    Dim angle As Double = 0.7853981633974483
                    Dim fontOffset As Integer = CInt(Math.Sin(angle) * m_Font.Height)
                    height = CInt(m_Axes.m_X.StepSize + Math.Sin(angle) * maxTextWidth + fontOffset)
                    ' A slanted first label extends left of its tick by cos times its width. The
                    ' axis start is pushed right to at least left border + that offset - half a
                    ' step, half a step is clamped at 0, and the width shrinks by the same shift.
                    Dim firstOffset As Integer = CInt(Math.Cos(angle) * firstWidth)
                    Dim halfStep As Integer = CInt(CInt(Decimal.Floor(m_Axes.m_X.Size.Width / m_Axes.m_X.Steps)) / 2)
                    If halfStep < 0 Then
                        halfStep = 0
                    End If
                    Dim minPosX As Integer = m_LeftBorder + firstOffset - halfStep
                    If m_Axes.m_X.Pos.X < minPosX Then
                        width = width - (minPosX - m_Axes.m_X.Pos.X)
                        m_Axes.m_X.Pos.X = minPosX
                    End If
                Else
                    ' Labels that fit need one row. Outside bar style the first label is centred
                    ' on the first point, so half of it must lie right of the left border. For
                    ' example, with a 30 px label the left limit is 15 + 10 = 25. An axis at X 50
                    ' already clears that and only loses 15 px of width. An axis left of 25 is
                    ' moved to 25, and its width loses 15 plus the shift.
                    height = m_Axes.m_X.StepSize + m_Font.Height
                    If Not m_Axes.m_IsBarStyle Then
                        Dim halfFirst As Integer = CInt(firstWidth / 2)
                        Dim leftPos As Integer = halfFirst + m_LeftBorder
                        If m_Axes.m_X.Pos.X < leftPos Then
                            width = width - (halfFirst + (leftPos - m_Axes.m_X.Pos.X))
                            m_Axes.m_X.Pos.X = leftPos
                        Else
                            width = width - halfFirst
                        End If
                    End If
                End If
            End If
        End If
        Return New Size(width, height)
    End Function

    ''' <summary>
    ''' A visible toolbar is pinned at the top-left and stretched to the given width with a fixed
    ''' height of 30. A hidden toolbar is left as it is.
    ''' </summary>
    Private Sub ResizeToolBar(ByRef Position As Point, ByRef Size As Size)
        If ToolbarVisible Then
            m_TB.Position = New Point(0, 0)
            m_TB.Size = New Size(Size.Width, 30)
            m_TB.Refresh()
        End If
    End Sub

#End Region

End Class

End Namespace
