' Displays one or more data series as a chart inside a host container, with its own toolbar,
' filter bar, legend and axes, or with its buttons placed into a host toolbar. A layout pass runs
' in a fixed order: user settings, series data (LoadSeriesData), CheckData to set the draw flags,
' LoadAxesData, toolbar setup, and then InitLayout followed by CreateSerieNodes once
' m_InitingLayout is cleared. Menu clicks, date scrolling, filter changes and data refreshes
' repeat the later part of that chain. The draw flags, the selected series and the time-scale date
' and type are shared state read by layout, painting, tooltips, clicks and export. The host is
' asked for queries and filter details through control events, each paint keeps a bitmap of the
' main area for copying, and the series data can be exported to an Excel workbook.
Imports System.Text
Imports System.Drawing
Imports System.Reflection
Imports System.Collections.Generic
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Public Class ChartControl
    Inherits Forms.Control
    Implements IFilterable

#Region "Class private members"

#Region "UI"

    ''' <summary>
    ''' Filter bar shown below the main toolbar; its SelectedFilterChanged event rebuilds
    ''' m_FilterSQL and reloads the chart.
    ''' </summary>
    Private WithEvents m_FilterTB As FilterToolbar
    ''' <summary>
    ''' SQL filter text handed to the host in the RefreshingData and OnRefreshingLegendData events;
    ''' it is empty whenever no filter is selected.
    ''' </summary>
    Private m_FilterSQL As String = ""
    ''' <summary>
    ''' The control's own toolbar, used when the chart is not integrated; OnLayout releases its
    ''' IgnoreRefresh once setup is finished.
    ''' </summary>
    Private WithEvents m_TB As ToolBar

    ''' <summary>
    ''' Right-click popup menu; AddPopup_ShowTB recreates it, with a Copy entry, each time the
    ''' toolbar is rebuilt.
    ''' </summary>
    Private WithEvents m_MnuPopup As Tools.MenuItem
    Private WithEvents m_ItmCopy As Tools.MenuItem

    ''' <summary>
    ''' Drop-down list of series names; it is built only when there are at least two series, and its
    ''' item keys carry the series name after "Serie_".
    ''' </summary>
    Private WithEvents m_MnuSeries As Tools.MenuItem
    ''' <summary>
    ''' Palette list whose item keys are the integer values of ChartRender.Colors.Type; its
    ''' SelectionChange event changes the selected series' palette.
    ''' </summary>
    Private WithEvents m_MnuColors As Tools.ListItems
    ''' <summary>
    ''' Toolbar cell that receives every item the chart adds. It stays 0 for the own toolbar, is set
    ''' by AddToToolbar when the chart is integrated, and is the cell OnDispose clears.
    ''' </summary>
    Private m_CellIndex As Integer = 0

    ' toolbar for integrate in the module's toolbar
    Private WithEvents m_TB_Integrated As ToolBar
#End Region

#Region "Translations"
    ''' <summary>
    ''' Source of trace logging, and handed to the translated-column calls in AddTranslatedField.
    ''' </summary>
    Private WithEvents m_Portal As Portal
    Private m_txtTitleBW2Notification As String = ""
    Private m_txtTitleBW2StatementError As String = ""
#End Region

#Region "Chart data"
    ''' <summary>
    ''' Index of the selected series in m_Series, or -1 when none is selected. SetSelectedSerieIndex
    ''' sets it at layout time and OnMouseDown updates it on left clicks.
    ''' </summary>
    Private m_SerieSelectedIndex As Integer
    ''' <summary>
    ''' Snapshot of the main area taken at the end of every DrawLayout. Copy2Clipboard and
    ''' GetChartAsBitmap return it, so it stays Nothing until the first paint.
    ''' </summary>
    Private m_Bitmap As Bitmap

    ' 3 Areas
    Public m_MainArea As DrawContainer
    ''' <summary>
    ''' m_MainArea is the space below the toolbars, m_LegendArea a column at its right edge and
    ''' m_ChartArea the plot rectangle. All three are DrawContainer structures that InitLayout
    ''' recomputes on every resize or move.
    ''' </summary>
    Private m_ChartArea As DrawContainer
    Private m_LegendArea As DrawContainer

    ' Chart Datas
    Private m_Axes As ChartAxes
    ''' <summary>
    ''' The series collection, and the renderer that measures text and draws axes, series and legend
    ''' from it.
    ''' </summary>
    Private m_Series As ChartSeries
    Private m_Render As ChartRender
    ''' <summary>
    ''' Chart type chosen by GetPriorityRender. It decides whether X and Y axes are built at all
    ''' (not for Pie), and it gives line and area series their half-node offset over bars.
    ''' </summary>
    Private m_PriorityRender As ChartRender.ChartType
    ' Customers Property
    Private m_IsTimeScale As Boolean = False
    ''' <summary>
    ''' Reference date of the time scale; the scroll buttons and the date picker move it, and it
    ''' starts at today.
    ''' </summary>
    Private m_TimeScale_Date As DateTime = Today
    ''' <summary>
    ''' Granularity of the time scale; the TimeScale setter resets it to Normal when the time scale
    ''' is switched off.
    ''' </summary>
    Private m_TimeScale_Type As ChartAxes.AxisXType = ChartAxes.AxisXType.Normal

    ' Configure Option
    Private WithEvents m_Item As BusinessObjects.BusinessItem
    ''' <summary>
    ''' Colours for the chart background and the chart area, taken from the skin in the constructor.
    ''' </summary>
    Private m_ChartStyle As Skin.ChartStyle
    Private m_XAxisGrid As Boolean = True
    Private m_YAxisGrid As Boolean = True
    ''' <summary>
    ''' m_DrawAxes and m_DrawSerie stay False until CheckData finds a series that has rows;
    ''' LoadAxesData may switch m_DrawAxes off again when an axis has no nodes.
    ''' </summary>
    Private m_DrawAxes As Boolean
    Private m_DrawSerie As Boolean
    ''' <summary>
    ''' Toggled by the Legend button and saved in user settings; CheckData forces it to False when
    ''' there are no series at all.
    ''' </summary>
    Private m_DrawLegend As Boolean = True
    Private m_DrawToolbar As Boolean = True
    Private m_IsValidX As Boolean = True
    Private m_IsValidY As Boolean = True

    ''' <summary>
    ''' m_SelectingSerie and m_InitingMenuColor are raised while code changes the palette list, so
    ''' that the SelectionChange handler does not take that change as a user choice.
    ''' </summary>
    Private m_SelectingSerie As Boolean = False
    Private m_InitingMenuColor As Boolean = False

    ''' <summary>
    ''' True from the constructor until the first OnLayout completes. While it is set, OnResize,
    ''' OnMove, OnRefresh and RefreshChartData do nothing.
    ''' </summary>
    Private m_InitingLayout As Boolean
    Private m_Font As Font
    ''' <summary>
    ''' Set by SetMultiAxis when any series has more than one category column. In Overlayed mode it
    ''' turns a Line priority into Bar, and it switches the Excel export to one row per category.
    ''' </summary>
    Private m_IsMultiXAxis As Boolean = False
    ''' <summary>
    ''' True when at least one series has rows; drawing, tooltips, double clicks, the toolbar's
    ''' Enabled state and the Excel export all check it.
    ''' </summary>
    Private m_HasData As Boolean
    ''' <summary>
    ''' When True the chart's buttons live in the host toolbar m_TB_Integrated; user settings are
    ''' neither loaded nor saved, and the own toolbar is not refreshed.
    ''' </summary>
    Private m_IsIntegrated As Boolean = False
    ''' <summary>
    ''' Overlayed draws each series with its own type. NextTo and Stacked make LoadSeriesData force
    ''' every series to Bar or StackedBar and make bars share each category slot.
    ''' </summary>
    Private m_IndicatorType As ChartRender.IndicatorType = ChartRender.IndicatorType.Overlayed

    ''' <summary>
    ''' Largest value the Y axis had to cover in the last LoadAxesData; CreateAxesPosition passes it
    ''' to the renderer when it checks for labels near the top.
    ''' </summary>
    Private m_MaxYSerieVal As Double

#End Region

#Region "External Controls"
    ''' <summary>
    ''' Alternative controls keyed by name. When one is selected it covers the main area, the chart
    ''' is not painted and most toolbar items are disabled.
    ''' </summary>
    Private m_ExternalControls As Dictionary(Of String, Forms.Control)
    Private m_ExternalSelectedControl As Forms.Control = Nothing
#End Region

#End Region

#Region "Class Events"

#Region "UI"

    ''' <summary>
    ''' Event argument raised on a double click over a chart node; every property is stored in the
    ''' base argument dictionary under a fixed key.
    ''' </summary>
    Public Class SerieNodeDoubleClick
        Inherits Forms.ControlEventArg

        Public Sub New()
            MyBase.New("SerieNodeDoubleClick")
        End Sub

        ''' <summary>
        ''' Category keys of the clicked X node, filled by InitNodeDblClickEvent with the highest
        ''' level first.
        ''' </summary>
        Public Property CategoryValues() As ArrayList
            Get
                Return DirectCast(Me.Argument("CategoryValues"), ArrayList)
            End Get
            Set(ByVal value As ArrayList)
                Me.Argument("CategoryValues") = value
            End Set
        End Property

        ''' <summary>
        ''' Keys of the legend entry the clicked node belongs to.
        ''' </summary>
        Public Property LegendValues() As ArrayList
            Get
                Return DirectCast(Me.Argument("LegendValues"), ArrayList)
            End Get
            Set(ByVal value As ArrayList)
                Me.Argument("LegendValues") = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return Me.Argument("Value")
            End Get
            Set(ByVal value As Object)
                Me.Argument("Value") = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Event argument raised before a series query runs, and by RaiseFilterData with no series. A
    ''' handler can read Filters and rewrite Serie.SQLSelect before GetTable runs it.
    ''' </summary>
    Public Class RefreshingData
        Inherits Forms.ControlEventArg

        Public Sub New()
            MyBase.New("RefreshingData")
        End Sub

        Public Property Filters() As String
            Get
                Return Me.Argument("Filters")
            End Get
            Set(ByVal value As String)
                Me.Argument("Filters") = value
            End Set
        End Property

        Public Property Serie() As ChartSeries.Serie
            Get
                Return DirectCast(Me.Argument("Serie"), ChartSeries.Serie)
            End Get
            Set(ByVal value As ChartSeries.Serie)
                Me.Argument("Serie") = value
            End Set
        End Property
    End Class
#End Region

#End Region

#Region "Class Implementation"

#Region "Class Init"
    ''' <summary>
    ''' The order of steps matters: the renderer needs the chart style, InitStyle needs the
    ''' renderer, and InitFilter positions the filter bar under m_TB, so InitToolbar must run before
    ''' it.
    ''' </summary>
    Public Sub New(ByVal Container As ControlContainer)
        MyBase.New(Container)

        ' Initializing Datas
        m_ChartStyle = Me.Skin.ControlSkin.GetChartStyle()
        m_Item = Me.Container.BusinessItem
        m_Portal = Me.Application.Portal

        m_txtTitleBW2Notification = GetCaptionByKey("BW2Notification")
        m_txtTitleBW2StatementError = GetCaptionByKey("BW2StatementError")

        ' Creating Chart objects
        m_Axes = New ChartAxes
        m_Series = New ChartSeries
        m_Render = New ChartRender(Me, m_ChartStyle)
        ' The renderer measures text with graphics from the container, so sizes are known before
        ' the first paint.
        m_Render.Graphic = Me.Container.CreateGraphics

        ' Creating Areas
        m_MainArea = Nothing
        m_ChartArea = Nothing
        m_LegendArea = Nothing

        ' Holds off every resize, move and refresh until OnLayout has loaded data, built the
        ' toolbar and cleared the flag.
        m_InitingLayout = True

        ' Init Graphic Style
        InitStyle()

        ' Init Control Items and Filters
        InitToolbar()
        InitFilter()

        ' Fixed identifier handed to the base control's EditItemGUID.
        EditItemGUID = "9e61d255-5ccd-4b5e-88b0-d799cd172c36"
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each later cleanup step still run when an earlier one fails.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        On Error Resume Next
        MyBase.OnDispose()

        m_Item = Nothing
        m_Portal = Nothing

        If Not (m_TB Is Nothing) Then
            m_TB.Dispose()
            m_TB = Nothing
        End If

        ' The integrated toolbar belongs to the host, so only the cell this chart filled is
        ' cleared and the toolbar itself is not disposed.
        If Not (m_TB_Integrated Is Nothing) Then
            m_TB_Integrated.Cell(m_CellIndex).Clear()
        End If

        DisposeExternalControls()
    End Sub

    Private Sub InitToolbar()
        m_TB = DirectCast(Application.Controls.CreateInstance("ToolBar", Me), ToolBar)
        ' Repainting stays suppressed until OnLayout has added the items; InitLayout later
        ' replaces this size with the wrapped height.
        m_TB.IgnoreRefresh = True
        m_TB.BorderStyle = ToolBarBorderStyle.Frame
        m_TB.Size = New Size(Me.Size.Width, Application.CurrentStyle.Metrics.BarHeight)
        m_TB.Visible = m_DrawToolbar
    End Sub

    Private Sub InitFilter()
        m_FilterTB = DirectCast(Application.Controls.CreateInstance("FilterToolbar", Me), FilterToolbar)
        m_FilterTB.BorderStyle = ToolBarBorderStyle.Frame
        ' Placed directly below the main toolbar; the width of 0 is replaced by
        ' ResizeFilterToolbar during layout.
        m_FilterTB.Position = New Point(0, m_TB.Size.Height)
        m_FilterTB.Size = New Size(0, Application.CurrentStyle.Metrics.BarHeight)

        m_FilterTB.Visible = True
    End Sub

#End Region

#Region " Load Chart Data"

    ''' <summary>
    ''' Sets the data and draw flags from the loaded tables. With no series everything is switched
    ''' off. Otherwise the series loop stops at the first series with rows and leaves the flags
    ''' True; if none has rows, the last pass leaves them False.
    ''' </summary>
    Private Sub CheckData()
        If m_Series.Count() = 0 Then
            m_HasData = False
            Me.m_DrawSerie = False
            Me.m_DrawAxes = False
            Me.m_DrawLegend = False
        Else
            If Me.m_DrawLegend Then
                For i As Int32 = 0 To m_Series.Count() - 1
                    If m_Series(i).Legend.Count() > 0 Then
                        Me.m_DrawLegend = True
                        Exit For
                    End If
                Next
            End If

            ' Check Series.
            For i As Int32 = 0 To m_Series.Count() - 1
                ' Example: row counts [0, 5, 0] stop at index 1 with the flags True; [0, 0] end
                ' with the flags False from the second pass.
                If m_Series(i).DataTable.RowCount > 0 Then
                    m_HasData = True
                    Me.m_DrawSerie = True
                    Me.m_DrawAxes = True
                    Exit For
                Else
                    Me.m_DrawSerie = False
                    Me.m_DrawAxes = False
                    m_HasData = False
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each visible series, a query is first offered to the host and then run, and the
    ''' resulting table gets translated columns, data types and legends. A second host event may
    ''' load a legend query whose table feeds the legends only; the chart's own table and SQL are
    ''' put back afterwards.
    ''' </summary>
    Private Sub LoadSeriesData()
        Try
            Dim aSerieList As ArrayList

            ' Configure Check
            If Not CheckConfigure() Then
                m_Portal.Trace.Log("ERROR_CONFIGURE_CHAHRT :    Invalid config", Me)
            Else
                ' Check DataTable 
                If Not CheckValidSQLQuery() Then
                    m_Portal.Trace.Log("ERROR_QUERY_DATA :  SQL Query and Columns configured are valid.", Me)
                Else
                    aSerieList = m_Series.GetVisibleSeries()

                    For Each serieIndex As Integer In aSerieList
                        Dim aSerie As ChartSeries.Serie = m_Series(serieIndex)
                        ' Query is given
                        If Not (aSerie.SQLSelect.Equals("")) Then
                            ' Lets the host add m_FilterSQL to, or otherwise rewrite,
                            ' aSerie.SQLSelect before the query is run below.
                            Dim refreshData As Forms.ControlEventArg = New RefreshingData()
                            DirectCast(refreshData, RefreshingData).Serie = aSerie
                            DirectCast(refreshData, RefreshingData).Filters = m_FilterSQL
                            Me.Container.RaiseControlEvent(Me, refreshData)

                            ' Runs the SQL as it stands after the event, so a change made by the
                            ' handler is what gets queried.
                            aSerie.DataTable = Me.GetTable(aSerie.SQLSelect)
                        End If

                        ' A series without SQL keeps the DataTable its caller assigned; both paths
                        ' meet here.
                        If (aSerie.DataTable.RowCount > 0) Then
                            ' Add translated field
                            AddTranslatedField(aSerie)

                            ' Setting Column type
                            aSerie.SetDataType()

                            ' Init legend config
                            aSerie.InitLegends()
                        Else
                            aSerie.Legend.ClearLegends()
                        End If

                        ' Saved before the legend event, because a handler that sets Handled
                        ' replaces SQLSelect with a legend query whose table must not remain as
                        ' chart data.
                        Dim SaveTable As Tools.Table = aSerie.DataTable
                        Dim SaveSQL As String = aSerie.SQLSelect

                        ' Load Legend Data.
                        Try
                            Dim e As Forms.ControlEventArg = New Forms.ControlEventArg("OnRefreshingLegendData")
                            e("Serie") = aSerie
                            e("Filters") = m_FilterSQL
                            Me.Container.RaiseControlEvent(Me, e)

                            ' Handled tells that the host supplied a legend query; its table is
                            ' loaded only to rebuild the legends.
                            If (e.Handled) Then
                                aSerie.DataTable = Me.GetTable(aSerie.SQLSelect)

                                If (aSerie.DataTable.RowCount > 0) Then
                                    ' Add translated field
                                    AddTranslatedField(aSerie)

                                    ' Setting Column type
                                    aSerie.SetDataType()

                                    ' Init legend config
                                    aSerie.InitLegends()
                                Else
                                    aSerie.Legend.ClearLegends()
                                End If
                            End If
                        Finally
                            ' Runs in Finally so the chart's query and table are back in place
                            ' even when the legend load throws; the exception then reaches the
                            ' outer Catch.
                            aSerie.SQLSelect = SaveSQL
                            aSerie.DataTable = SaveTable
                        End Try

                        ' In NextTo and Stacked mode the type of every series is overwritten on
                        ' each load, which is why ConfigToolbar offers the chart-type menu only in
                        ' Overlayed mode.
                        If (m_IndicatorType = ChartRender.IndicatorType.NextTo) Then
                            aSerie.Type = ChartRender.ChartType.Bar
                        ElseIf (m_IndicatorType = ChartRender.IndicatorType.Stacked) Then
                            aSerie.Type = ChartRender.ChartType.StackedBar
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any failure is logged and shown to the user in a balloon.
            m_Portal.Trace.Log(ex, Me)
            BalloonBox(ex.Message, "ERROR_LOAD_SERIE_DATA")
        End Try
    End Sub

    ''' <summary>
    ''' For a series without SQL the existing table must have columns, including every category,
    ''' value and data column. For a series with SQL each column's InternalName must occur in the
    ''' query text; InStr with CompareMethod.Text ignores case and returns 0 only when the text is
    ''' absent.
    ''' </summary>
    Private Function CheckValidSQLQuery() As Boolean
        Dim SerieList As ArrayList = m_Series.GetVisibleSeries()

        ' Verify that the datatable of each serie contains the required columns
        For Each i As Int32 In SerieList

            Dim aSerie As ChartSeries.Serie = Me.m_Series(i)

            ' The first failing series ends the whole check with False, and then no series is
            ' loaded.
            If aSerie.SQLSelect.Length = 0 Then
                If aSerie.DataTable.Columns.Count = 0 Then
                    Return False
                End If

                ' Analyzing if all required columns are in the datatable
                For Each aColumn As ChartSeries.Column In aSerie.ColumnCategoryAxis
                    If Not aSerie.DataTable.Columns.Exists(aColumn.InternalName) Then Return False
                Next
                For Each aColumn As ChartSeries.Column In aSerie.ColumnValueAxis
                    If Not aSerie.DataTable.Columns.Exists(aColumn.InternalName) Then Return False
                Next
                If Not aSerie.DataTable.Columns.Exists(aSerie.ColumnData.InternalName) Then Return False
            Else
                For Each aColumn As ChartSeries.Column In aSerie.ColumnCategoryAxis
                    If InStr(aSerie.SQLSelect, aColumn.InternalName, CompareMethod.Text) = 0 Then Return False
                Next
                For Each aColumn As ChartSeries.Column In aSerie.ColumnValueAxis
                    If InStr(aSerie.SQLSelect, aColumn.InternalName, CompareMethod.Text) = 0 Then Return False
                Next
                If InStr(aSerie.SQLSelect, aSerie.ColumnData.InternalName, CompareMethod.Text) = 0 Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Every visible series needs a data column and at least one category or value column; an empty
    ''' visible list passes.
    ''' </summary>
    Private Function CheckConfigure() As Boolean
        Dim SerieList As ArrayList = m_Series.GetVisibleSeries()
        For Each i As Int32 In SerieList
            Dim aSerie As ChartSeries.Serie = Me.m_Series(i)
            If aSerie.ColumnData Is Nothing Then
                Return False
            End If

            If aSerie.ColumnCategoryAxis.Count() = 0 AndAlso aSerie.ColumnValueAxis.Count() = 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' For each category or value column with a TranslatedFormat, makes sure a string column named
    ''' TranslatedColumnName is derived from InternalName. It adds the column, attaches an existing
    ''' plain column, or re-translates an existing related column and updates the columns that
    ''' depend on it.
    ''' </summary>
    Private Sub AddTranslatedField(ByVal Serie As ChartSeries.Serie)
        Dim dt As Tools.Table = Serie.DataTable

        ' Add translated category columns if necessary
        For Each IndexedCatColumn As ChartSeries.Column In Serie.ColumnCategoryAxis
            If Not IndexedCatColumn.TranslatedFormat.Equals("") Then
                ' IIf evaluates both branches and returns Object, hence ToString. The related name
                ' falls back to InternalName when no TranslatedName is set.
                Dim RelatedColInternalName As String = IIf(IndexedCatColumn.TranslatedName = "", IndexedCatColumn.InternalName, IndexedCatColumn.TranslatedName).ToString()
                Dim RelatedColFormat As String = IndexedCatColumn.TranslatedFormat
                If dt.Columns.Exists(IndexedCatColumn.TranslatedColumnName) Then
                    If Not dt.Columns.Column(IndexedCatColumn.TranslatedColumnName).IsRelated Then
                        ' A column that exists but is not yet related is attached to its source in
                        ' place, keeping its current index.
                        dt.Columns.RefreshRelated(IndexedCatColumn.TranslatedColumnName, IndexedCatColumn.InternalName, dt.Columns.Column(IndexedCatColumn.TranslatedColumnName).Index, RelatedColFormat, RelatedColInternalName, m_Portal, , BW2Global.DataTypeEnum.tString)
                    Else
                        dt.Columns.Column(IndexedCatColumn.TranslatedColumnName).Translate(RelatedColFormat, RelatedColInternalName)
                        ' A column that is already related is translated with the current format
                        ' and then its dependent columns are refreshed up to the last column.
                        dt.Columns.UpdateChildren(dt.Columns.Column(IndexedCatColumn.TranslatedColumnName).Index, IndexedCatColumn.InternalName, dt.Columns.Count - 1)
                    End If
                Else
                    ' A missing column is added as a new related string column.
                    dt.Columns.AddRelated(IndexedCatColumn.TranslatedColumnName, IndexedCatColumn.InternalName, RelatedColFormat, RelatedColInternalName, m_Portal, , BW2Global.DataTypeEnum.tString)
                End If
            End If
        Next

        ' Add translated value columns if necessary
        For Each IndexedNumColumn As ChartSeries.Column In Serie.ColumnValueAxis
            ' Same three cases as the category loop above, applied to the value columns.
            If Not IndexedNumColumn.TranslatedFormat.Equals("") Then
                Dim RelatedColInternalName As String = IIf(IndexedNumColumn.TranslatedName = "", IndexedNumColumn.InternalName, IndexedNumColumn.TranslatedName).ToString()
                Dim RelatedColFormat As String = IndexedNumColumn.TranslatedFormat
                If dt.Columns.Exists(IndexedNumColumn.TranslatedColumnName) Then
                    If Not dt.Columns.Column(IndexedNumColumn.TranslatedColumnName).IsRelated Then
                        dt.Columns.RefreshRelated(IndexedNumColumn.TranslatedColumnName, IndexedNumColumn.InternalName, dt.Columns.Column(IndexedNumColumn.TranslatedColumnName).Index, RelatedColFormat, RelatedColInternalName, m_Portal, , BW2Global.DataTypeEnum.tString)
                    Else
                        dt.Columns.Column(IndexedNumColumn.TranslatedColumnName).Translate(RelatedColFormat, RelatedColInternalName)
                        dt.Columns.UpdateChildren(dt.Columns.Column(IndexedNumColumn.TranslatedColumnName).Index, IndexedNumColumn.InternalName, dt.Columns.Count - 1)
                    End If
                Else
                    dt.Columns.AddRelated(IndexedNumColumn.TranslatedColumnName, IndexedNumColumn.InternalName, RelatedColFormat, RelatedColInternalName, m_Portal, , BW2Global.DataTypeEnum.tString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds every axis from the loaded tables. Unless the priority is Pie, one shared X axis
    ''' (time scale or categories) and one Y axis are created. Afterwards each visible pie or donut
    ''' series gets its own CircleAxis. LoadSeriesData and CheckData must run first, because
    ''' m_HasData decides whether anything is built.
    ''' </summary>
    Private Sub LoadAxesData()
        Try
            m_Axes.ClearAxis()
            m_PriorityRender = GetPriorityRender()

            ' Leaving here keeps the axes cleared; m_DrawAxes keeps the False that CheckData gave
            ' it when there is no data.
            If Not m_HasData Then Exit Sub

            ' Init X axis if necessary
            If m_PriorityRender <> ChartRender.ChartType.Pie Then
                ' A Pie priority skips both axes, which leaves m_DrawAxes False below.
                Dim aAxis As ChartAxes.Axis
                If m_IsTimeScale Then
                    aAxis = New ChartAxes.Axis(Me.m_TimeScale_Type, m_PriorityRender)
                    ' A time-scale axis always sorts its single level in ascending order.
                    aAxis.SetSortType(0, ChartRender.SortType.Acsending)
                    aAxis.CreateXAxisTimeScale(m_TimeScale_Date)
                Else
                    aAxis = New ChartAxes.Axis(ChartAxes.AxisType.AxisX, m_PriorityRender)
                    Dim serie As ChartSeries.Serie
                    ' Sort types and text formats come from the selected series only, while the
                    ' nodes come from every series.
                    serie = m_Series.GetSelectedSerie()

                    Dim arrayindex As Integer = 0
                    If (serie.ColumnCategoryAxis.Count = 0) Then
                        aAxis.SetSortType(0, ChartRender.SortType.Acsending)
                    Else
                        ' Axis level 0 is the last category column. Example: columns [Year, Month]
                        ' give SetSortType(0, Month) and then SetSortType(1, Year); the text
                        ' formats below follow the same order.
                        For i As Int32 = serie.ColumnCategoryAxis.Count - 1 To 0 Step -1
                            Dim col As ChartSeries.Column = serie.ColumnCategoryAxis.Item(i)
                            aAxis.SetSortType(arrayindex, col.SortType)
                            arrayindex += 1
                        Next
                    End If

                    ' Create X axis node
                    For Each aSerie As ChartSeries.Serie In m_Series.SerieList
                        ' Walks SerieList rather than GetVisibleSeries, so every series adds its
                        ' category values to the shared axis.
                        aAxis.CreateXAxisNodes(aSerie.DataTable, aSerie.ColumnCategoryAxis, aSerie.ColumnData)
                    Next
                End If

                ' Set the Gridlines flag
                aAxis.GridLines = m_XAxisGrid

                ' Store the axis the number of node is upper than 0
                If aAxis.CountNodes > 0 Then
                    ' An X axis without nodes is not stored, so GetXAxis stays Nothing and
                    ' m_DrawAxes becomes False below.
                    Dim serie As ChartSeries.Serie

                    serie = m_Series.GetSelectedSerie()

                    Dim arrayindex As Integer = 0
                    If (serie.ColumnCategoryAxis.Count = 0) Then
                        aAxis.SetTextFormat(0, "")
                    Else
                        For i As Int32 = serie.ColumnCategoryAxis.Count - 1 To 0 Step -1
                            Dim col As ChartSeries.Column = serie.ColumnCategoryAxis.Item(i)
                            aAxis.SetTextFormat(arrayindex, col.ValueFormat)
                            arrayindex += 1
                        Next

                    End If

                    m_Axes.AddAxis(aAxis)
                End If

                ' Init Y axis
                Dim aAxisY As ChartAxes.Axis = New ChartAxes.Axis(ChartAxes.AxisType.AxisY, m_PriorityRender)
                Dim aMaxSerieValue As Double
                aAxisY.GridLines = m_YAxisGrid
                aMaxSerieValue = 0
                ' Stacked charts need room for the sum of all series in a category; the other
                ' modes need only the single largest value. The time-scale variants look only at
                ' the period covered by the X axis.
                If (m_IndicatorType = ChartRender.IndicatorType.Stacked) Then
                    If (m_IsTimeScale) Then
                        aMaxSerieValue = Me.m_Series.GetInternalSumMaxByTime(m_TimeScale_Date, m_TimeScale_Type, aAxis)
                    Else
                        aMaxSerieValue = Me.m_Series.GetInternalSumMaxValue()
                    End If
                Else
                    If (m_IsTimeScale) Then
                        aMaxSerieValue = Me.m_Series.GetInternalMaxByTime(m_TimeScale_Date, m_TimeScale_Type, aAxis)
                    Else
                        aMaxSerieValue = Me.m_Series.GetInternalMaxValue()
                    End If
                End If

                ' Kept for CreateAxesPosition, which passes it on when computing extra Y nodes.
                m_MaxYSerieVal = aMaxSerieValue

                aAxisY.CreateYAxisNodes(aMaxSerieValue)

                ' Store the axis if the number of node is upper than 0
                If aAxisY.CountNodes > 0 Then
                    Dim serie As ChartSeries.Serie

                    serie = m_Series.GetSelectedSerie()

                    ' Y labels use the value format of the selected series' data column.
                    aAxisY.SetTextFormat(0, serie.ColumnData.ValueFormat)
                    m_Axes.AddAxis(aAxisY)
                End If
            End If

            ' Save the axis if the number of node is upper than 0
            If (Not Me.m_Axes.GetXAxis Is Nothing) AndAlso (Not Me.m_Axes.GetYAxis Is Nothing) Then
                ' Axes are drawn only when both axes were stored; otherwise InitLayout gives the
                ' chart area fixed margins.
                Me.m_DrawAxes = True
            Else
                Me.m_DrawAxes = False
            End If

            ' Init axes for circle symbol
            Dim SerieList As ArrayList = m_Series.GetVisibleSeries()
            ' Every visible pie or donut series gets its own category axis, independent of the
            ' shared X axis, for hit tests, tooltips, double clicks and export.
            For Each i As Int32 In SerieList
                Dim aSerie As ChartSeries.Serie = Me.m_Series(i)
                ' Load X axis for circle symbol
                If ((aSerie.Type = ChartRender.ChartType.Pie = False And aSerie.Type = ChartRender.ChartType.Donut = False) Or aSerie.DataTable.RowCount = 0) Then
                    Continue For
                End If

                Dim aAxis As ChartAxes.Axis
                If m_IsTimeScale Then
                    aAxis = New ChartAxes.Axis(Me.m_TimeScale_Type, m_PriorityRender)
                    aAxis.SetSortType(0, ChartRender.SortType.Acsending)
                    aAxis.CreateXAxisTimeScale(m_TimeScale_Date)
                Else
                    aAxis = New ChartAxes.Axis(ChartAxes.AxisType.AxisX, m_PriorityRender)
                    Dim j As Int32 = 0
                    If aSerie.ColumnCategoryAxis.Count() = 0 Then
                        aAxis.SetSortType(0, ChartRender.SortType.Acsending)
                    Else
                        For k As Int32 = aSerie.ColumnCategoryAxis.Count() - 1 To 0 Step -1
                            Dim col As ChartSeries.Column = aSerie.ColumnCategoryAxis(k)
                            aAxis.SetSortType(j, col.SortType)
                            j += 1
                        Next
                    End If

                    aAxis.CreateXAxisNodes(aSerie.DataTable, aSerie.ColumnCategoryAxis, aSerie.ColumnData)
                End If

                Dim order As Int32 = 0

                If aSerie.ColumnCategoryAxis.Count() = 0 Then
                    aAxis.SetTextFormat(0, "")
                Else
                    For k As Int32 = aSerie.ColumnCategoryAxis.Count() - 1 To 0 Step -1
                        Dim col As ChartSeries.Column = aSerie.ColumnCategoryAxis(k)
                        aAxis.SetTextFormat(order, col.ValueFormat)
                        order += 1
                    Next
                End If

                ' Read by GetSerieNodeByPosition, GetToolTipText, InitNodeDblClickEvent and the
                ' Excel export.
                aSerie.CircleAxis = aAxis
            Next

        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub
#End Region

#Region "Init Defaults"

    ''' <summary>
    ''' Picks the type that governs axis construction. In Overlayed mode, series with rows are
    ''' scanned in order: StackedBar wins at once, Bar outranks Line and Area, which outrank Pie and
    ''' Donut. Example: [Pie, Line, Bar] gives Pie, then Line, then Bar.
    ''' </summary>
    Private Function GetPriorityRender() As ChartRender.ChartType
        Try
            Dim secondaryRender As ChartRender.ChartType

            Select Case m_IndicatorType
                ' When no series has rows, secondaryRender keeps the enum's zero value.
                Case ChartRender.IndicatorType.Overlayed
                    For i As Int32 = 0 To m_Series.Count() - 1
                        Dim aSerie As ChartSeries.Serie = m_Series(i)
                        If aSerie.DataTable.RowCount = 0 Then
                            Continue For
                        End If
                        Select Case aSerie.Type
                            Case ChartRender.ChartType.Area, ChartRender.ChartType.Line
                                If secondaryRender = ChartRender.ChartType.Bar Then
                                    Continue For
                                Else
                                    secondaryRender = ChartRender.ChartType.Line
                                End If
                            Case ChartRender.ChartType.Bar
                                secondaryRender = ChartRender.ChartType.Bar
                            Case ChartRender.ChartType.StackedBar
                                Return aSerie.Type
                            Case ChartRender.ChartType.Pie, ChartRender.ChartType.Donut
                                If secondaryRender = ChartRender.ChartType.Bar Then
                                    Continue For
                                ElseIf secondaryRender = ChartRender.ChartType.Line Then
                                    Continue For
                                Else
                                    secondaryRender = ChartRender.ChartType.Pie
                                End If
                        End Select
                    Next


                    ' Using separate category axes, with line is not possible
                    If m_IsMultiXAxis = True Then
                        ' Category axes with several levels cannot be drawn as lines, so a Line
                        ' priority becomes Bar.
                        If (secondaryRender = ChartRender.ChartType.Line) Then
                            secondaryRender = ChartRender.ChartType.Bar
                        End If
                    End If

                Case ChartRender.IndicatorType.NextTo
                    ' NextTo and Stacked ignore series types; LoadSeriesData has already set every
                    ' series to the matching type.
                    secondaryRender = ChartRender.ChartType.Bar
                Case ChartRender.IndicatorType.Stacked
                    secondaryRender = ChartRender.ChartType.StackedBar
            End Select
            Return secondaryRender
        Catch ex As Exception
            ' After an exception is logged, the function falls through and returns the enum's zero
            ' value.
            m_Portal.Trace.Log(ex, Me)
        End Try


    End Function


    ''' <summary>
    ''' The renderer must share the control's font so that the text it measures matches what is
    ''' drawn.
    ''' </summary>
    Private Sub InitStyle()
        m_Font = Skin.ControlSkin.Font
        Me.BackColor = Container.Backcolor
        m_Render.Font = m_Font
    End Sub

#End Region

#Region "Init Layout-View (Chart - Serie - Legend)"
    ''' <summary>
    ''' Runs the whole load once: settings, selection, data, flags, axes, toolbar; only then is
    ''' m_InitingLayout cleared and OnResize lays out areas and nodes. Each step reads what the
    ''' previous one set, so the order cannot change.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Try
            ' Integrated charts keep no user settings, so the defaults and the host's property
            ' values stay.
            If Not m_IsIntegrated Then
                LoadUserSettings_Toolbar()
                LoadUserSetting_Series()
            End If


            ' Must precede the toolbar steps, which select the series and palette shown.
            SetSelectedSerieIndex()

            LoadSeriesData()

            CheckData()

            LoadAxesData()

            If Not m_IsIntegrated Then
                ConfigToolbar()

                UpdateToolbar()

                UpdateTimeScaleToolbar()

                LoadUserSetting_SelectSerie()
            End If

            ' Must be cleared before OnResize, which otherwise skips the layout.
            m_InitingLayout = False

            OnResize(Me.Position, Me.Size)
            ' The toolbars were kept from repainting while items were added; they are released and
            ' repainted once now.
            m_TB.IgnoreRefresh = False
            m_TB.InvalidateDisplay()

            m_FilterTB.IgnoreRefresh = False
            m_FilterTB.InvalidateDisplay()
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds areas and then node positions; the node positions depend on the axis lengths
    ''' InitLayout sets, so CreateSerieNodes must come second.
    ''' </summary>
    Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
        Try
            If Not m_InitingLayout Then
                InitLayout()

                CreateSerieNodes()
            End If

        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Moving changes the area positions that axes and nodes are derived from, so the same two
    ''' steps run as on resize.
    ''' </summary>
    Protected Overrides Sub OnMove(ByRef rPosition As System.Drawing.Point, ByRef rSize As System.Drawing.Size)
        MyBase.OnMove(rPosition, rSize)

        If Not m_InitingLayout Then
            InitLayout()

            CreateSerieNodes()
        End If
    End Sub

#Region "Filter"

    ''' <summary>
    ''' The filter bar's height changes as filters wrap, so the areas below it must be laid out
    ''' again.
    ''' </summary>
    Private Sub m_FilterTB_Resize(ByVal sender As Forms.Control, ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size) Handles m_FilterTB.Resize
        If m_FilterTB.Visible Then

            OnResize(Me.Position, Me.Size)
            Me.InvalidateDisplay()

        End If
    End Sub

#End Region

#End Region

#Region "Draw Layout-View"

    ''' <summary>
    ''' Repeats the layout only when the toolbar's new size differs from its current rectangle,
    ''' which avoids layout for events that change nothing.
    ''' </summary>
    Private Sub m_TB_Resize(ByVal sender As Forms.Control, ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size) Handles m_TB.Resize
        If m_TB.Visible Then
            If Not (m_TB.Rect.Size.Equals(Size)) Then
                OnResize(Me.Position, Me.Size)
                Me.InvalidateDisplay()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Default size of 300 by 200 requested from the container.
    ''' </summary>
    Public Overrides Function GetPreferredSize() As Size
        Return New Size(300, 200)
    End Function

    ''' <summary>
    ''' Paints only after the first layout. While an external control is shown the chart is not
    ''' drawn, since that control covers the main area.
    ''' </summary>
    Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)
        MyBase.OnRefresh(Draw)

        If Not m_InitingLayout Then

            If Not m_IsIntegrated Then
                m_TB.Refresh()
            End If

            If IsExternalControlVisible() Then
                Return
            End If

            ' The renderer draws into the Drawing of this paint, so it is set before each
            ' DrawLayout.
            m_Render.Draw = Draw
            DrawLayout(Draw)
        End If
    End Sub

#Region "Init Layout"

    ''' <summary>
    ''' Recomputes the three areas. The main area sits below the shown toolbars, or fills the
    ''' control minus 5 pixels. The legend is a right-hand column at most one fifth of the main
    ''' width, and the chart area follows the axes or fixed 10-pixel margins.
    ''' </summary>
    Private Sub InitLayout()
        Dim legendAreaHeight As Single
        Dim legendAreaWidth As Single
        Dim chartAreaWidth As Single
        Dim legendIsVisible As Boolean
        Dim legendWidth As Single

        ' Set Main Area
        If m_DrawToolbar AndAlso Not m_IsIntegrated Then
            ' CalculateHeight lets the toolbar wrap to several rows when the control is narrow.
            If m_TB.Visible Then
                m_TB.Rect = New Rectangle(0, 0, Me.Size.Width, m_TB.CalculateHeight(Me.Size.Width))
            End If
            ResizeFilterToolbar()

            ' The main area starts below the main toolbar plus the filter bar when that bar is
            ' shown.
            Dim tbHeight As Double = m_TB.Size.Height

            If m_FilterTB.visible Then tbHeight = tbHeight + m_FilterTB.Size.Height
            With m_MainArea
                .Position = New PointF(m_TB.Position.X, m_TB.Position.Y + tbHeight)
                .BorderStyle = Skinning.BorderStyle.None
                .Size = New SizeF(Me.Size.Width, Me.Size.Height - tbHeight)
            End With
        Else

            ' Integrated or hidden toolbar: the main area starts at the top and leaves 5 pixels at
            ' the bottom.
            With m_MainArea
                .Position = New PointF(0, 0)
                .BorderStyle = Skinning.BorderStyle.None
                .Size = New SizeF(Me.Size.Width, Me.Size.Height - 5)
            End With
        End If

#Region "Init Legend Area"
        ' The legend is 10 pixels shorter than the main area.
        legendAreaHeight = m_MainArea.Size.Height - 10


        'If the Legend is out of bound then disable the Handle this will block the below loop
        legendIsVisible = m_Render.IsOutOfLegendArea(m_Series, legendAreaHeight)

        ' legendIsVisible holds whether IsOutOfLegendArea reports that the legend does not fit.
        ' The Legend menu item is disabled then, which needs the item that ConfigToolbar or
        ' AddToToolbar creates.
        If legendIsVisible = True Then
            Me.MenuItem(Me.GUID & "Legend").Enabled = False
        Else
            Me.MenuItem(Me.GUID & "Legend").Enabled = True
        End If


        ' The legend gets space only when it is switched on and fits.
        If m_DrawLegend And legendIsVisible = False Then
            ' Example: a main width of 600 caps the legend at 120; a legend that needs 90 gets 90.
            legendAreaWidth = m_MainArea.Size.Width / 5

            legendWidth = m_Render.CalculateWidthLegendArea(m_Series)

            If (legendWidth < legendAreaWidth) Then
                legendAreaWidth = legendWidth
            End If

            With m_LegendArea
                .Position = New PointF(m_MainArea.Position.X + m_MainArea.Size.Width - legendAreaWidth, m_MainArea.Position.Y)
                .BorderStyle = Skinning.BorderStyle.Column
                .Size = New SizeF(legendAreaWidth, legendAreaHeight)
            End With
        Else
            ' A hidden legend gets zero width, which CreateAxesPosition and the chart area below
            ' read as "no legend".
            With m_LegendArea
                .Position = New PointF(0, 0)
                .BorderStyle = Skinning.BorderStyle.Column
                .Size = New SizeF(0, legendAreaHeight)

            End With
        End If

#End Region

        ' Axis positions depend on the legend width, so the legend must be sized first.
        CreateAxesPosition()
        If Me.m_DrawAxes Then
            With m_ChartArea
                ' With axes, the chart area is the rectangle spanned by the Y axis origin and both
                ' axis lengths.
                .Position = m_Axes.GetYAxis().Position
                .BorderStyle = Skinning.BorderStyle.None
                .Size = New SizeF(m_Axes.GetXAxis().Length, m_Axes.GetYAxis().Length)
            End With
        Else
            With m_ChartArea
                .Position = New PointF(m_MainArea.Position.X + 10, m_MainArea.Position.Y + 10)
                .BorderStyle = Skinning.BorderStyle.None
                ' Right margin of 10 with a legend and 20 without. Example: main 600 by 400 with a
                ' 100-wide legend gives a 490 by 380 chart area.
                chartAreaWidth = 10
                If m_LegendArea.Size.Width = 0 Then
                    chartAreaWidth = 20
                End If
                .Size = New SizeF(m_MainArea.Size.Width - m_LegendArea.Size.Width - chartAreaWidth, m_MainArea.Size.Height - 20)
            End With
        End If

        ' DrawContainer is a structure, so the renderer holds a copy; it is handed over again
        ' after every layout.
        m_Render.ChartArea = m_ChartArea

        ' A shown external control is stretched over the whole main area.
        If IsExternalControlVisible() Then
            m_ExternalSelectedControl.Rect = New Rectangle(m_MainArea.Position.X, m_MainArea.Position.Y, m_MainArea.Size.Width, m_MainArea.Size.Height)
        End If
    End Sub

    ''' <summary>
    ''' Sizes and places both axes inside the main area, leaving room for their labels and the
    ''' legend, then asks the renderer whether extra Y nodes are needed so that labels near the top
    ''' fit.
    ''' </summary>
    Private Sub CreateAxesPosition()
        Dim iNearNodeCount As Int32
        Dim ChartYAxis As ChartAxes.Axis
        Dim ChartXAxis As ChartAxes.Axis
        Dim AxisYWidth As Single
        Dim AxisXHeight As Single
        Dim AxisXWidth As Single
        Dim AxisYLength As Single
        Dim AxisSize As SizeF
        Dim LastNodeWidth As Single
        Dim Series As ArrayList

        Try
        ' Calculate the max of node displayed in the near of the Y axis
        If Me.m_DrawAxes Then
            ' The loop runs at most twice: after extra Y nodes are added, the second pass
            ' repositions the axes with the new label width and then exits at the check on
            ' iNearNodeCount.
            iNearNodeCount = 0
            Do
                ChartYAxis = m_Axes.GetYAxis
                ChartXAxis = m_Axes.GetXAxis

                'Calculate the YAxis width 
                AxisSize = m_Render.CalculateAxisTextSize(m_Axes.GetYAxis, "")
                AxisYWidth = AxisSize.Width

                'Calculate the text direction of XAxis when the text width cannot be used to display on the main area area
                AxisXWidth = 0.0F
                If m_LegendArea.Size.Width = 0 Then
                    ' With no legend, 20 pixels stay free at the right edge.
                    AxisXWidth = m_MainArea.Size.Width - AxisYWidth - 20
                Else
                    AxisXWidth = m_MainArea.Size.Width - AxisYWidth - m_LegendArea.Size.Width
                End If


                ' Label direction depends on the width available per node, so it is set before the
                ' label offsets are measured.
                Call m_Render.SetTextDirection(ChartXAxis, AxisXWidth)



                ' Multi-level category labels are not counted here; their height comes from
                ' CalculateAxisTextSize below.
                If ChartXAxis.IsMultiColumnValue = False Then
                    AxisXHeight = m_Render.CalculateNodeTextOffset(ChartXAxis, 0, AxisXWidth).Width
                Else
                    AxisXHeight = 0.0F
                End If

                'CHECK YAXIS WIDTH IS LARGER THAN XAXIS HEIGHT WHEN YEAR IS WIDER, DECREASE THE LENGTH OF XAXIS LENGTH BY SUBTRACT LEFT
                If AxisXHeight > AxisYWidth Then
                    ' A wider X label offset moves the Y axis right. Example: Y labels 30 wide,
                    ' offset 45, X width 400 give X 430, then Y width 45, then X width 385.
                    AxisXWidth = AxisXWidth + AxisYWidth
                    AxisYWidth = AxisXHeight
                    AxisXWidth = AxisXWidth - AxisYWidth
                End If


                'CHECK IF THE GRAPH TYPE IS LINE OR AREA THEN CHECK THE LAST NODE TEXT WIDTH IS LARGER THAN THE MONTH THEN INCREASE THE END X OF Y POSITION WITH VALUE OF EXCESS TEXT WIDTH
                If ChartXAxis.IsMultiColumnValue = False AndAlso (ChartXAxis.ChartType = ChartRender.ChartType.Line Or ChartXAxis.ChartType = ChartRender.ChartType.Area) Then
                    ' For line and area charts on a single-level axis, when the first text
                    ' direction entry is 0 and the last label is wider than 10, the X axis is
                    ' shortened by that label's width so the label stays inside the main area.
                    LastNodeWidth = 0.0F

                    LastNodeWidth = m_Render.CalculateNodeTextOffset(ChartXAxis, ChartXAxis.CountNodes - 1, 0.0F).Width
                    If ChartXAxis.TextDirection(0) = 0 Then
                        If LastNodeWidth > 10.0F Then
                            AxisXWidth = AxisXWidth - LastNodeWidth
                        End If
                    End If
                End If

                AxisSize = m_Render.CalculateAxisTextSize(m_Axes.GetXAxis, "")
                AxisXHeight = AxisSize.Height

                ' The Y axis runs from 10 pixels below the top of the main area down to where the
                ' X labels begin.
                AxisYLength = m_MainArea.Size.Height - 10 - AxisXHeight

                ' Initializing the Y Axis
                ChartYAxis.Length = AxisYLength
                ' The Y axis starts right of its labels; the X axis starts at the bottom end of
                ' the Y axis.
                ChartYAxis.Position = New PointF(m_MainArea.Position.X + AxisYWidth, m_MainArea.Position.Y + 10)
                ChartYAxis.GridLines = m_YAxisGrid

                ' Initializing the X Axis
                ChartXAxis.Length = AxisXWidth
                ChartXAxis.Position = New PointF(ChartYAxis.Position.X, ChartYAxis.Position.Y + ChartYAxis.Length)
                ChartXAxis.GridLines = m_XAxisGrid


                ' Exit the loop
                If iNearNodeCount Then Exit Do

                'Calculate how many nodes display on the main area
                iNearNodeCount = 0

                'Check if render is stack else calculate how many nodes display on the main area for multiple serie for nextto
                'Call calculate method to display value for next to, it returns only one, it except first node then return same as before

                Series = Me.m_Series.GetIndexRenderTextSeries()

                ' Only series returned by GetIndexRenderTextSeries are checked. Stacked mode
                ' checks the sums of all series at once; the other modes check each series and
                ' keep the largest nonzero count.
                If Series.Count > 0 Then
                    If (Me.m_IndicatorType = ChartRender.IndicatorType.Stacked) Then
                        iNearNodeCount = m_Render.CalculateSumAddedYNodes(ChartYAxis, ChartXAxis, m_Series, ChartXAxis.NodeLength, Me.m_TimeScale_Date, Me.m_MaxYSerieVal, Me.m_TimeScale_Type)
                    Else
                        ' NextTo passes the legend count so the check accounts for the bars
                        ' sharing a slot; the other modes pass -1.
                        Dim LegendCount As Int32 = -1
                        If (Me.m_IndicatorType = ChartRender.IndicatorType.NextTo) Then
                            LegendCount = Me.m_Series.CountLegends()
                        End If

                        For Each i As Int32 In Series
                            Dim aSerie As ChartSeries.Serie = Me.m_Series.Item(i)

                            Dim iNodeToRender As Int32 = m_Render.CalculateNoAddedYNodes(ChartYAxis, ChartXAxis, aSerie, ChartXAxis.NodeLength, Me.m_TimeScale_Date, Me.m_MaxYSerieVal, Me.m_TimeScale_Type, LegendCount)

                            ' Keeps the largest result; a zero result never replaces an earlier
                            ' nonzero one.
                            If ((iNearNodeCount = 0 AndAlso iNodeToRender <> 0) Or (iNodeToRender > iNearNodeCount)) Then
                                iNearNodeCount = iNodeToRender
                            End If
                        Next
                    End If
                End If
                ' Adding the node near the Y axis if necessary
                If iNearNodeCount Then
                    ' Adds the extra Y nodes; the loop runs again only if the Y labels then became
                    ' wider than the width measured in this pass.
                    ChartYAxis.AddNodes(iNearNodeCount)
                End If

            Loop While (iNearNodeCount <> 0) AndAlso (AxisYWidth < m_Render.CalculateAxisTextSize(m_Axes.GetYAxis, "").Width)
        End If
        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub

#Region "Init Serie"
    ''' <summary>
    ''' Converts every series with rows into positioned nodes from the current axes; InitLayout must
    ''' have run first. Overlayed series use their own type, with a time-scale variant; NextTo and
    ''' Stacked series are placed within each category slot.
    ''' </summary>
    Private Sub CreateSerieNodes()
        If Not Me.m_DrawSerie Then Exit Sub
        Select Case m_IndicatorType
            Case ChartRender.IndicatorType.Overlayed
                If Me.m_IsTimeScale Then
                    For i As Int32 = 0 To m_Series.Count() - 1
                        Dim aSerie As ChartSeries.Serie = m_Series(i)
                        If aSerie.DataTable.RowCount = 0 Then
                            Continue For
                        End If

                        ' Lines and areas over a bar priority are shifted by half a node, so their
                        ' points sit at the centre of the bars.
                        aSerie.SerieOffsetPriority = CalculatePriorityOffset(Me.m_PriorityRender, aSerie.Type)
                        aSerie.CreateNodesTimeScale(Me, Me.m_TimeScale_Type, Me.m_TimeScale_Date, Me.m_Axes.GetXAxis, Me.m_Axes.GetYAxis, True)
                    Next
                Else
                    ' Creating Nodes objects
                    For i As Int32 = 0 To m_Series.Count() - 1
                        Dim aSerie As ChartSeries.Serie = m_Series(i)

                        If aSerie.DataTable.RowCount = 0 Then
                            Continue For
                        End If

                        aSerie.SerieOffsetPriority = CalculatePriorityOffset(Me.m_PriorityRender, aSerie.Type)
                        aSerie.CreateNodesNormal(Me.m_Axes.GetXAxis, Me.m_Axes.GetYAxis)
                    Next
                End If
            Case ChartRender.IndicatorType.NextTo, ChartRender.IndicatorType.Stacked

                ' PosInSerie, LegendCount and cumulY are handed to each series in turn, so all
                ' series place their bars against the same slot division.
                Dim PosInSerie As Int32 = 1
                Dim LegendCount As Int32 = Me.m_Series.CountLegends()

                Dim cumulY As ArrayList = Nothing

                ' cumulY holds one entry per X-axis node, seeded with that node's Y position, and
                ' the same list is shared by every series in Stacked mode; NextTo passes Nothing.
                If Me.m_IndicatorType = ChartRender.IndicatorType.Stacked Then
                    cumulY = New ArrayList()

                    Dim currAxis As ChartAxes.Axis = Me.m_Axes.GetXAxis

                    For i As Int32 = 0 To currAxis.CountNodes() - 1
                        Dim CurrNode As ChartAxes.Node = currAxis(i)
                        Dim nodeY As Single = CurrNode.Position.Y
                        cumulY.Add(nodeY)
                    Next
                End If

                If Me.m_IsTimeScale Then
                    For i As Int32 = 0 To m_Series.Count() - 1
                        Dim aSerie As ChartSeries.Serie = m_Series(i)

                        If aSerie.DataTable.RowCount = 0 Then
                            Continue For
                        End If

                        aSerie.SerieOffsetPriority = CalculatePriorityOffset(Me.m_PriorityRender, aSerie.Type)
                        aSerie.CreateNodesTimeScale_NextTo(Me.m_TimeScale_Type, Me.m_TimeScale_Date, Me.m_Axes.GetXAxis, Me.m_Axes.GetYAxis, PosInSerie, LegendCount, cumulY)
                    Next
                Else
                    ' Creating Nodes objects
                    For i As Int32 = 0 To m_Series.Count() - 1
                        Dim aSerie As ChartSeries.Serie = m_Series(i)
                        If aSerie.DataTable.RowCount = 0 Then
                            Continue For
                        End If

                        aSerie.SerieOffsetPriority = CalculatePriorityOffset(Me.m_PriorityRender, aSerie.Type)
                        aSerie.CreateNodes_NextTo(Me.m_Axes.GetXAxis, Me.m_Axes.GetYAxis, PosInSerie, LegendCount, cumulY)
                    Next
                End If

            Case Else
                Return
        End Select
    End Sub
#End Region

#End Region

#Region "Draw Layout"

    ''' <summary>
    ''' Paints in layers: the main area background and border, the chart area background, axes,
    ''' gridlines, series and legend, so later layers cover earlier ones; the result is then saved
    ''' as a bitmap.
    ''' </summary>
    Private Sub DrawLayout(ByVal Draw As Forms.Drawing)
        Dim MainAreaRect As Rectangle
        Dim chartBorderColor As Color

        Try
        ' Draw the main area
        MainAreaRect = New Rectangle(m_MainArea.Position.X, m_MainArea.Position.Y, m_MainArea.Size.Width, m_MainArea.Size.Height)

        ' On the default skin the border blends with the control's back colour; other skins use
        ' the chart style's background.
        If IsDefaultSkin() Then
            chartBorderColor = Me.BackColor
        Else
            chartBorderColor = m_ChartStyle.BackgroundColor
        End If

        ' The main area is filled only when empty; with data, only the chart area gets its own
        ' background.
        If Not m_HasData Then
            Me.Skin.ControlSkin.DrawCell(Draw, MainAreaRect, chartBorderColor)
        End If
        Me.Skin.ControlSkin.DrawCellBorder(Draw, MainAreaRect, chartBorderColor)

        ' Draw the chart area
        If m_HasData Then
            Me.Skin.ControlSkin.DrawCell(Draw, New RectangleF(m_ChartArea.Position, m_ChartArea.Size), m_ChartStyle.BackgroundChartAreaColor, Color.Empty, OblaTec.BW2Browser.Skin.ColorStyle.Normal)
        End If

        ' Drawing axes
        If m_DrawAxes Then
            ' Gridlines are drawn after the axes, and only when at least one of the two grid flags
            ' is set.
            m_Render.DrawAxes(Me.m_PriorityRender, Me.m_Axes)

            ' Drawing Gridlines if necessary
            If m_XAxisGrid Or m_YAxisGrid Then
                Me.m_Render.DrawAxisGridlines(Me.m_Axes)
            End If
        End If


        ' Drawing series
        If m_DrawSerie Then
            ' Series are drawn on top of the axes and gridlines.
            m_Render.DrawSeries(Me.m_ChartArea, Me.m_Series, Me.m_Axes, Me.m_ChartStyle.BackgroundChartAreaColor)
        End If

        ' Drawing Legend
        If Me.m_DrawLegend Then
            m_Render.DrawLegend(Me.m_Series, Me.m_LegendArea)
        End If

        ' The snapshot is taken after every layer has been drawn, so a copy matches the screen.
        SaveIntetnalImage(Draw)

        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub
#End Region

#End Region

#Region "UserSettings"

    Protected Overrides Sub OnLoadUserSettings()
        MyBase.OnLoadUserSettings()
    End Sub

    Private Sub LoadUserSettings_Toolbar()
        ' Keys are the control's GUID plus a suffix; a missing key leaves the current value. The
        ' time-scale keys are read only when the time scale is on.
        If m_IsTimeScale Then
            If UserSettings.KeyExists(GUID & "_TimeScale_Type") Then
                m_TimeScale_Type = CType(UserSettings.GetInteger(GUID & "_TimeScale_Type"), ChartAxes.AxisXType)
            End If
            If UserSettings.KeyExists(GUID & "_TimeScale_Date") Then
                m_TimeScale_Date = UserSettings.GetDate(GUID & "_TimeScale_Date")
            End If
        End If

        ' Runs before ConfigToolbar, which applies the saved toolbar visibility to m_TB.
        If UserSettings.KeyExists(GUID & "_ShowToolbar") Then
            m_DrawToolbar = UserSettings.GetBoolean(GUID & "_ShowToolbar")
        End If

        If UserSettings.KeyExists(GUID & "_ShowLegend") Then
            m_DrawLegend = UserSettings.GetBoolean(GUID & "_ShowLegend")
        End If

        If UserSettings.KeyExists(GUID & "_ShowFilter") Then
            m_FilterTB.Visible = UserSettings.GetBoolean(GUID & "_ShowFilter")
        End If
    End Sub

    Private Sub LoadUserSetting_Series()
        For Each savedserie As ChartSeries.Serie In m_Series.SerieList
            ' Per-series keys combine GUID, series name and a suffix, so a renamed series starts
            ' with its defaults again.
            If UserSettings.KeyExists(GUID & savedserie.SerieName & "Render") Then
                savedserie.Type = CType(UserSettings.GetInteger(GUID & savedserie.SerieName & "Render"), ChartRender.ChartType)
            End If
            If UserSettings.KeyExists(GUID & savedserie.SerieName & "Color") Then
                savedserie.ColorPallette = CType(UserSettings.GetInteger(GUID & savedserie.SerieName & "Color"), ChartRender.Colors.Type)
            End If
        Next
    End Sub

    Private Sub LoadUserSetting_SelectSerie()
        ' Runs after the toolbar exists, because SelectSerie also updates the toolbar.
        If (m_Series.Count() = 0) Then
            Exit Sub
        End If

        If UserSettings.KeyExists(GUID & "_SelectedSerie") Then
            Dim lSerie As String

            lSerie = UserSettings.GetString(GUID & "_SelectedSerie")
            ' IsContains returns an index, or -1 for an unknown name, so a stale saved name is
            ' ignored.
            If (m_Series.IsContains(lSerie) > -1) Then
                SelectSerie(lSerie)
            End If
        End If
    End Sub

    Protected Overrides Sub OnSaveUserSettings()
        MyBase.OnSaveUserSettings()
        SaveUserSetting()
    End Sub

    Private Sub SaveUserSetting()

        ' Integrated charts save nothing; otherwise every value is set and the store is written
        ' once at the end.
        If Not m_IsIntegrated Then
            If m_IsTimeScale Then
                UserSettings.SetValue(GUID & "_TimeScale_Type", CInt(m_TimeScale_Type))
                UserSettings.SetValue(GUID & "_TimeScale_Date", m_TimeScale_Date)
            End If

            If (m_Series.Count() > 0) Then
                ' Assumes GetSelectedSerie returns a series whenever at least one exists.
                UserSettings.SetValue(GUID & "_SelectedSerie", m_Series.GetSelectedSerie().SerieName)
            End If


            ' Saves palette and type for every series, visible or not.
            For i As Int32 = 0 To m_Series.Count - 1
                Dim SerieSetting As ChartSeries.Serie = m_Series(i)
                UserSettings.SetValue(GUID & SerieSetting.SerieName & "Color", CInt(SerieSetting.ColorPallette))
                UserSettings.SetValue(GUID & SerieSetting.SerieName & "Render", CInt(SerieSetting.Type))
            Next

            UserSettings.SetValue(GUID & "_ShowToolbar", m_DrawToolbar)
            UserSettings.SetValue(GUID & "_ShowLegend", m_DrawLegend)
            UserSettings.SetValue(GUID & "_ShowFilter", m_FilterTB.visible)

            UserSettings.Write()
        End If
    End Sub

#End Region

#Region "Event Mouse"

    Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
        MyBase.OnMouseUp(x, y)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
        Dim MainAreaRect As RectangleF

        MyBase.OnMouseDown(x, y, Buttons)

        ' A right click inside the main area opens the popup instead of passing on.
        If Buttons = System.Windows.Forms.MouseButtons.Right Then
            MainAreaRect = New RectangleF(m_MainArea.Position.X, m_MainArea.Position.Y, m_MainArea.Size.Width, m_MainArea.Size.Height)
            If MainAreaRect.Contains(x, y) Then
                Me.m_MnuPopup.ShowPopUp()
                Exit Sub
            End If
        ElseIf Buttons = System.Windows.Forms.MouseButtons.Left Then
            ' A left click inside the chart area selects the next series, after the current one,
            ' that lies under the pointer.
            Dim ChartAreaRect As RectangleF = New RectangleF(m_ChartArea.Position.X, m_ChartArea.Position.Y, m_ChartArea.Size.Width, m_ChartArea.Size.Height)

            If ChartAreaRect.Contains(x, y) Then
                Dim iSelectedSerie As Int32 = Me.GetSelectedSerieIndex(x, y)

                ' Selection and toolbar change only when the hit gives a different series; the
                ' index is stored after SelectSerie.
                If iSelectedSerie <> m_SerieSelectedIndex Then
                    SelectSerie(m_Series.Item(iSelectedSerie).SerieName)
                    m_SerieSelectedIndex = iSelectedSerie
                End If
            End If

        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
        Dim ChartAreaRect As RectangleF
        Dim SerieType As ChartRender.ChartType
        Dim iSeriePos As Integer
        Dim theSerieNode As ChartSeries.SerieNode
        Dim ToolTipText As String

        MyBase.OnMouseMove(x, y)

        ' Nothing is hit-tested when the chart is empty.
        If Not m_HasData Then Exit Sub

        ChartAreaRect = New RectangleF(m_ChartArea.Position, m_ChartArea.Size)

        If ChartAreaRect.Contains(x, y) Then
            iSeriePos = 0

            ' iSeriePos and SerieType are filled ByRef when a node is found; a node whose Value is
            ' Nothing means no hit, and the tooltip is removed.
            theSerieNode = Me.GetSerieNodeByPosition(x, y, iSeriePos, SerieType)
            If Not theSerieNode.Value Is Nothing Then
                ToolTipText = Me.GetToolTipText(iSeriePos, SerieType, theSerieNode)
                Me.Container.ToolTipTextActivate(ToolTipText)
            Else
                Me.Container.ToolTipTextDeActivate()
            End If
        End If
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal x As Integer, ByVal y As Integer)
        MyBase.OnDoubleClick(x, y)

        ' Raises SerieNodeDoubleClick with the node under the pointer so the host can react, for
        ' example by opening details.
        If Not Me.m_HasData Then Exit Sub

        Dim ChartAreaRect As RectangleF = New RectangleF(m_ChartArea.Position, m_ChartArea.Size)

        If ChartAreaRect.Contains(x, y) Then
            Dim iSeriePos As Integer = 0
            Dim SerieType As ChartRender.ChartType
            Dim theSerieNode As ChartSeries.SerieNode = Me.GetSerieNodeByPosition(x, y, iSeriePos, SerieType)

            Dim arg As SerieNodeDoubleClick = Me.InitNodeDblClickEvent(iSeriePos, theSerieNode)
            Me.Container.RaiseControlEvent(Me, arg)
        End If
    End Sub

    Public Overrides Function FindMouseOver(ByVal x As Integer, ByVal y As Integer) As Forms.Control
        ' The external control's rectangle is in chart coordinates, while y here includes the
        ' container's page rows area, so that height is subtracted before the hit test.
        If (IsExternalControlVisible()) Then
            If (ExternalSelectedControl.Rect.Contains(x, y - Container.PageRowsAreaHeight)) Then
                Return ExternalSelectedControl
            End If
        End If
        Return Me
    End Function

#End Region

#Region "Attributes Property"
    Public ReadOnly Property FilterToolbar() As FilterToolbar Implements IFilterable.FilterToolbar
        Get
            Return m_FilterTB
        End Get
    End Property

    Public Property IsIntegrated() As Boolean
        Get
            Return m_IsIntegrated
        End Get
        Set(ByVal value As Boolean)
            ' Integration also turns off the own toolbar; setting False later does not turn it
            ' back on.
            m_IsIntegrated = value
            If m_IsIntegrated Then
                m_DrawToolbar = False
            End If
        End Set
    End Property

    Public Property TimeScale() As Boolean
        Get
            Return m_IsTimeScale
        End Get
        Set(ByVal Value As Boolean)
            ' Switching the time scale off resets its type to Normal; switching it on keeps the
            ' current type.
            m_IsTimeScale = Value
            ' Init TimeSCale Type
            If Not m_IsTimeScale Then
                m_TimeScale_Type = ChartAxes.AxisXType.Normal
            End If
        End Set
    End Property

    Public Property TimeScaleDate() As DateTime
        Get
            Return m_TimeScale_Date
        End Get
        Set(ByVal Value As DateTime)
            m_TimeScale_Date = Value
        End Set
    End Property

    Public Property TimeScaleType() As ChartAxes.AxisXType
        Get
            Return m_TimeScale_Type
        End Get
        Set(ByVal Value As ChartAxes.AxisXType)
            m_TimeScale_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' Start of the period shown, derived from the reference date and the scale type; see
    ''' CalculateStartDate.
    ''' </summary>
    Public ReadOnly Property TimeScaleStartDate() As DateTime
        Get
            Return CalculateStartDate()
        End Get
    End Property

    Public ReadOnly Property TimeScaleEndDate() As DateTime
        Get
            Return CalculateEndDate()
        End Get
    End Property

    Public Property XAxisGridlines() As Boolean
        Get
            Return m_XAxisGrid
        End Get
        Set(ByVal Value As Boolean)
            m_XAxisGrid = Value
        End Set
    End Property

    Public Property YAxisGridlines() As Boolean
        Get
            Return m_YAxisGrid
        End Get
        Set(ByVal Value As Boolean)
            m_YAxisGrid = Value
        End Set
    End Property

    Public Property IsShowLegend() As Boolean
        Get
            Return m_DrawLegend
        End Get
        Set(ByVal Value As Boolean)
            m_DrawLegend = Value
        End Set
    End Property

    Public Property IsShowToolbar() As Boolean
        Get
            Return m_DrawToolbar
        End Get
        Set(ByVal Value As Boolean)
            m_DrawToolbar = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear search by exact, case-sensitive name; returns Nothing when no series matches.
    ''' </summary>
    Default Public ReadOnly Property Serie(ByVal SerieName As String) As ChartSeries.Serie
        Get
            For Each s As ChartSeries.Serie In ListSeries
                If s.SerieName.Equals(SerieName) Then
                    Return s
                End If
            Next
            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Serie(ByVal Index As Integer) As ChartSeries.Serie
        Get
            Return m_Series(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection's own list, so changes made through it change the chart's series.
    ''' </summary>
    Public ReadOnly Property ListSeries() As List(Of ChartSeries.Serie)
        Get
            Return m_Series.SerieList
        End Get
    End Property

    Public Property IndicatorType() As ChartRender.IndicatorType
        Get
            Return m_IndicatorType
        End Get
        Set(ByVal Value As ChartRender.IndicatorType)
            m_IndicatorType = Value
        End Set
    End Property

    Public ReadOnly Property Portal() As Portal
        Get
            Return m_Portal
        End Get
    End Property

#End Region

#Region "Toolbar"

#Region "Items Toolbar"

    ''' <summary>
    ''' Rebuilds the own toolbar and every menu item from scratch, in adding order. Items added at
    ''' position 0 move to the front, so the result reads: series list, chart type, palette, legend,
    ''' external items, filter, time scale, date navigation, Excel export.
    ''' </summary>
    Private Sub ConfigToolbar()

        Try
            ' Destroy the existing toolbar
            m_TB.Visible = m_DrawToolbar

            ' Empties the toolbar and the menu items together; MenuItem.Clear removes every key,
            ' so each item below is created anew.
            m_TB.Clear(False)

            Me.MenuItem.Clear()

            ' Adding the colors choice
            AddTB_ColorPalette(m_TB)

            If m_IndicatorType = ChartRender.IndicatorType.Overlayed Then
                AddTB_ChartRender(m_TB)
            End If

            AddTB_SerieList(m_TB)

            ' Adding the Legends button
            AddTB_Legend(m_TB)

            ' The host is asked to add buttons for the external controls only when some are
            ' registered.
            If IsExternalControlIntegrationEnabled() Then
                Dim args As Forms.ControlEventArg = New Forms.ControlEventArg("OnAddExternalControlMenuItems")
                args("Toolbar") = m_TB
                Me.Container.RaiseControlEvent(Me, args)
            End If

            ' Add filter type
            AddTB_Filter(m_TB)

            If m_IsTimeScale Then
                ' Adding the dropdown timescale.
                AddTB_DropDownTimeScale(m_TB)

                ' Adding the Next\Previous functions and the date picker
                AddTB_DatePicker(m_TB)

            End If
            'Add export to excel
            AddTB_Excel(m_TB)

            ' Init popup menu
            AddPopup_ShowTB()

            ' With no data the whole toolbar is disabled.
            m_TB.Enabled = m_HasData
        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
        End Try

    End Sub

    Private Sub AddTB_Filter(ByVal Toolbar As ToolBar)
        Me.m_FilterTB.AddCompactModeMenuItems(Toolbar)
    End Sub

    Private Sub AddTB_DropDownTimeScale(ByVal Toolbar As ToolBar)
        Dim aMenuItem As Tools.MenuItem

        'Add a menu item button
        If m_IsTimeScale = False Then Exit Sub

        ' The parent item is only a container for the scale choices; UpdateTimeScaleToolbar and
        ' CheckReadOnlyToolbar find the children through it.
        aMenuItem = Me.MenuItem.Add(GUID & "DropDownMenuChooseTimeScale", "")

        ' Keys end with the integer value of the scale type, which GetSelectedTimeScale parses
        ' back; only Day has a translated caption, the others use the enum names.
        aMenuItem.Add(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Day).ToString, CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_TimeScale_Type = ChartAxes.AxisXType.Day, GetCaptionByKey("Day"), "calendar_day", "")
        aMenuItem.Add(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.WorkWeek).ToString, CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_TimeScale_Type = ChartAxes.AxisXType.WorkWeek, ChartAxes.AxisXType.WorkWeek.ToString(), "calendar_workweek", "")
        aMenuItem.Add(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Week).ToString, CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_TimeScale_Type = ChartAxes.AxisXType.Week, ChartAxes.AxisXType.Week.ToString(), "calendar_week", "")
        aMenuItem.Add(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Month).ToString, CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_TimeScale_Type = ChartAxes.AxisXType.Month, ChartAxes.AxisXType.Month.ToString(), "calendar_month", "")
        aMenuItem.Add(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Year).ToString, CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_TimeScale_Type = ChartAxes.AxisXType.Year, ChartAxes.AxisXType.Year.ToString(), "calendar_year", "")

        ' Each choice also becomes its own toolbar button, after a separator.
        Toolbar.AddSeparator(m_CellIndex)

        For Each curMi As Tools.MenuItem In aMenuItem.GetChildren
            Toolbar.Add(curMi, False, m_CellIndex)
        Next
    End Sub

    Private Sub AddTB_DatePicker(ByVal Toolbar As ToolBar)
        Dim aMenuItem As Tools.MenuItem

        Dim caption As String = GetScrollCaption()

        Me.MenuItem.Add(GUID & "ScrollForward", "", "forward", "")
        Me.MenuItem.Add(GUID & "ScrollBackward", "", "backward", "")
        ' The date picker shows GetScrollCaption's text and starts at a width of 40.
        aMenuItem = Me.MenuItem.AddDatePicker(GUID & "DatePicker", caption, 40)
        aMenuItem.AutoSize = True

        ' Adding the Seperator
        Toolbar.AddSeparator(m_CellIndex)

        ' Adding the ScrollBack menuItem
        Toolbar.Add(Me.MenuItem(GUID & "ScrollBackward"), False, Me.m_CellIndex)

        ' Adding the Date menuItem
        Toolbar.Add(Me.MenuItem(GUID & "DatePicker"), False, Me.m_CellIndex)

        ' Adding the ScrollForward menuItem
        Toolbar.Add(Me.MenuItem(GUID & "ScrollForward"), False, Me.m_CellIndex)
    End Sub

    Private Sub AddTB_ColorPalette(ByVal Toolbar As ToolBar)
        ' Initializing the InitMenuColor Flag
        m_InitingMenuColor = True

        ' Adding the Color menu Item
        m_MnuColors = New ListItems(True)
        ' Keys are the integer values of the palette types, so UpdateToolbar and the
        ' SelectionChange handler convert between keys and types.
        With m_MnuColors
            .Add(CInt(ChartRender.Colors.Type.Fat), "BW2ChartColorPaletteColorful", "PaletteFat")
            .Add(CInt(ChartRender.Colors.Type.Pastelle), "BW2ChartColorPalettePastelShade", "PalettePastelle")
            .Add(CInt(ChartRender.Colors.Type.HightContrast), "BW2ChartColorPaletteHighContrast", "PaletteHighContrast")
            .Add(CInt(ChartRender.Colors.Type.UniBlue), "BW2ChartColorPaletteUniBlue", "PaletteUniBlue")
            .Add(CInt(ChartRender.Colors.Type.UniGreen), "BW2ChartColorPaletteUniGreen", "PaletteUniGreen")
            .Add(CInt(ChartRender.Colors.Type.UniRed), "BW2ChartColorPaletteUniRed", "PaletteUniRed")
            .Add(CInt(ChartRender.Colors.Type.UniYellow), "BW2ChartColorPaletteUniYellow", "PaletteUniYellow")
            .Add(CInt(ChartRender.Colors.Type.ShadesBlue), "BW2ChartColorPaletteShadesBlue", "PaletteShadesBlue")
            .Add(CInt(ChartRender.Colors.Type.ShadesGreen), "BW2ChartColorPaletteShadesGreen", "PaletteShadesGreen")
            .Add(CInt(ChartRender.Colors.Type.ShadedRed), "BW2ChartColorPaletteShadesRed", "PaletteShadesRed")
            .Add(CInt(ChartRender.Colors.Type.ShadesYellow), "BW2ChartColorPaletteShadesYellow", "PaletteShadesYellow")
        End With
        ' Fat is selected first; UpdateToolbar then selects the palette of the selected series.
        m_MnuColors(CInt(ChartRender.Colors.Type.Fat)).Selected = True

        ' A new list is created on every rebuild, and WithEvents moves the SelectionChange handler
        ' to the new instance.
        Me.MenuItem.AddImageList(GUID & "DropDownColor", m_MnuColors, 90, "")
        Toolbar.Add(Me.MenuItem(GUID & "DropDownColor"), False, Me.m_CellIndex)

        ' Set the InitMenuColor Flag to false
        m_InitingMenuColor = False
    End Sub

    Private Sub AddTB_SerieList(ByVal Toolbar As ToolBar)
        Try
            ' Adding the Serie list
            If m_Series.Count() < 2 Then Exit Sub
            ' The series button needs at least two series and is placed at the front of the cell.
            Toolbar.AddAtPosition(CType(Me.MenuItem.AddMenuButton(GUID & "ChartSeries", "", ""), Tools.MenuItem), 0, True, Me.m_CellIndex)
            Me.MenuItem(GUID & "ChartSeries").AutoSize = True

            ' Adding the Serie popup menu
            m_MnuSeries = Me.MenuItem.Add(GUID & "SerieList", "")
            ' Item keys are GUID & "Serie_" & name, which OnMenuItemClick splits at "_" to get the
            ' name.
            For i As Int32 = 0 To m_Series.Count() - 1
                m_MnuSeries.Add(GUID & "Serie_" & m_Series(i).SerieName, m_Series(i).SerieName)
            Next
        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
        End Try

    End Sub

    Private Sub AddTB_ChartRender(ByVal Toolbar As ToolBar)
        Dim aMenuListItem() As Tools.MenuItem
        ' The plain menu only holds the six chart types; their key suffixes match the cases in
        ' SetRenderType.
        Dim aMenuItem As Tools.MenuItem = Me.MenuItem.Add(GUID & "DropDownChartType", "")

        ' Adding the renderType subMenu items
        aMenuItem.Add(GUID & "ChartType_Bar", Me.GetCaptionByKey("BW2ChartRendererBar"), "chart", Me.GetCaptionByKey("BW2ChartRendererBar"))
        aMenuItem.Add(GUID & "ChartType_Stacked", Me.GetCaptionByKey("BW2ChartRendererStackedBar"), "chart_columnstacked", Me.GetCaptionByKey("BW2ChartRendererStackedBar"))
        aMenuItem.Add(GUID & "ChartType_Line", Me.GetCaptionByKey("BW2ChartRendererLine"), "chart_line", Me.GetCaptionByKey("BW2ChartRendererLine"))
        aMenuItem.Add(GUID & "ChartType_Area", Me.GetCaptionByKey("BW2ChartRendererArea"), "chart_area", Me.GetCaptionByKey("BW2ChartRendererArea"))
        aMenuItem.Add(GUID & "ChartType_Pie", Me.GetCaptionByKey("BW2ChartRendererPie"), "chart_pie", Me.GetCaptionByKey("BW2ChartRendererPie"))
        aMenuItem.Add(GUID & "ChartType_Donut", Me.GetCaptionByKey("BW2ChartRendererDonut"), "chart_doughnut", Me.GetCaptionByKey("BW2ChartRendererDonut"))

        ' Adding the item to the dropdown button that replace the default renderer
        aMenuListItem = aMenuItem.GetChildren
        ' The drop-down button offers the six types and starts on the first one, Bar;
        ' UpdateToolbar then shows the selected series' type.
        Me.MenuItem.AddDropDownButton(GUID & "DropDownType", aMenuListItem, "", aMenuListItem(0))
        Toolbar.AddAtPosition(Me.MenuItem(GUID & "DropDownType"), 0, False, Me.m_CellIndex)
    End Sub

    Private Sub AddTB_Excel(ByVal Toolbar As ToolBar)
        Dim aCmd As Tools.MenuItem
        ' The key matches the ExcelExport branch in OnMenuItemClick.
        aCmd = Me.MenuItem.Add(GUID & "ExcelExport", "Export to Excel", "excelexport", "TTTGridExcelExport")
        Toolbar.AddSeparator(Me.m_CellIndex)
        Toolbar.Add(aCmd, False, Me.m_CellIndex)
    End Sub


    Private Sub AddTB_Legend(ByVal Toolbar As ToolBar)
        'Add a menu item button

        Me.MenuItem.Add(GUID & "Legend", CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "Legend", "legend", "ShowHideLegend")

        ' Adding the Legend menuItem
        Toolbar.Add(Me.MenuItem(GUID & "Legend"), False, Me.m_CellIndex)

    End Sub

    Private Sub AddPopup_ShowTB()
        ' Clear drops any Copy entry from an earlier build before it is added again.
        m_MnuPopup = Me.MenuItem.Add(GUID & "PopupShowTB", GetCaptionByKey("ShowToolbar"))
        m_MnuPopup.Clear()

        ' m_ItmCopy is WithEvents, so the new item's click reaches OnClick_Copy.
        m_ItmCopy = m_MnuPopup.Add(GUID & "Copy", GetCaptionByKey("Copy"), "copy", "")
    End Sub

#End Region

#Region "Update Toolbar"

    ''' <summary>
    ''' Makes the toolbar show the selected series: its caption, palette, chart type and the legend
    ''' state. It expects ConfigToolbar or AddToToolbar to have created those items.
    ''' </summary>
    Private Sub UpdateToolbar()
        Dim aSerie As ChartSeries.Serie

        aSerie = Me.m_Series.GetSelectedSerie()

        ' Selecting the serie name
        If (Me.m_Series.Count() > 1) Then
            ' The series button exists only with more than one series, matching AddTB_SerieList.
            Me.MenuItem(GUID & "ChartSeries").CurrentCaption = Me.GetCaptionByKey(aSerie.SerieName)
        End If

        ' Selecting the right color palette
        If Not aSerie Is Nothing Then
            ' Selecting the palette item raises SelectionChange; callers coming from a series
            ' change set m_SelectingSerie so that the handler skips it.
            m_MnuColors(CInt(Me.m_Series.GetSelectedSerie().ColorPallette)).Selected = True
        End If


        ' Selecting the dropdown render button
        If (m_IndicatorType = ChartRender.IndicatorType.Overlayed) Then
            Dim aDropDownBtn As DropDownButtonMenuItem = CType(Me.MenuItem.Item(GUID & "DropDownType"), DropDownButtonMenuItem)
            Dim aMenuItem As Tools.MenuItem

            ' The chart-type menu exists only in Overlayed mode, which is why this step is
            ' guarded.
            aMenuItem = Me.MenuItem(GUID & "DropDownChartType").Item(Me.GetSelectedKeyRender)
            aDropDownBtn.SelectedItem = aMenuItem
            aDropDownBtn.ButtonItem = aMenuItem
        End If

        ' Selecting the Legend checkbox
        Me.MenuItem.Item(GUID & "Legend").Checked = m_DrawLegend

        ' Refresh
        If m_IsIntegrated Then
            m_TB_Integrated.Refresh()
        Else
            m_TB.Refresh()
        End If
    End Sub

    Private Sub UpdateTimeScaleToolbar()
        If Not m_IsTimeScale Then Exit Sub
        ' Key of the current scale, built like the keys in AddTB_DropDownTimeScale.
        Dim SelectedKey As String = GUID & "TimeScale_" & CInt(m_TimeScale_Type).ToString()

        Dim SelectedMenuItem As Tools.MenuItem = MenuItem(GUID & "DropDownMenuChooseTimeScale")

        ' All choices are unchecked first, so exactly one remains checked.
        For Each menu As Tools.MenuItem In SelectedMenuItem.GetChildren()
            menu.Checked = False
        Next

        SelectedMenuItem.Item(SelectedKey).Checked = True

        ' The picker caption follows the current date and scale.
        Dim Caption As String = GetScrollCaption()
        MenuItem(GUID & "DatePicker").CurrentCaption = Caption

        If m_IsIntegrated Then
            m_TB_Integrated.Refresh()
        Else
            m_TB.Refresh()
        End If
    End Sub

    Private Function GetSelectedKeyRender() As String
        Dim result As String
        Dim prevaddr As String
        prevaddr = GUID & "ChartType_"

        ' With no selected series the Area item is shown.
        If Me.m_Series.GetSelectedSerie() Is Nothing Then Return prevaddr & "Area"

        ' Each chart type maps to the key suffix used in AddTB_ChartRender; an unknown type
        ' returns an empty key.
        Select Case Me.m_Series.GetSelectedSerie().Type
            Case ChartRender.ChartType.Area
                result = prevaddr & "Area"
            Case ChartRender.ChartType.Bar
                result = prevaddr & "Bar"
            Case ChartRender.ChartType.Donut
                result = prevaddr & "Donut"
            Case ChartRender.ChartType.Line
                result = prevaddr & "Line"
            Case ChartRender.ChartType.Pie
                result = prevaddr & "Pie"
            Case ChartRender.ChartType.StackedBar
                result = prevaddr & "Stacked"
            Case Else
                result = ""
        End Select

        Return result
    End Function

    Private Function GetScrollCaption() As String
        Dim cst As String

        ' Examples: Day gives a weekday abbreviation with dd.MM.yyyy; Week and WorkWeek give the
        ' translated word and the week number; Month gives the month name and year; Year gives the
        ' year.
        Select Case m_TimeScale_Type
            Case ChartAxes.AxisXType.Day
                cst = Format(m_TimeScale_Date, "ddd dd.MM.yyyy")
            Case ChartAxes.AxisXType.WorkWeek, ChartAxes.AxisXType.Week
                Dim language As String = GetCaptionByKey("Week")
                Dim currentCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                ' The week number follows the current culture's first day of week and calendar
                ' week rule.
                cst = language & " " & currentCulture.Calendar.GetWeekOfYear(m_TimeScale_Date, currentCulture.DateTimeFormat.CalendarWeekRule, currentCulture.DateTimeFormat.FirstDayOfWeek).ToString()
            Case ChartAxes.AxisXType.Month
                cst = Format(m_TimeScale_Date, "MMMM") & " " & m_TimeScale_Date.Year.ToString()
            Case ChartAxes.AxisXType.Year
                cst = m_TimeScale_Date.Year.ToString()
            Case Else
                cst = ""
        End Select

        Return cst
    End Function

#End Region

    Private Sub RefreshToolbar(ByVal Toolbar As ToolBar)
        ' Add the Serie list
        If Me.m_Series.Count() > 1 Then
            ' The number of series can change with a data refresh: the list is created when it
            ' appears, refilled when it exists, and removed when fewer than two series remain.
            If Not Me.MenuItem.KeyExists(GUID & "ChartSeries") Then
                AddTB_SerieList(Toolbar)
            Else
                m_MnuSeries.Clear()
                For i As Int32 = 0 To m_Series.Count() - 1
                    m_MnuSeries.Add(GUID & "Serie_" & m_Series(i).SerieName, m_Series(i).SerieName)
                Next
            End If
        Else
            If Me.MenuItem.KeyExists(GUID & "ChartSeries") Then
                m_MnuSeries = Nothing
                Me.MenuItem(GUID & "SerieList").Remove()
                m_TB.Remove(Me.MenuItem(GUID & "ChartSeries"))
                Me.MenuItem(GUID & "ChartSeries").Remove()
            End If
        End If

        ' Enables or disables the items according to whether an external control is shown, then
        ' repaints.
        Me.CheckReadOnlyToolbar()
        m_TB.Refresh()
    End Sub

    Public Sub AddToToolbar(ByVal Toolbar As ToolBar, Optional ByVal CellIndex As Integer = -1, Optional ByVal IsExportExcel As Boolean = True)
        ' Picks the cell: a new one when none is given or the given one is missing, otherwise the
        ' given cell is emptied and reused.
        If CellIndex = -1 Then
            m_CellIndex = Toolbar.AddCell(False)
        ElseIf Toolbar.Cell(CellIndex) Is Nothing Then
            m_CellIndex = Toolbar.AddCell(False)
        Else
            m_CellIndex = CellIndex
            Toolbar.Cell(CellIndex).Clear()
        End If
        ' Every key is cleared so the items below can be created without clashing with earlier
        ' ones.
        Me.MenuItem.Clear()

        ' Kept so UpdateToolbar, UpdateTimeScaleToolbar and OnDispose reach the host toolbar.
        m_TB_Integrated = Toolbar
        ' Unlike ConfigToolbar, no filter items are added here and the Excel button is optional.
        If m_IndicatorType = ChartRender.IndicatorType.Overlayed Then

            ' Adding the renderType subMenu items
            AddTB_ChartRender(Toolbar)
        End If

        ' Adding the Serie list
        AddTB_SerieList(Toolbar)

        ' Add the Color menu item
        AddTB_ColorPalette(Toolbar)

        ' Add the Legends button
        AddTB_Legend(Toolbar)

        If m_IsTimeScale = True Then

            ' Adding the dropdown timescale.
            AddTB_DropDownTimeScale(Toolbar)

            ' Adding the Next\Previous functions and the date picker
            AddTB_DatePicker(Toolbar)

        End If

        ' Add export to excel
        If IsExportExcel = True Then
            AddTB_Excel(Toolbar)
        End If

        ' Add popup menu
        AddPopup_ShowTB()

        ' Updating the toolbar items
        UpdateToolbar()

        ' Refreshing the toolbar
        Toolbar.Refresh()


    End Sub

    Private Sub CheckReadOnlyToolbar()
        ' While an external control is selected, every chart option is disabled; each item is
        ' guarded because which items exist depends on the mode and the number of series.
        Dim EnableOption As Boolean = (m_ExternalSelectedControl Is Nothing)

        If Me.MenuItem.KeyExists(GUID & "DropDownColor") Then
            Me.MenuItem(GUID & "DropDownColor").Enabled = EnableOption
        End If


        If Me.MenuItem.KeyExists(GUID & "DropDownType") Then
            Me.MenuItem(GUID & "DropDownType").Enabled = EnableOption
        End If

        If Me.MenuItem.KeyExists(GUID & "ChartSeries") Then
            Me.MenuItem(GUID & "ChartSeries").Enabled = EnableOption
        End If

        If Me.MenuItem.KeyExists(GUID & "Legend") Then
            Me.MenuItem(GUID & "Legend").Enabled = EnableOption
        End If

        ' The filter bar follows the same rule as the menu items.
        m_FilterTB.Enabled = EnableOption

        ' Each scale choice is checked before use, since the menu exists only with the time scale
        ' on.
        If Me.MenuItem.KeyExists(GUID & "DropDownMenuChooseTimeScale") Then
            Dim SelectedMenuItem As Tools.MenuItem
            SelectedMenuItem = Me.MenuItem(GUID & "DropDownMenuChooseTimeScale")

            If SelectedMenuItem.KeyExists(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Day).ToString) Then
                SelectedMenuItem.Item(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Day).ToString).Enabled = EnableOption
            End If
            If SelectedMenuItem.KeyExists(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.WorkWeek).ToString) Then
                SelectedMenuItem.Item(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.WorkWeek).ToString).Enabled = EnableOption
            End If
            If SelectedMenuItem.KeyExists(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Week).ToString) Then
                SelectedMenuItem.Item(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Week).ToString).Enabled = EnableOption
            End If
            If SelectedMenuItem.KeyExists(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Month).ToString) Then
                SelectedMenuItem.Item(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Month).ToString).Enabled = EnableOption
            End If
            If SelectedMenuItem.KeyExists(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Year).ToString) Then
                SelectedMenuItem.Item(GUID & "TimeScale_" & CInt(ChartAxes.AxisXType.Year).ToString).Enabled = EnableOption
            End If
        End If

        If Me.MenuItem.KeyExists(GUID & "ScrollBackward") Then
            Me.MenuItem(GUID & "ScrollBackward").Enabled = EnableOption
        End If
        If Me.MenuItem.KeyExists(GUID & "DatePicker") Then
            Me.MenuItem(GUID & "DatePicker").Enabled = EnableOption
        End If
        If Me.MenuItem.KeyExists(GUID & "ScrollForward") Then
            Me.MenuItem(GUID & "ScrollForward").Enabled = EnableOption
        End If

        If Me.MenuItem.KeyExists(GUID & "ExcelExport") Then
            Me.MenuItem(GUID & "ExcelExport").Enabled = EnableOption
        End If
    End Sub

    Private Sub ShowPopupTB(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles m_TB.Click
        ' Integrated charts show no popup from the toolbar; a right click on the own toolbar opens
        ' the same popup as the chart area.
        If Not m_IsIntegrated AndAlso Button = System.Windows.Forms.MouseButtons.Right Then
            m_MnuPopup.ShowPopUp()
        End If
    End Sub

    Private Sub OnClick_Copy(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles m_ItmCopy.OnClick
        Copy2Clipboard()
    End Sub

#End Region

#Region "Toolbar Menu Events"

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        ' Dispatches on the key prefix; each branch reruns only the part of the load, layout and
        ' paint chain that its change affects.
        If String.Equals(Key, GUID & "ChartSeries") Then
            ' The serie pulldown menu is clicked
            DirectCast(Me.MenuItem(Key), Tools.MenuButtonMenuItem).ShowPopUp(m_MnuSeries, m_TB)
        ElseIf Key.StartsWith(GUID & "Serie_") Then
            ' Raised while SelectSerie runs, so the palette reselection done by UpdateToolbar is
            ' not applied to the series as a user choice.
            Me.m_SelectingSerie = True
            ' The serie pulldown menu is clicked
            Dim Tokens() As String = Key.Split("_"c)
            ' The part after the first underscore is taken as the series name.
            SelectSerie(Tokens(1))
            Me.m_SelectingSerie = False
        ElseIf Key.StartsWith(GUID & "ChartType_") Then
            ' Ok Changing Rendering, Resend Data and Configuration
            Dim Tokens() As String = Key.Split("_"c)
            ' The suffix after "ChartType_" names the new type for the selected series.
            Me.SetRenderType(Tokens(1))
            Me.Refresh()
        ElseIf Key.StartsWith(GUID & "TimeScale_") Then
            ' Changing the time scale type

            Dim iNewTimeScale As ChartAxes.AxisXType = Me.GetSelectedTimeScale(Key)
            ' Nothing happens when the current scale is chosen again.
            If (Not Me.m_TimeScale_Type = iNewTimeScale) Then
                m_TimeScale_Type = iNewTimeScale

                ' The shared X axis is updated at once so that it formats with the new scale
                ' before being rebuilt.
                If Not (m_Axes.GetXAxis Is Nothing) Then
                    m_Axes.GetXAxis().TimeScaleType = Me.m_TimeScale_Type
                End If

                Dim Caption As String = GetScrollCaption()
                Me.MenuItem(GUID & "DatePicker").CurrentCaption = Caption
                ' The picker is at least 40 wide and grows to fit the measured caption.
                Me.MenuItem(GUID & "DatePicker").SetSize(Math.Max(40, CInt(Me.Skin.ControlSkin.MeasureString(Container.CreateGraphics, Caption, m_Font).Width)))

                Me.UpdateTimeScaleToolbar()

                ' A new scale covers a different period, so data, flags, axes, layout and nodes
                ' are all rebuilt in load order.
                Me.LoadSeriesData()
                CheckData()
                Me.LoadAxesData()
                Me.InitLayout()

                Me.CreateSerieNodes()
                Me.Refresh()
            End If
        ElseIf Key.Equals(GUID & "ScrollForward") Then
            ' Scrolling moves the reference date and then reloads the same way as a scale change.
            Me.ScrollForward()
            Me.LoadSeriesData()
            CheckData()
            Me.LoadAxesData()
            Me.InitLayout()

            Me.CreateSerieNodes()
            Me.Refresh()
        ElseIf Key.Equals(GUID & "ScrollBackward") Then
            Me.ScrollBackward()
            Me.LoadSeriesData()
            CheckData()
            Me.LoadAxesData()
            Me.InitLayout()

            Me.CreateSerieNodes()
            Me.Refresh()
        ElseIf Key.StartsWith(GUID & "Legend") Then

            ' Toggle the legend boolean
            Me.m_DrawLegend = Not Me.m_DrawLegend

            ' Only the layout and nodes change when the legend is toggled; data and axes stay.
            Me.InitLayout()

            Me.CreateSerieNodes()
            Me.Refresh()

        ElseIf Key.StartsWith(GUID & "ExcelExport") Then

            ' Exports the current series to a new Excel workbook.
            Me.ExcelExport()

        End If

    End Sub

    ''' <summary>
    ''' Changes the selected series' type and recomputes the priority type. Axes and layout are
    ''' rebuilt only when IsChangedRenderType says the change needs it; nodes are rebuilt in every
    ''' case.
    ''' </summary>
    Private Sub SetRenderType(ByVal Render As String)
        Dim aSelectedRenderType As ChartRender.ChartType
        Dim aCurrentRenderType As ChartRender.ChartType
        Dim aSelectedSerie As ChartSeries.Serie

        ' Maps the key suffix from AddTB_ChartRender to a chart type.
        Select Case Render
            Case "Area"
                aSelectedRenderType = ChartRender.ChartType.Area
            Case "Line"
                aSelectedRenderType = ChartRender.ChartType.Line
            Case "Bar"
                aSelectedRenderType = ChartRender.ChartType.Bar
            Case "Stacked"
                aSelectedRenderType = ChartRender.ChartType.StackedBar
            Case "Pie"
                aSelectedRenderType = ChartRender.ChartType.Pie
            Case "Donut"
                aSelectedRenderType = ChartRender.ChartType.Donut
        End Select

        aSelectedSerie = Me.m_Series.GetSelectedSerie()
        aCurrentRenderType = aSelectedSerie.type

        ' Choosing the current type again changes nothing.
        If (Not (aSelectedRenderType = aCurrentRenderType)) Then
            aSelectedSerie.type = aSelectedRenderType

            ' One series' type can change the priority type, which decides how the axes are built.
            m_PriorityRender = GetPriorityRender()

            ' Between Line and Area the axes stay the same, so layout is skipped.
            If (Me.IsChangedRenderType(aCurrentRenderType, aSelectedRenderType)) Then
                LoadAxesData()
                InitLayout()
            End If

            CreateSerieNodes()

        End If
    End Sub

    Private Function IsChangedRenderType(ByVal CurrentRender As ChartRender.ChartType, ByVal SelectedRender As ChartRender.ChartType) As Boolean
        Dim changed As Boolean
        ' Returns False only when both types are Line or Area. Examples: Area to Line gives False;
        ' Line to Bar gives True.
        If ((CurrentRender = ChartRender.ChartType.Area Or CurrentRender = ChartRender.ChartType.Line) AndAlso (SelectedRender = ChartRender.ChartType.Area Or SelectedRender = ChartRender.ChartType.Line)) Then
            changed = False
        Else
            changed = True
        End If

        Return changed
    End Function

    Private Sub OnSelectionChange_m_ListColorPalette() Handles m_MnuColors.SelectionChange
        ' Palette changes are ignored while there are no series to apply them to.
        If Me.m_Series.Count() = 0 Then Exit Sub

        ' Check that is really choose by the user
        If Not (Me.m_SelectingSerie Or Me.m_InitingMenuColor) Then

            ' Changing the color palette
            Me.m_Series.GetSelectedSerie.ColorPallette = CType(CInt(m_MnuColors.SelectedItem.Key), ChartRender.Colors.Type)

            ' Redraw the chart
            Me.Refresh()
        End If
    End Sub


#End Region

#Region "Handle Scroll & TimeScale"

    Private Function GetSelectedTimeScale(ByVal Key As String) As ChartAxes.AxisXType

        ' Compares the text after the first underscore with each scale's integer value; an unknown
        ' value gives Normal.
        Select Case Key.Split("_"c)(1)
            Case CInt(ChartAxes.AxisXType.Day).ToString
                Return ChartAxes.AxisXType.Day
            Case CInt(ChartAxes.AxisXType.Month).ToString
                Return ChartAxes.AxisXType.Month
            Case CInt(ChartAxes.AxisXType.Week).ToString
                Return ChartAxes.AxisXType.Week
            Case CInt(ChartAxes.AxisXType.WorkWeek).ToString
                Return ChartAxes.AxisXType.WorkWeek
            Case CInt(ChartAxes.AxisXType.Year).ToString
                Return ChartAxes.AxisXType.Year
            Case Else
                Return ChartAxes.AxisXType.Normal
        End Select
    End Function

    Private Sub ScrollForward()
        ' Add 1 Scale
        If m_IsTimeScale Then
            ' Update the Date
            Select Case m_TimeScale_Type
                ' Moves one unit forward. Week and WorkWeek move 7 days; AddMonths keeps the day
                ' when it can and otherwise uses the last day of the target month, so the 31st
                ' plus one month lands on the last day of a shorter month.
                Case ChartAxes.AxisXType.Day
                    m_TimeScale_Date = m_TimeScale_Date.AddDays(1)
                Case ChartAxes.AxisXType.Month
                    m_TimeScale_Date = m_TimeScale_Date.AddMonths(1)
                Case ChartAxes.AxisXType.WorkWeek, ChartAxes.AxisXType.Week
                    m_TimeScale_Date = m_TimeScale_Date.AddDays(7)
                Case ChartAxes.AxisXType.Year
                    m_TimeScale_Date = m_TimeScale_Date.AddYears(1)
            End Select

            ' The picker caption and width are refreshed; the caller reloads the data.
            Dim caption As String = GetScrollCaption()
            Me.MenuItem(GUID & "DatePicker").CurrentCaption = caption
            Me.MenuItem(GUID & "DatePicker").SetSize(Math.Max(40, CInt(Me.Skin.ControlSkin.MeasureString(Container.CreateGraphics, caption, m_Font).Width)))
        End If
    End Sub

    Private Sub ScrollBackward()
        ' Mirror of ScrollForward, one unit back; nothing happens without a time scale.
        If m_IsTimeScale Then
            ' Substract 1 Scale
            ' Update the Date
            Select Case m_TimeScale_Type
                Case ChartAxes.AxisXType.Day
                    m_TimeScale_Date = m_TimeScale_Date.AddDays(-1)
                Case ChartAxes.AxisXType.Month
                    m_TimeScale_Date = m_TimeScale_Date.AddMonths(-1)
                Case ChartAxes.AxisXType.WorkWeek, ChartAxes.AxisXType.Week
                    m_TimeScale_Date = m_TimeScale_Date.AddDays(-7)
                Case ChartAxes.AxisXType.Year
                    m_TimeScale_Date = m_TimeScale_Date.AddYears(-1)
            End Select

            Dim caption As String = GetScrollCaption()
            Me.MenuItem(GUID & "DatePicker").CurrentCaption = caption
            Me.MenuItem(GUID & "DatePicker").SetSize(Math.Max(40, CInt(Me.Skin.ControlSkin.MeasureString(Container.CreateGraphics, caption, m_Font).Width)))
        End If
    End Sub

    Private Sub OnClick_DatePicker(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg) Handles m_Item.ControlEvent
        ' Receives every control event of the business item and acts only on a date picker
        ' AfterClick coming from a toolbar.
        If Not (TypeOf (sender) Is ToolBar) Then Exit Sub

        If Not TypeOf (e) Is Tools.DatePickerMenuItem.AfterClick Then Exit Sub

        With CType(e, Tools.DatePickerMenuItem.AfterClick)

            ' Only this chart's picker is handled; marking it Handled tells the sender the event
            ' was taken.
            If (.MenuItemName = Me.GUID & "DatePicker") Then

                e.Handled = True

                ' The picked date becomes the reference date directly.
                m_TimeScale_Date = .SelectedDate

                Dim caption As String = GetScrollCaption()
                Me.MenuItem(GUID & "DatePicker").CurrentCaption = caption
                Me.MenuItem(GUID & "DatePicker").SetSize(Math.Max(40, CInt(Me.Skin.ControlSkin.MeasureString(Container.CreateGraphics, caption, m_Font).Width)))

                ' Here the axes, layout and nodes are rebuilt from the current tables;
                ' LoadSeriesData is not called.
                Me.LoadAxesData()

                InitLayout()

                Me.CreateSerieNodes()
                Me.Refresh()
            End If

        End With
    End Sub

    Private Function CalculateStartDate() As DateTime
        ' Returns DateTime's default value when the time scale is off or the type is Normal.
        If m_IsTimeScale Then

            Select Case m_TimeScale_Type
                Case ChartAxes.AxisXType.Day
                    Return m_TimeScale_Date
                Case ChartAxes.AxisXType.Month
                    ' Month starts on day 1, Year on 1 January.
                    Return New DateTime(m_TimeScale_Date.Year, m_TimeScale_Date.Month, 1)
                Case ChartAxes.AxisXType.Year
                    Return New DateTime(m_TimeScale_Date.Year, 1, 1)
                Case ChartAxes.AxisXType.WorkWeek, ChartAxes.AxisXType.Week
                    ' Weeks start on Monday: Sunday goes back 6 days, any other day goes back
                    ' DayOfWeek - 1 days. Example: Wednesday (3) goes back 2 days.
                    If m_TimeScale_Date.DayOfWeek = DayOfWeek.Sunday Then
                        Return m_TimeScale_Date.AddDays(-6)
                    Else
                        Return m_TimeScale_Date.AddDays(-(m_TimeScale_Date.DayOfWeek - 1))
                    End If
            End Select
        End If
        Return New DateTime()
    End Function

    ' For the TimeScaleEndDate Property
    Private Function CalculateEndDate() As DateTime
        ' End of the period shown; like CalculateStartDate it returns DateTime's default value
        ' when the time scale is off or the type is Normal.
        If m_IsTimeScale Then
            Select Case m_TimeScale_Type
                Case ChartAxes.AxisXType.Day
                    Return m_TimeScale_Date
                Case ChartAxes.AxisXType.Month
                    ' The month's last day comes from the current calendar, so a leap-year
                    ' February gives 29.
                    Dim aDaysOfMonth As Integer = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(m_TimeScale_Date.Year, m_TimeScale_Date.Month)
                    Return New DateTime(m_TimeScale_Date.Year, m_TimeScale_Date.Month, aDaysOfMonth)
                Case ChartAxes.AxisXType.Year
                    Return New DateTime(m_TimeScale_Date.Year, 12, 31)
                Case ChartAxes.AxisXType.Week
                    Dim aDate As DateTime
                    ' The same Monday start as CalculateStartDate; a week ends 6 days later on
                    ' Sunday.
                    If m_TimeScale_Date.DayOfWeek = DayOfWeek.Sunday Then
                        aDate = m_TimeScale_Date.AddDays(-6)
                    Else
                        aDate = m_TimeScale_Date.AddDays(-(m_TimeScale_Date.DayOfWeek - 1))
                    End If
                    Return aDate.AddDays(6)
                Case ChartAxes.AxisXType.WorkWeek
                    Dim aDate As DateTime
                    If m_TimeScale_Date.DayOfWeek = DayOfWeek.Sunday Then
                        aDate = m_TimeScale_Date.AddDays(-6)
                    Else
                        aDate = m_TimeScale_Date.AddDays(-(m_TimeScale_Date.DayOfWeek - 1))
                    End If
                    ' A work week ends 4 days after Monday, on Friday.
                    Return aDate.AddDays(4)

            End Select
        End If
        Return New DateTime()
    End Function

#End Region

#Region "Refresh data"
    Public Overrides Sub OnRefreshData()
        MyBase.OnRefreshData()
        ' The host hears of the refresh first, with the current filter, before the chart reloads
        ' its series.
        RaiseFilterData()

        RefreshChartData(m_IsIntegrated)
    End Sub

    Public Sub RefreshChartData(ByVal IsIntergrated As Boolean)

        ' Does nothing before the first layout, since OnLayout performs the same load.
        If Not m_InitingLayout Then
            LoadSeriesData()
            CheckData()
            LoadAxesData()

            ' The toolbar to refresh depends on whether the caller passes the integrated flag.
            Dim aToolBar As ToolBar = m_TB
            If IsIntergrated Then
                aToolBar = m_TB_Integrated
            End If

            ' Update the toolbar
            RefreshToolbar(aToolBar)
            UpdateToolbar()

            ' Layout and nodes come last, after the axes and toolbar reflect the new data.
            InitLayout()
            CreateSerieNodes()
        End If
    End Sub

#End Region

#Region "Serie Management"

    Public Function CreateSeries(ByVal Name As String, ByVal Type As ChartRender.ChartType, Optional ByVal SQLQuery As String = "") As ChartSeries.Serie
        ' A name that is already used returns Nothing, so names are unique in the chart.
        Try
            For Each SerieInList As ChartSeries.Serie In Me.m_Series.SerieList()
                If SerieInList.SerieName.Equals(Name) Then
                    Return Nothing
                End If
            Next

            ' The caption is the translation of the name used as a caption key.
            Dim CaptionName As String = GetCaptionByKey(Name)
            Dim aSerie As ChartSeries.Serie = New ChartSeries.Serie(Name)
            aSerie.SerieCaptionName = CaptionName
            aSerie.Type = Type
            ' With no SQL the caller must fill the series' DataTable before the next load.
            aSerie.SQLSelect = SQLQuery
            aSerie.Visible = True
            m_Series.Add(aSerie)

            Return aSerie
        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
            Return Nothing
        End Try
    End Function

    Public Sub ClearSeries()
        ' Removes all series; the chart shows the change only after the next data refresh.
        m_Series.ClearSeries()
    End Sub

    Private Sub SetMultiAxis()
        ' One series with more than one category column is enough to set the flag.
        For Each aSerie As ChartSeries.Serie In Me.m_Series.SerieList()
            If aSerie.ColumnCategoryAxis.Count() > 1 Then
                m_IsMultiXAxis = True
                Exit Sub
            End If
        Next

        m_IsMultiXAxis = False
    End Sub

    Private Function CalculatePriorityOffset(ByVal PriorityRender As ChartRender.ChartType, ByVal SerieType As ChartRender.ChartType) As Single
        ' Lines and areas drawn over a bar or stacked-bar priority shift by half a node length.
        ' Example: a NodeLength of 40 gives 20; every other pair gives 0.
        If (SerieType = ChartRender.ChartType.Line Or SerieType = ChartRender.ChartType.Area) AndAlso (PriorityRender = ChartRender.ChartType.Bar Or PriorityRender = ChartRender.ChartType.StackedBar) Then
            Return Me.m_Axes.GetXAxis().NodeLength / 2
        End If
        Return 0
    End Function

    Private Function IsDefaultSkin() As Boolean
        ' The skin is recognised by its type name containing the default skin's name, ignoring
        ' case.
        Return InStr(Me.Skin.ControlSkin.ToString(), "BW2DefaultSkin", CompareMethod.Text) > 0
    End Function

    ''' <summary>
    ''' Tries the series after the current one, wrapping around, and returns the first whose hit
    ''' test matches. With no match the loop ends back on the current index, or after the last
    ''' series when none is selected (-1), so the selection stays. Example: with 3 series and
    ''' index 1 selected, it tries 2, 0, then 1.
    ''' </summary>
    Private Function GetSelectedSerieIndex(ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim iSerie As Integer
        Dim iResultSerie As Integer

        iSerie = m_SerieSelectedIndex

        Do
            If iSerie >= m_Series.Count() - 1 Then
                iSerie = 0
            Else
                iSerie = iSerie + 1
            End If
            iResultSerie = m_Series.IsContains(X, Y, Me.m_Axes.GetYAxis(), iSerie)

            If (iResultSerie > -1) Then
                Return iResultSerie
            End If
        Loop Until (iSerie = m_SerieSelectedIndex) OrElse (m_SerieSelectedIndex = -1 AndAlso iSerie >= m_Series.Count() - 1)

        Return m_SerieSelectedIndex
    End Function

    Private Sub SetSelectedSerieIndex()
        Dim aSerie As ChartSeries.Serie

        ' With no selected series the index becomes -1, which GetSelectedSerieIndex treats as
        ' "start before the first series".
        aSerie = m_Series.GetSelectedSerie()

        If Not aSerie Is Nothing Then
            m_SerieSelectedIndex = m_Series.IndexOf(aSerie.SerieName)

        Else
            m_SerieSelectedIndex = -1
        End If
    End Sub

#End Region

#Region "ToolTipText"

    Private Function GetSerieNodeByPosition(ByVal x As Integer, ByVal y As Integer, ByRef SeriePos As Integer, ByRef SerieType As ChartRender.ChartType) As ChartSeries.SerieNode
        ' Returns the node under the pointer from the first series, in order, that has a hit, and
        ' reports that series' position and type ByRef.
        Dim theSerieNode As ChartSeries.SerieNode = Nothing

        For i As Int32 = 0 To m_Series.Count() - 1
            Dim aSerie As ChartSeries.Serie = Me.m_Series(i)

            ' If there are no nodes then continue in the loop
            If aSerie.Count() = 0 Then
                Continue For
            End If

            ' Pie and donut series test against their own CircleAxis, bars against the X axis;
            ' line and area series are not hit-tested.
            Select Case aSerie.Type
                Case ChartRender.ChartType.Donut, ChartRender.ChartType.Pie
                    theSerieNode = aSerie.GetSerieNodeByPosition(x, y, Me.m_Series(i).CircleAxis.Position)
                Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                    theSerieNode = aSerie.GetSerieNodeByPosition(x, y, Me.m_Axes.GetXAxis().Position)
            End Select

            ' A node with a Value counts as a hit and ends the search.
            If Not theSerieNode.Value Is Nothing Then
                SerieType = aSerie.Type
                SeriePos = i
                Exit For
            End If
        Next

        Return theSerieNode
    End Function

    Private Function GetToolTipText(ByVal SeriePos As Integer, ByVal SerieType As ChartRender.ChartType, ByVal Node As ChartSeries.SerieNode) As String
        ' Builds "value (legend, category)". Example: 12.5 in legend North at category Q1 gives
        ' "12.5 (North, Q1)" in the data column's value format.
        Dim Result As String = ""
        Dim aSerie As ChartSeries.Serie = Me.m_Series(SeriePos)
        ' Series without legends show the translated "empty" caption in place of a legend.
        Dim LegendValue As String = Me.GetCaptionByKey("empty")

        If (aSerie.Legend.Count() > 0) Then
            LegendValue = GetTranslatedText(Me.m_Series(SeriePos).Legend.GetLegend(Node.LegendIndex).Caption)
        End If

        Select Case SerieType
            Case ChartRender.ChartType.Area, ChartRender.ChartType.Bar, ChartRender.ChartType.Line, ChartRender.ChartType.StackedBar
                Result = Format(Node.Value, aSerie.ColumnData.ValueFormat) & " (" & LegendValue & ", " & Me.m_Axes.GetXAxis.GetCaptionValue(Node.CategoryIndex, True) & ")"

                ' The category text comes from FormatAxisTextValue on the shared X axis.
                Result = Format(Node.Value, aSerie.ColumnData.ValueFormat) & " (" & LegendValue & ", " & Me.FormatAxisTextValue(Me.m_Axes.GetXAxis, Node.CategoryIndex) & ")"

            ' Pie and donut categories come from the series' own CircleAxis.
            Case ChartRender.ChartType.Donut, ChartRender.ChartType.Pie
                Result = Format(Node.Value, Me.m_Series(SeriePos).ColumnData.ValueFormat) & " (" & LegendValue & ", " & Me.FormatAxisTextValue(Me.m_Series(SeriePos).CircleAxis, Node.CategoryIndex) & ")"
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Sets the selection flag and then makes the toolbar show the new series.
    ''' </summary>
    Private Sub SelectSerie(ByVal SerieName As String)

        ' Redraw the serie and the legend
        SetSelectedSerie(SerieName)

        ' Redraw the toolbar
        UpdateToolbar()

    End Sub
#End Region

#Region "Double Click Event"

    Private Sub SetSelectedSerie(ByVal Key As String)
        ' Clears the Selected flag of each series it passes and sets it on the first series whose
        ' name matches, then stops.
        For i As Int32 = 0 To m_Series.Count() - 1
            Dim aSerie As ChartSeries.Serie = m_Series(i)

            If aSerie.Selected Then
                aSerie.Selected = False
            End If

            If aSerie.SerieName.Equals(Key) Then
                aSerie.Selected = True
                Exit Sub
            End If
        Next
    End Sub

    Private Function InitNodeDblClickEvent(ByVal SeriePos As Integer, ByVal SerieNode As ChartSeries.SerieNode) As SerieNodeDoubleClick
        ' Packs the node's category keys, legend keys and value for the SerieNodeDoubleClick
        ' event.
        Dim ArgumentType As SerieNodeDoubleClick = New SerieNodeDoubleClick()

        ' A position beyond the number of series returns Nothing.
        If SeriePos > Me.m_Series.Count() Then Return Nothing
        Dim theSerie As ChartSeries.Serie = Me.m_Series(SeriePos)
        Dim theNode As New ChartAxes.Node()

        ' Calculate the position of the main axis node
        Dim theNodeValue As New ArrayList

        ' Bars, lines and areas look up their category on the shared X axis; pie and donut use
        ' their own CircleAxis.
        If theSerie.Type = ChartRender.ChartType.Bar OrElse theSerie.Type = ChartRender.ChartType.StackedBar OrElse theSerie.Type = ChartRender.ChartType.Line OrElse theSerie.Type = ChartRender.ChartType.Area Then
            theNode = Me.m_Axes.GetXAxis()(SerieNode.CategoryIndex)

        ElseIf theSerie.Type = ChartRender.ChartType.Pie OrElse theSerie.Type = ChartRender.ChartType.Donut Then
            theNode = theSerie.CircleAxis()(SerieNode.CategoryIndex)
        End If

        If (Not theNode.Keys Is Nothing) Then
            Dim keysNode As ArrayList = CType(theNode.Keys, ArrayList)
            ' from right to left - higher to lower level
            For i As Int32 = keysNode.Count - 1 To 0 Step -1
                ' Keys are copied from last to first, so CategoryValues lists the highest level
                ' first.
                theNodeValue.Add(keysNode.Item(i))
            Next
        End If

        ArgumentType.CategoryValues = theNodeValue

        ' Calculate the serie node (legend) value
        Dim legendValue As New ArrayList
        Dim legendNode As ChartLegend.Legend
        ' Legend keys are copied in stored order.
        legendNode = theSerie.Legend.GetLegend(SerieNode.LegendIndex)

        If (Not (legendNode.Keys Is Nothing)) Then
            Dim keysLegend As ArrayList = legendNode.Keys
            For Each keyLegend In keysLegend
                legendValue.Add(keyLegend)
            Next
        End If

        ArgumentType.LegendValues = legendValue

        ArgumentType.Value = SerieNode.Value
        Return ArgumentType
    End Function

    Private Function FormatAxisTextValue(ByVal Axis As ChartAxes.Axis, ByVal NodeIndex As Int32) As String
        ' Joins one text per category level with single spaces. Example: values [3, North] with
        ' formats ["month", ""] give the month name for 3, a space, then North.
        Dim sb As New StringBuilder()
        ' A node's value is a list with one entry per category level, in the same order as the
        ' axis text formats.
        Dim arrlist As ArrayList = CType(Axis.Node(NodeIndex).Value, ArrayList)

        For i As Int32 = 0 To arrlist.Count - 1
            Dim aTextValue As String = ""
            Dim aValue As Object = arrlist.Item(i)

            ' On a Normal axis each level uses its own format; time-scale axes use fixed texts per
            ' scale type.
            Select Case Axis.TimeScaleType
                Case ChartAxes.AxisXType.Normal
                    Dim aFormat As String
                    aFormat = Axis.TextFormat.Item(i).ToString()
                    ' A "month" format turns 1 to 12 into the month name in the current culture;
                    ' the year 2000 only completes the date, and other numbers give an empty text.
                    If String.Equals(aFormat, "month", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim month As Int32 = CInt(aValue)
                        If (month >= 1 AndAlso month <= 12) Then
                            aTextValue = (New DateTime(2000, month, 1)).ToString("MMMM")
                        End If
                    ElseIf InStr(aFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture), "weekday", CompareMethod.Text) > 0 Or InStr(aFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture), "week", CompareMethod.Text) > 0 Or InStr(aFormat.ToLower(System.Globalization.CultureInfo.InvariantCulture), "quarter", CompareMethod.Text) > 0 Then
                        ' Week, weekday and quarter formats have their keyword translated first;
                        ' numeric values are formatted as Double.
                        Dim strFormat As String = GetTranslatedText(aFormat)
                        Dim aDoubleValue As Double = 0
                        If Double.TryParse(aValue.ToString(), aDoubleValue) Then
                            aTextValue = Format(aDoubleValue, strFormat)
                        Else
                            aTextValue = Format(aValue, strFormat)
                        End If
                    Else
                        aTextValue = Format(aValue, aFormat)
                    End If
                ' Day and Month scales show the day of the month.
                Case ChartAxes.AxisXType.Day, ChartAxes.AxisXType.Month
                    aTextValue = CStr(CDate(aValue).Day)
                Case ChartAxes.AxisXType.Week, ChartAxes.AxisXType.WorkWeek
                    aTextValue = Format(aValue, Axis.TextFormat.Item(i).ToString())
                ' The Year scale shows the month name.
                Case ChartAxes.AxisXType.Year
                    aTextValue = MonthName(CDate(aValue).Month)
            End Select

            sb.Append(aTextValue)

            ' The separator goes only between levels, never after the last.
            If i < arrlist.Count - 1 Then
                sb.Append(" ")
            End If
        Next

        Return sb.ToString()
    End Function

#End Region

#Region "Merge for PDF"

    Private Function GetTranslatedText(ByVal Text As String) As String
        ' Only the first matching keyword is replaced, checked in this order. "weekday" comes
        ' before "week" because it contains it. The returned text is lowercased; text without a
        ' keyword is returned unchanged.
        If InStr(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "weekday", CompareMethod.Binary) > 0 Then
            Return Replace(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "weekday", Me.GetCaptionByKey("Weekday"), 1, -1, CompareMethod.Binary)
        ElseIf InStr(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "week", CompareMethod.Binary) > 0 Then
            Return Replace(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "week", Me.GetCaptionByKey("Week"), 1, -1, CompareMethod.Binary)
        ElseIf InStr(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "quarter", CompareMethod.Binary) > 0 Then
            Return Replace(Text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "quarter", Me.GetCaptionByKey("Quarter"), 1, -1, CompareMethod.Binary)
        End If
        Return Text
    End Function

    Private Sub ResizeFilterToolbar()

        If Not (m_FilterTB Is Nothing) AndAlso m_FilterTB.Visible Then
            ' Placed 1 pixel below the main toolbar, full width, with the height the bar needs to
            ' wrap its filters.
            m_FilterTB.Rect = New Rectangle(0, m_TB.Size.Height + 1, Me.Size.Width, m_FilterTB.CalculateHeight(Me.Size.Width))
        End If

    End Sub

#End Region

#Region "Implement IFilterable"
    ''' <summary>
    ''' Each event class below asks the host for one filter setting; the IFilterable functions raise
    ''' it and read the answer only when the host set Handled.
    ''' </summary>
    Public Class OnFilterIDColumn
        Inherits Forms.ControlEventArg

        Public Sub New()
            MyBase.New("OnFilterIDColumn")
        End Sub

        Public Property FilterIDColumn() As String
            Get
                Return Me.Argument("FilterIDColumn")
            End Get
            Set(ByVal Value As String)
                Me.Argument("FilterIDColumn") = Value
            End Set
        End Property
    End Class

    Public Class OnFilterKeys
        Inherits Forms.ControlEventArg

        Public Sub New()
            MyBase.New("OnFilterKeys")
        End Sub

        Public Property FilterKeys() As String
            Get
                Return Me.Argument("FilterKeys")
            End Get
            Set(ByVal Value As String)
                Me.Argument("FilterKeys") = Value
            End Set
        End Property
    End Class

    Public Class OnFilterWizardKey
        Inherits Forms.ControlEventArg

        Public Sub New()
            MyBase.New("OnFilterWizardKey")
        End Sub

        Public Property FilterWizardKey() As String
            Get
                Return Me.Argument("FilterWizardKey")
            End Get
            Set(ByVal Value As String)
                Me.Argument("FilterWizardKey") = Value
            End Set
        End Property
    End Class

    Public Class OnFilterMatching
        Inherits Forms.ControlEventArg

        Public Sub New()
            MyBase.New("OnFilterMatching")
        End Sub

        Public Property IsFilterMatching() As Boolean
            Get
                Return Me.Argument("IsFilterMatching")
            End Get
            Set(ByVal Value As Boolean)
                Me.Argument("IsFilterMatching") = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored under the argument key "sKey".
        ''' </summary>
        Public Property Key() As String
            Get
                Return Me.Argument("sKey")
            End Get
            Set(ByVal Value As String)
                Me.Argument("sKey") = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' With no handler answering, the function returns Nothing.
    ''' </summary>
    Public Function IDColumn() As String Implements IFilterable.IDColumn
        Dim arg As New OnFilterIDColumn()
        Container.RaiseControlEvent(Me, arg)
        If (arg.Handled) Then
            Return arg.FilterIDColumn
        End If
    End Function

    Public Function FilterKeys() As String Implements IFilterable.FilterKeys
        Dim arg As New OnFilterKeys()
        Container.RaiseControlEvent(Me, arg)
        If (arg.Handled) Then
            Return arg.FilterKeys
        End If
    End Function

    Public Function FilterWizardConfigurationKey() As String Implements IFilterable.FilterWizardConfigurationKey
        Dim arg As New OnFilterWizardKey()
        Container.RaiseControlEvent(Me, arg)
        If (arg.Handled) Then
            Return arg.FilterWizardKey
        End If
    End Function

    ''' <summary>
    ''' An unhandled request matches an empty key and returns False for any other key.
    ''' </summary>
    Public Function IsMatching(ByVal Key As String) As Boolean Implements IFilterable.IsMatching
        Dim arg As New OnFilterMatching()
        arg.Key = Key
        Container.RaiseControlEvent(Me, arg)
        If (arg.Handled) Then
            Return arg.IsFilterMatching
        ElseIf Key = "" Then
            Return True
        End If
    End Function

#End Region

#Region "Raised events"
    ''' <summary>
    ''' Tells the host the filter changed. A handler error is shown as a balloon, with the details
    ''' only for solution developers, then logged and raised again with the translated message.
    ''' </summary>
    Private Sub RaiseFilterData()

        Dim arg As New RefreshingData()
        arg.Filters = m_FilterSQL
        Try
            Container.RaiseControlEvent(Me, arg)

        Catch ex As Exception
            Dim errorMessage As String = GetCaptionByKey("GridCouldNotLoadData")

            ' The inner Try makes sure the original error is logged even if showing the balloon
            ' fails.
            Try
                If Me.IsUserSolutionDeveloper = True Then
                    BalloonBox(errorMessage & ": " & ex.Message, m_txtTitleBW2Notification)
                Else
                    BalloonBox(errorMessage, m_txtTitleBW2Notification)
                End If
                m_Portal.Trace.Log(ex, Me)
            Catch
                m_Portal.Trace.Log(ex, Me)
            End Try


            ' The new exception keeps only the message; callers such as OnRefreshData stop before
            ' reloading the chart.
            Throw (New Exception(errorMessage & ": " & ex.Message))
        End Try

    End Sub

#End Region

#Region "FilterToolbar"

    Private Sub m_FilterTB_SelectedFilterChanged(ByVal tb As FilterToolbar) Handles m_FilterTB.SelectedFilterChanged
        ' No selected filter gives an empty SQL filter.
        If tb.SelectedFilters.Count > 0 Then
            m_FilterSQL = (tb.SelectedFiltersSQL())
        Else
            m_FilterSQL = ""
        End If
        ' The host hears first, then the chart reloads and repaints with the new filter.
        RaiseFilterData()
        Me.RefreshChartData(m_IsIntegrated)
        Me.Refresh()

    End Sub

    Private Sub m_FilterTB_VisibilityChanged(ByVal tb As FilterToolbar, ByVal Visible As Boolean) Handles m_FilterTB.VisibilityChanged

        ' Flips the bar's Visible flag and lays the areas out again, since the main area shifts
        ' with the bar.
        m_FilterTB.visible = Not m_FilterTB.visible
        InitLayout()
        CreateSerieNodes()
        Me.Refresh()

    End Sub

#End Region

#Region "Copy Chart to Clipboard"

    ''' <summary>
    ''' Copies the main area out of the drawn frame into a new 32-bit bitmap filled with the back
    ''' colour first. Negative positions clamp to 0 and empty sizes to 1, so the Bitmap constructor
    ''' always gets a positive size.
    ''' </summary>
    Private Sub SaveIntetnalImage(ByVal Draw As Forms.Drawing)
        Dim aLeft As Int32 = CInt(Me.m_MainArea.Position.X)
        Dim aTop As Int32 = CInt(Me.m_MainArea.Position.Y)
        Dim aWidth As Int32 = CInt(Me.m_MainArea.Size.Width)
        Dim aHeight As Int32 = CInt(Me.m_MainArea.Size.Height)

        If aLeft < 0 Then aLeft = 0
        If aTop < 0 Then aTop = 0
        If aWidth <= 0 Then aWidth = 1
        If aHeight <= 0 Then aHeight = 1

        ' A new bitmap is made on each paint and replaces the previous one in m_Bitmap.
        m_Bitmap = New Bitmap(aWidth, aHeight, System.Drawing.Imaging.PixelFormat.Format32bppRgb)

        Dim destRect As New Rectangle(0, 0, aWidth, aHeight)

        Dim g As Graphics = Graphics.FromImage(m_Bitmap)

        g.FillRectangle(New SolidBrush(Me.BackColor), destRect)

        ' The source rectangle is the main area in frame coordinates, and the target starts at
        ' 0,0.
        g.DrawImage(Draw.GetBitmap(), destRect, New Rectangle(aLeft, aTop, aWidth, aHeight), GraphicsUnit.Pixel)
    End Sub

    Private Sub Copy2Clipboard()
        Try
            ' True keeps the image on the clipboard after the application exits; each listed
            ' failure is only logged.
            System.Windows.Forms.Clipboard.SetDataObject(m_Bitmap, True)
        Catch ex As System.Runtime.InteropServices.ExternalException
            ' OpenClipboard Failed
            m_Portal.Trace.Log(ex, Me)
        Catch ex As System.Threading.ThreadStateException
            ' The clipboard can only be placed on a thread with ApartmentState.STA
            m_Portal.Trace.Log(ex, Me)
        Catch ex As System.ArgumentNullException
            ' The clipboard cannot be placed into a NULL object.
            m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last painted snapshot, which is Nothing before the first paint.
    ''' </summary>
    Public Function GetChartAsBitmap() As Bitmap
        Return m_Bitmap
    End Function

#End Region

#Region "Excel Export"

    ''' <summary>
    ''' Exports the current data to a new workbook and adds a chart over it. Data goes on a sheet
    ''' named Data, plotted by rows, or by columns when there are several category levels. Series
    ''' types and colours follow the chart on screen.
    ''' </summary>
    Private Sub ExcelExport()
        ' First check if office is installed
        If (OfficeIntegration.Excel.Application.ExcelInstalled = False) Then
            BalloonBox(OfficeIntegration.Utilities.GetApplicationNotInstalledCaption(m_Portal, "Excel"), m_txtTitleBW2Notification)
            Exit Sub
        End If


        Dim wb As OfficeIntegration.Excel.Workbook
        Dim sheet As OfficeIntegration.Excel.Workbook.Sheet

        ' An empty chart is reported and logged instead of exporting.
        If Not m_HasData Then
            Dim err As String = m_Item.GetCaptionByKey("BW2ExcelIsEmpty")
            m_Portal.Trace.Log(New Exception(err), Me)
            BalloonBox(err, m_txtTitleBW2Notification)
            Exit Sub
        End If


        Try
            wb = New OfficeIntegration.Excel.Workbook(m_Portal)
            sheet = wb.GetSheet(1)


            sheet.Name = "Data"
            ' The row and column headers are the main X axis values merged with those of pie and
            ' donut series.
            ExcelSetData(sheet, IntegrateAllXAxis(), Not m_IsMultiXAxis)

            Dim chart As OfficeIntegration.Excel.Chart
            chart = wb.Application.AddChart()
            chart.InsertChart("Chart")

            Dim plotBy As OfficeIntegration.Excel.Chart.PlotBy
            plotBy = OfficeIntegration.Excel.Chart.PlotBy.Rows
            ' Several category levels are written as one row each, so Excel plots by columns.
            If (Me.m_IsMultiXAxis) Then
                plotBy = OfficeIntegration.Excel.Chart.PlotBy.Columns
            End If

            chart.SetData(sheet, plotBy)

            ' The code 2 sent for the category axis's CategoryType is taken from the existing
            ' comment; it is passed through unchanged.
            With wb.InnerWorkbook
                ' Set the X-Axis to category
                .ActiveChart.Axes(1, 1).CategoryType = 2

                ' Setting the chart series, colors and types
                ExcelSetSerieChartType(.Charts.Item(1))

            End With

            ' Excel is shown to the user only after the data and chart are complete.
            wb.Application.Show()

        Catch ex As Exception
            ' On failure the workbook is closed without saving before the message is shown;
            ' CloseExcel checks for Nothing, so a failure before the workbook exists is also
            ' covered.
            CloseExcel(False, wb, sheet)
            Dim err As String = m_Item.GetCaptionByKey("BW2ExcelExportFailed")
            BalloonBox(err & vbCrLf & ex.Message, m_txtTitleBW2Notification)
        Finally
            ' Runs on success too, releasing the references while Excel stays open.
            CloseExcel(True, wb, sheet)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the header cells and hands each series its first free row or column. In row mode X
    ''' values fill row 1 from column 2 and series start at row 2; in column mode category values
    ''' fill the rows from row 2 and series start after the category columns.
    ''' </summary>
    Private Sub ExcelSetData(ByVal Sheet As OfficeIntegration.Excel.Workbook.Sheet, ByVal XAxisValues As ArrayList, Optional ByVal IsPlotRow As Boolean = True)
        Dim currentIndex As Int32 = 0
        Dim validSeries As ArrayList = m_Series.GetVisibleSeries()

        currentIndex = 0

        ' Set X Values
        If IsPlotRow Then
            ' Set x axis values
            Dim j As Int32 = 2 ' 2 Line for the serie name
            ' Only the first level of each X value is written as a column header.
            For Each XValues As ArrayList In XAxisValues
                Sheet.Value(1, j) = ExcelToString(XValues.Item(0))
                j = j + 1
            Next

            ' Set new currentIndex
            currentIndex = 2
        Else

            Dim i As Int32 = 2

            ' Example: two category levels fill columns 1 and 2 of each row, so series start at
            ' column 3.
            For Each XValues As ArrayList In XAxisValues

                For k As Int32 = 0 To XValues.Count - 1
                    Sheet.Value(i, k + 1) = ExcelToString(XValues.Item(k))
                Next

                i = i + 1
                currentIndex = XValues.Count + 1
            Next

            ' Column headers are the category captions of the first series; m_HasData guarantees
            ' at least one series exists here.
            For j As Int32 = 0 To m_Series(0).ColumnCategoryAxis.Count - 1
                Dim theCol As ChartSeries.Column = m_Series(0).ColumnCategoryAxis.Item(j)
                Sheet.Text(1, j + 1) = theCol.Caption
            Next

        End If

        ' StartIndex is passed ByRef, so each series starts where the previous one ended.
        For Each aSerie As ChartSeries.Serie In m_Series.SerieList()
            ExcelSetSerieData(Sheet, XAxisValues, aSerie, currentIndex, IsPlotRow)
        Next
    End Sub

    ''' <summary>
    ''' Writes one row (or column) per legend entry of the series, each value at the position of its
    ''' X value plus 2, then the entry names and zeros in empty cells. Pie series write only their
    ''' first legend entry.
    ''' </summary>
    Private Sub ExcelSetSerieData(ByVal Sheet As OfficeIntegration.Excel.Workbook.Sheet, ByVal XAxisValues As ArrayList, ByVal Serie As ChartSeries.Serie, ByRef StartIndex As Int32, Optional ByVal IsPlotRow As Boolean = True)
        Dim iLength As Integer

        If IsPlotRow Then
            ' Set serie values
            Dim sIndex As Int32 = StartIndex
            ' Each node goes to row StartIndex plus its legend index.
            For Each i As ChartSeries.SerieNode In Serie.Nodes
                Dim NodeValue As Double = CDbl(i.Value)
                Dim Value As Object

                ' Non-pie nodes are always written; pie nodes only for legend 0, matching the
                ' single pie row.
                If Not (Serie.Type = ChartRender.ChartType.Pie) OrElse Not (i.LegendIndex > 0) Then
                    If (Serie.Type = ChartRender.ChartType.Pie Or Serie.Type = ChartRender.ChartType.Donut) Then
                        Value = Serie.CircleAxis.Node(i.CategoryIndex).Value
                    Else
                        Value = Me.m_Axes.GetXAxis.Node(i.CategoryIndex).Value
                    End If

                    ' The column is the node's position in XAxisValues plus 2, since column 1
                    ' holds the series names.
                    Sheet.Value(sIndex + i.LegendIndex, Me.GetIndexXAxisValues(Value, XAxisValues) + 2) = NodeValue.ToString
                End If
            Next

            Dim currentIndex As Int32 = Serie.Legend.Count() - 1
            ' Pie series get one named row; other series one row per legend entry.
            If Serie.Type = ChartRender.ChartType.Pie Then currentIndex = 0

            ' Names read "series - legend caption" in column 1.
            For i As Int32 = 0 To currentIndex
                Dim theLegend As ChartLegend.Legend = Serie.Legend.GetLegend(i)

                ' Set serie name
                Sheet.Text(StartIndex + i, 1) = Serie.SerieName & " - " & theLegend.Caption.ToString()

                ' setting empty cell to "0" to avoid mistake in excel calculation
                For iLength = 1 To XAxisValues.Count
                    If (Sheet.Value(sIndex + i, iLength).Equals("")) Then
                        Sheet.Value(sIndex + i, iLength) = "0"
                    End If

                Next
            Next

            ' Example: StartIndex 2 with 3 legend entries uses rows 2 to 4, and the next series
            ' starts at 5; a pie series uses only one.
            If Serie.Type = ChartRender.ChartType.Pie Then
                StartIndex = StartIndex + 1
            Else
                StartIndex = StartIndex + Serie.Legend.Count()
            End If
        Else
            ' Set serie values
            Dim sIndex As Int32 = StartIndex
            ' Column mode mirrors the row mode with rows and columns swapped.
            For Each i As ChartSeries.SerieNode In Serie.Nodes
                Dim NodeValue As Double = CDbl(i.Value)
                Dim Value As Object

                If Not (Serie.Type = ChartRender.ChartType.Pie) OrElse Not (i.LegendIndex > 0) Then
                    If (Serie.Type = ChartRender.ChartType.Pie Or Serie.Type = ChartRender.ChartType.Donut) Then
                        Value = Serie.CircleAxis.Node(i.CategoryIndex).Value
                    Else
                        Value = Me.m_Axes.GetXAxis.Node(i.CategoryIndex).Value
                    End If
                    ' The row is the node's X position plus 2, below the header row; the column is
                    ' StartIndex plus the legend index.
                    Sheet.Value(Me.GetIndexXAxisValues(Value, XAxisValues) + 2, (sIndex + i.LegendIndex)) = NodeValue.ToString
                End If
            Next

            Dim currentIndex As Int32 = Serie.Legend.Count() - 1
            If Serie.Type = ChartRender.ChartType.Pie Then currentIndex = 0

            For i As Int32 = 0 To currentIndex
                Dim theLegend As ChartLegend.Legend = Serie.Legend.GetLegend(i)

                ' Set serie name
                Sheet.Text(1, StartIndex + i) = Serie.SerieName & " - " & theLegend.Caption.ToString()

                ' setting empty cell to "0" to avoid mistake in excel calculation
                For iLength = 1 To XAxisValues.Count
                    If (Sheet.Value(iLength, StartIndex + i).Equals("")) Then
                        Sheet.Value(iLength, StartIndex + i) = "0"
                    End If

                Next
            Next

            If Serie.Type = ChartRender.ChartType.Pie Then
                StartIndex = StartIndex + 1
            Else
                StartIndex = StartIndex + Serie.Legend.Count()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the workbook's chart series in the same order the sheet rows were written, from 1, and
    ''' sets each one's type and colours to match the screen.
    ''' </summary>
    Private Sub ExcelSetSerieChartType(ByVal Chart As Object)
        Dim aColor As ArrayList
        Dim iChartSerieIndex As Int32 = 1

        For Each aSerie As ChartSeries.Serie In m_Series.SerieList()
            Dim ChartSerie As Object

            ' Colour list for the series' palette, also used for the non-pie legend entries.
            aColor = m_Render.GetColors(aSerie, 0)

            ' Non-pie series take one chart series per legend entry.
            For i As Int32 = 0 To aSerie.Legend.Count() - 1
                ChartSerie = Chart.SeriesCollection(iChartSerieIndex)

                ChartSerie.ChartType = Me.GetChartType(aSerie.Type)

                ' A pie series has one chart series; each slice gets its own colour, recomputed
                ' for the number of nodes, and the loop leaves after that single series.
                If (aSerie.Type = ChartRender.ChartType.Pie) Then
                    ' Pie
                    Dim iNodeCount As Int32 = aSerie.CountNodesByLengend(i)

                    ' Recalculating the color array to fit the node count
                    aColor = m_Render.GetColors(aSerie, iNodeCount)

                    For j As Int32 = 0 To iNodeCount - 1
                        Me.SetPointsColor(ChartSerie, aColor(j Mod aColor.Count), j)
                    Next

                    iChartSerieIndex = iChartSerieIndex + 1
                    Exit For
                Else
                    ' Line, area, bar or stackedbar
                    Dim aBackColor As Color = aColor.Item(i Mod aColor.Count)

                    ' Example: with 5 colours, legend index 6 uses colour 1.
                    Me.SetColor(ChartSerie, aBackColor)
                    Me.SetLineProperties(ChartSerie, CInt(aSerie.LineWidth))
                    iChartSerieIndex = iChartSerieIndex + 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Acts only on chart series whose type is 4, the code GetChartType gives for Line. Line width
    ''' maps to a border weight and the marker size is twice that weight. Example: width 7 gives
    ''' weight 2 and marker size 4.
    ''' </summary>
    Private Sub SetLineProperties(ByVal ChartSerie As Object, ByVal Size As Integer)
        ' Check if the chart is a line chart
        If ChartSerie.ChartType = 4 Then
            If Size < 5 Then
                ChartSerie.Border.Weight = 1
            ElseIf Size < 10 Then
                ChartSerie.Border.Weight = 2
            ElseIf Size < 15 Then
                ChartSerie.Border.Weight = -4138
            Else
                ChartSerie.Border.Weight = 4
            End If

            ChartSerie.MarkerStyle = 8
            ChartSerie.MarkerSize = ChartSerie.Border.Weight * 2
        End If
    End Sub

    ''' <summary>
    ''' RGB packs red into the low byte of the colour integer. Type 4 (Line) colours border and
    ''' markers; every other type fills the interior with a solid pattern.
    ''' </summary>
    Private Sub SetColor(ByVal ChartSerie As Object, ByVal Color As System.Drawing.Color)
        ' Check if the chart is a line chart
        If ChartSerie.ChartType = 4 Then
            Dim lineColor As Int32 = RGB(Color.R, Color.G, Color.B)

            ChartSerie.Border.Color = lineColor

            ChartSerie.MarkerBackgroundColor = lineColor
            ChartSerie.MarkerForegroundColor = lineColor
        Else
            ChartSerie.Interior.Color = RGB(Color.R, Color.G, Color.B)
            ChartSerie.Interior.Pattern = 1
        End If
    End Sub

    ''' <summary>
    ''' Only the chart-type codes GetChartType gives for Pie and Donut are coloured point by point;
    ''' the walk stops at the point at position Index, or after 257 points.
    ''' </summary>
    Private Sub SetPointsColor(ByVal ChartSerie As Object, ByVal Color As System.Drawing.Color, ByVal Index As Int32)
        Select Case ChartSerie.ChartType
            Case 5, -4120
                ' For pie charts
                Dim aPoint As Object
                Dim aIndex As Int32 = 0
                For Each aPoint In ChartSerie.Points
                    If aIndex > 256 Then
                        Exit For
                    End If

                    If aIndex = Index Then
                        aPoint.Interior.Color = RGB(Color.R, Color.G, Color.B)
                        aPoint.Interior.Pattern = 1
                        Exit For
                    End If
                    aIndex = aIndex + 1
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Converts a chart type to the numeric code sent to Excel; a type without a code throws.
    ''' </summary>
    Private Function GetChartType(ByVal Type As ChartRender.ChartType) As Int32
        Select Case Type
            Case ChartRender.ChartType.Bar
                Return 51
            Case ChartRender.ChartType.StackedBar
                Return 52
            Case ChartRender.ChartType.Line
                Return 4
            Case ChartRender.ChartType.Area
                Return 1
            Case ChartRender.ChartType.Pie
                Return 5
            Case ChartRender.ChartType.Donut
                Return -4120
            Case Else
                Throw (New Exception("BW2ChartRendererNotSupported"))
        End Select
    End Function

    ''' <summary>
    ''' Returns the first position whose value list compares 0 with Value via CompareValues, or -1
    ''' when none does.
    ''' </summary>
    Private Function GetIndexXAxisValues(ByVal Value As Object, ByVal XAxisValues As ArrayList) As Int32
        For i As Int32 = 0 To XAxisValues.Count - 1
            If Not (Me.CompareValues(XAxisValues.Item(i), Value) = 0) Then
                Continue For
            End If

            Return i
        Next

        Return -1
    End Function


    ''' <summary>
    ''' Dates are written as their date part only; every other value uses its own ToString.
    ''' </summary>
    Private Function ExcelToString(ByVal value As Object) As String
        If value.GetType().Name.Equals("DateTime") Then
            Return CDate(value).Date
        Else
            Return value.ToString
        End If
    End Function

    ''' <summary>
    ''' Starts from the main X axis values and merges in values from the CircleAxis of each visible
    ''' pie or donut series. With no main axis, the first circle series' values are used as the
    ''' list.
    ''' </summary>
    Private Function IntegrateAllXAxis() As ArrayList
        ' ========================================================================
        ' Attention - only works for pie und donut charts no other charts
        ' ========================================================================
        Dim RefAxis As ChartAxes.Axis = Me.m_Axes.GetXAxis
        Dim XAxisValues As New ArrayList
        Dim HasCircle As Boolean

        ' Add main axes also for excel table
        If (Not RefAxis Is Nothing) Then
            ' The main X axis values come first, in axis order.
            For i As Int32 = 0 To RefAxis.CountNodes() - 1
                XAxisValues.Add(RefAxis.Node(i).Value)
            Next
        End If

        ' The merge below runs only when a visible pie or donut series exists.
        HasCircle = False
        ' Check if pie or donut chart available
        For Each i As Int32 In Me.m_Series.GetVisibleSeries
            Dim aSerie As ChartSeries.Serie = Me.m_Series(i)

            ' For Pie or Donut Series
            If aSerie.Type = ChartRender.ChartType.Pie Or aSerie.Type = ChartRender.ChartType.Donut Then
                HasCircle = True
                Exit For
            End If
        Next

        ' For integrated the x Axis  values
        If (HasCircle) Then

            For Each i As Int32 In Me.m_Series.GetVisibleSeries
                Dim aSerie As ChartSeries.Serie = Me.m_Series(i)

                ' For Pie or Donut Serie
                If aSerie.Type = ChartRender.ChartType.Pie Or aSerie.Type = ChartRender.ChartType.Donut Then
                    Dim arrAdditonalData As New ArrayList
                    Dim arrInsertIndex As New ArrayList
                    Dim intInsertLastColIndex As Int32 = 0
                    Dim intInsertIndex As Int32

                    ' Check if data not available in the first X-Axis values list
                    For j As Int32 = 0 To aSerie.CircleAxis.CountNodes - 1
                        ' Each circle node is compared against the list from the last matched
                        ' position onwards.
                        Dim intComp As Int32 = 1

                        If XAxisValues.Count() > 0 Then

                            For a As Int32 = intInsertLastColIndex To XAxisValues.Count - 1
                                intComp = CompareValues(XAxisValues.Item(a), aSerie.CircleAxis.Node(j).Value)

                                ' An element that compares lower records an insertion of the node
                                ' after it; an equal element advances the start position for the
                                ' next node and stops the scan.
                                If intComp < 0 Then
                                    arrInsertIndex.Add(a + 1)
                                    arrAdditonalData.Add(aSerie.CircleAxis.Node(j).Value)
                                ElseIf intComp = 0 Then
                                    intInsertLastColIndex = intInsertLastColIndex + 1
                                    Exit For
                                End If
                            Next
                        Else
                            ' An empty list takes the circle values directly.
                            XAxisValues.Add(aSerie.CircleAxis.Node(j).Value)
                            intInsertLastColIndex = intInsertLastColIndex + 1
                        End If
                    Next

                    ' Insertions are applied afterwards; each earlier insertion shifts the later
                    ' positions by one.
                    intInsertIndex = 0
                    For c As Int32 = 0 To arrAdditonalData.Count - 1
                        XAxisValues.Insert(arrInsertIndex.Item(c) + intInsertIndex, arrAdditonalData.Item(c))
                        intInsertIndex = intInsertIndex + 1
                    Next
                End If
            Next
        End If

        Return XAxisValues
    End Function

    ''' <summary>
    ''' Compares two value lists element by element over the first list's length and returns the
    ''' smallest result, never above 1. Example: [2020, 3] against [2020, 5] gives min(0, -1) = -1.
    ''' </summary>
    Private Function CompareValues(ByVal NodeValueList As ArrayList, ByVal ExternalValueList As ArrayList) As Int32
        Dim iMinResult As Int32 = 1 ' no difference

        For i = 0 To NodeValueList.Count - 1
            Dim intCompDate As Int32 = CompareValue(NodeValueList.Item(i), ExternalValueList.Item(i))

            If (intCompDate < iMinResult) Then
                iMinResult = intCompDate
            End If
        Next

        Return iMinResult
    End Function

    Private Function CompareValue(ByVal Value1 As Object, ByVal Value2 As Object) As Int32

        ' Only compare the same type
        Select Case Value1.GetType().Name
            ' The type is taken from Value1 only. Strings use String.Compare, which is
            ' culture-sensitive and case-sensitive.
            Case "String"
                Return String.Compare(CType(Value1, String), CType(Value2, String))
            Case "DateTime"
                Return DateTime.Compare(CType(Value1, DateTime), CType(Value2, DateTime))
            ' Int16 and Int64 values are converted to Int32 before comparing.
            Case "Int32", "Int16", "Int64"
                Dim first As Int32 = CType(Value1, Int32)
                Dim second As Int32 = CType(Value2, Int32)

                If (first < second) Then Return -1
                If (first = second) Then Return 0
                Return 1
            Case "Double"

                Dim doubleValue1 As Double = CType(Value1, Double)
                Dim doubleValue2 As Double = CType(Value2, Double)

                If (doubleValue1 < doubleValue2) Then Return -1
                If (doubleValue1 = doubleValue2) Then Return 0
                Return 1
            Case "Single"
                Dim first As Single = CType(Value1, Single)
                Dim second As Single = CType(Value2, Single)

                If (first < second) Then
                    Return -1
                ElseIf (first = second) Then
                    Return 0
                Else
                    Return 1
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns the first position in MainList whose list compares lower than ValueList by
    ''' CompareValues, or -1 when there is none.
    ''' </summary>
    Public Function IndexOfGreater(ByVal ValueList As ArrayList, ByVal MainList As ArrayList) As Int32

        For i As Int32 = 0 To MainList.Count - 1
            Dim c1 As ArrayList = CType(MainList(i), ArrayList)
            If (CompareValues(c1, ValueList) < 0) Then
                Return i
            End If
        Next

        Return -1
    End Function


    ''' <summary>
    ''' With Release the references are freed and the workbook stays open for the user; without it
    ''' the workbook is closed unsaved.
    ''' </summary>
    Private Sub CloseExcel(ByVal Release As Boolean, ByVal xlWB As OfficeIntegration.Excel.Workbook, ByVal xlSheet As OfficeIntegration.Excel.Workbook.Sheet)
        If Not xlSheet Is Nothing Then
            xlSheet.Release()
            xlSheet = Nothing
        End If

        If Not xlWB Is Nothing Then
            If (Release) Then
                xlWB.Release()
            Else
                xlWB.Close(False)
            End If
            xlWB = Nothing

        End If
    End Sub

#End Region

#Region "ExternalControlsIntegration"
    ''' <summary>
    ''' True only when a dictionary with at least one control is set.
    ''' </summary>
    Public Function IsExternalControlIntegrationEnabled() As Boolean
        Return (m_ExternalControls IsNot Nothing AndAlso m_ExternalControls.Count > 0)
    End Function


    ''' <summary>
    ''' A selected external control replaces the chart display.
    ''' </summary>
    Public Function IsExternalControlVisible() As Boolean
        Return (Not m_ExternalSelectedControl Is Nothing)
    End Function

    ''' <summary>
    ''' Setting a control hides the previous one. A value not found in ExternalControls, including
    ''' Nothing, returns the display to the chart.
    ''' </summary>
    Public Property ExternalSelectedControl() As Forms.Control
        Get
            Return m_ExternalSelectedControl
        End Get

        Set(ByVal value As Forms.Control)
            Try

                If (Not m_ExternalSelectedControl Is Nothing) Then
                    m_ExternalSelectedControl.Visible = False
                End If

                If Not m_ExternalControls Is Nothing AndAlso m_ExternalControls.ContainsValue(value) Then
                    m_ExternalSelectedControl = value
                Else
                    m_ExternalSelectedControl = Nothing
                End If

                If (Not m_ExternalSelectedControl Is Nothing) Then
                    ' The newly shown control loads its data and is placed over the main area
                    ' before the layout runs.
                    ExternalControlRefreshData()
                End If

                ' Layout, repaint and toolbar state follow every change of selection.
                OnResize(Me.Position, Me.Size)

                Me.InvalidateDisplay()

                RefreshToolbar(m_TB)

            Catch ex As Exception
                m_Portal.Trace.Log(ex, Me)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Setting a new dictionary disposes every control of the old one and hides every new control
    ''' until one is selected.
    ''' </summary>
    Public Property ExternalControls() As Dictionary(Of String, Forms.Control)
        Get
            Return m_ExternalControls
        End Get
        Set(ByVal Value As Dictionary(Of String, Forms.Control))
            DisposeExternalControls()

            m_ExternalControls = Value

            If (Not m_ExternalControls Is Nothing) Then
                For Each aControl As Forms.Control In m_ExternalControls.Values()
                    aControl.Visible = False
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Refreshes the shown control with its repainting held off, places it over the main area and
    ''' makes it visible; the previous IgnoreRefresh value comes back in Finally, even after a
    ''' failure.
    ''' </summary>
    Public Sub ExternalControlRefreshData()
        If (Not m_ExternalSelectedControl Is Nothing) Then
            Dim lOldRefresh As Boolean = m_ExternalSelectedControl.IgnoreRefresh
            Try
                m_ExternalSelectedControl.IgnoreRefresh = True
                Me.m_ExternalSelectedControl.RefreshData()

                m_ExternalSelectedControl.Rect = New Rectangle(m_MainArea.Position.X, m_MainArea.Position.Y, m_MainArea.Size.Width, m_MainArea.Size.Height)
                m_ExternalSelectedControl.Visible = True

            Catch ex As Exception
                m_Portal.Trace.Log(ex, Me)
            Finally
                m_ExternalSelectedControl.IgnoreRefresh = lOldRefresh
            End Try

        End If
    End Sub

    Private Sub DisposeExternalControls()
        ' The selection is cleared before the controls are disposed, so IsExternalControlVisible
        ' is False from this point on.
        m_ExternalSelectedControl = Nothing

        If (Not m_ExternalControls Is Nothing) Then
            For Each aExternalControl As Forms.Control In m_ExternalControls.Values()
                aExternalControl.Dispose()
            Next
            m_ExternalControls = Nothing
        End If
    End Sub

#End Region

#End Region

#Region "Struct"
    ''' <summary>
    ''' Position, size and border of one drawing area. As a structure it is copied on assignment,
    ''' which is why InitLayout hands m_ChartArea to the renderer again after each change.
    ''' </summary>
    Public Structure DrawContainer
        Friend Position As PointF
        Friend Size As SizeF
        Friend BorderStyle As Skinning.BorderStyle
    End Structure
#End Region

End Class
