' Fills the chart's property editor for the selected series and column, builds per-series legend
' entries and fill colors, exports the chart's data and a native chart to an Excel workbook, and
' copies the rendered bitmap to the clipboard. SetSerie and SetSerieColumn push values into the
' edit item with m_IgnorePropertyChange raised for the whole update, and SetSerie finishes by
' refreshing the column section and the toolbar. SetLegendAndColors first measures captions
' through SetLegendMaxInscription, then assigns colors to data rows and rebuilds m_Legend.m_Data,
' whose entries and colors the Excel styling later reads. ExcelExport checks for Excel and data,
' writes the table sheet, adds the chart through ExcelCreateChart, and then either shows the
' workbook or closes it when m_ChartException is set.
Imports OblaTec.BW2Browser.Controls.PerformanceSummary
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.Helper
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel
Imports OblaTec.BW2Global
Imports System.ComponentModel

Namespace Controls
    Partial Public Class Chart
        Inherits Forms.Control
        Implements IFilterableControl

        '------------------------------------------
        '                 VARIABLES                 
        '------------------------------------------

#Region "Variables"

#End Region

        '------------------------------------------
        '              SET / GET / ADD
        '------------------------------------------

#Region "Functions that Set, Add or Get"

        ''' <summary>
        ''' Shows the given column's settings in the editor, or clears every column field when
        ''' Column is Nothing. The fourth argument of EditPropertyChangedInner is True wherever the
        ''' value is Nothing or the field does not apply in the current case, and the last argument
        ''' supplies the dropdown list for list fields.
        ''' </summary>
        Private Sub SetSerieColumn(ByVal EditItem As BusinessItem, ByVal Column As ChartSeries.Serie.Columns.Column)
            Try
                ' Raised before any editor call and cleared in Finally, so it is reset even when
                ' one of the calls throws.
                m_IgnorePropertyChange = True

                ' Stored before the editor is touched, so the selection also becomes Nothing when
                ' no column is passed.
                m_SelectedColumn = Column

                If Column Is Nothing Then
                    EditControlChangedInner(EditItem.Host, "CaptionColumnCaptionKey", False, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartColumnCaptionKey", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartColumnRelatedColumns", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartColumnType", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartColumnTransFormat", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartColumnValueFormat", Nothing, True, Nothing)
                Else
                    EditControlChangedInner(EditItem.Host, "CaptionColumnCaptionKey", True, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartColumnCaptionKey", Column.CaptionKey, False, Nothing)

                    ' A fresh type list is built on each call, which lets the time-scale branch
                    ' below append an entry without affecting later calls.
                    Dim TypeList As ListItems = GetColumnTypeList()

                    ' On a time-scale chart the category column gets the CategoryAxis entry (key
                    ' 2) added to its type list so its current type can be shown, the type field
                    ' is passed True like the inapplicable fields, and both format fields are
                    ' cleared.
                    If m_Style = Chart.Style.TimeScale AndAlso Column.m_Type = ChartSeries.Serie.Columns.Type.CategoryAxis Then
                        TypeList.Add(2, ChartSeries.Serie.Columns.Type.CategoryAxis.ToString)
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnType", Column.m_Type, True, TypeList)
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnTransFormat", Nothing, True, Nothing)
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnValueFormat", Nothing, True, Nothing)

                    ElseIf m_Style = Chart.Style.TimeScale AndAlso Column.m_Type = ChartSeries.Serie.Columns.Type.ValueAxis AndAlso m_TimeScale_Legend_SQL <> "" Then
                        ' A value column on a time-scale chart whose legend comes from
                        ' m_TimeScale_Legend_SQL keeps an editable type with the normal list, but
                        ' both format fields are cleared.
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnType", Column.m_Type, False, TypeList)
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnTransFormat", Nothing, True, Nothing)
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnValueFormat", Nothing, True, Nothing)

                    Else
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnType", Column.m_Type, False, TypeList)
                        ' Only ID columns get a translation format, with a list built from the
                        ' column itself; other columns have the field cleared.
                        If Column.m_IsIDColumn Then
                            EditPropertyChangedInner(EditItem.Properties, "ChartColumnTransFormat", Column.m_TranslationFormat, False, GetTranslationFormatList(Column))
                        Else
                            EditPropertyChangedInner(EditItem.Properties, "ChartColumnTransFormat", Nothing, True, Nothing)
                        End If

                        ' The value-format list is derived from the column, so it differs per
                        ' column data type.
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnValueFormat", Column.m_ValueFormat, False, GetDataTypeFormatList(Column))
                    End If

                    ' Related columns apply to value columns on any style and to category columns
                    ' only on a Normal chart; for example a category column on a TimeScale chart
                    ' clears the field and hides its input.
                    If Column.m_Type = ChartSeries.Serie.Columns.Type.ValueAxis OrElse (Column.m_Type = ChartSeries.Serie.Columns.Type.CategoryAxis AndAlso m_Style = Chart.Style.Normal) Then
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnRelatedColumns", Column.m_RelatedColumns, False, Nothing)
                        EditControlChangedInner(EditItem.Host, "InputChartColumnRelatedColumns", True, True, Nothing)
                    Else
                        EditPropertyChangedInner(EditItem.Properties, "ChartColumnRelatedColumns", Nothing, True, Nothing)
                        EditControlChangedInner(EditItem.Host, "InputChartColumnRelatedColumns", False, False, Nothing)
                    End If
                End If

            Catch ex As Exception
                ' Errors are traced and not rethrown, so the editor may be left partly updated.
                m_Portal.Trace.BW2Trace(ex, Me)
            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Loads a series into the editor: caption, enabled flag and the SQL clause fields, the
        ''' available and selected column lists, then the appearance fields, and finally the column
        ''' section and toolbar. With Serie Nothing every series field is cleared instead.
        ''' </summary>
        Private Sub SetSerie(ByVal EditItem As BusinessItem, ByVal Serie As ChartSeries.Serie)
            Try
                ' Kept raised across all editor calls below and reset in Finally even on error.
                m_IgnorePropertyChange = True

                m_SelectedSerie = Serie

                If Serie Is Nothing Then
                    EditControlChangedInner(EditItem.Host, "CaptionSerieCaptionKey", False, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSerieCaptionKey", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartEnabled", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLSelect", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLWhere", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLGroupBy", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLOrderBy", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLHaving", Nothing, True, Nothing)
                    ' With no series selected both column lists are passed no items.
                    EditControlChangedInner(EditItem.Host, "ListAvailableColumns", True, True, Nothing)
                    EditControlChangedInner(EditItem.Host, "ListSelectedColumns", True, True, Nothing)
                Else
                    EditControlChangedInner(EditItem.Host, "CaptionSerieCaptionKey", True, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSerieCaptionKey", Serie.CaptionKey, False, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartEnabled", Serie.m_Enabled, False, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLSelect", Serie.m_SQLSelect, False, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLWhere", Serie.m_SQLWhere, False, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLGroupBy", Serie.m_SQLGroupBy, False, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLOrderBy", Serie.m_SQLOrderBy, False, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartSQLHaving", Serie.m_SQLHaving, False, Nothing)

                    ' Both lists are switched to MultiSelect before being handed to the host.
                    Dim li As ListItems = Serie.m_ColumnsAvailable.GetList
                    li.Type = ListItems.ListItemsType.MultiSelect
                    EditControlChangedInner(EditItem.Host, "ListAvailableColumns", True, True, li)

                    li = GetSelectedColumnsList(True, Nothing)
                    li.Type = ListItems.ListItemsType.MultiSelect
                    EditControlChangedInner(EditItem.Host, "ListSelectedColumns", True, True, li)
                End If

                ' UseSerie is True when the whole chart or this series is in an error state;
                ' appearance fields are then still filled, but passed with the same flag value
                ' used for inapplicable fields.
                Dim UseSerie As Boolean = m_ChartException OrElse (Serie IsNot Nothing AndAlso Serie.m_ChartException)
                ' Appearance fields are cleared when there is no series, or when the series has no
                ' data and is not in error; a series in error keeps them filled even without data.
                If Serie Is Nothing OrElse (Not Serie.HasData AndAlso Not UseSerie) Then
                    EditPropertyChangedInner(EditItem.Properties, "ChartSerieLegendVisible", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "liChartColorPalette", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartTransparencyValue", Nothing, True, Nothing)

                    EditPropertyChangedInner(EditItem.Properties, "liChartRenderer", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "liChartInscr", Nothing, True, Nothing)
                    EditPropertyChangedInner(EditItem.Properties, "ChartLineWidth", Nothing, True, Nothing)
                    EditControlChangedInner(EditItem.Host, "ChartSeriesLineWidth", False, False, Nothing)
                Else
                    SerieLegendVisibilityChanged(EditItem, Serie.RenderHint.Renderer.m_Type, Serie.m_Legend.m_Visible, Serie.HasLegend, UseSerie)

                    ' The palette enum is passed as Integer because the dropdown list is keyed by
                    ' number.
                    EditPropertyChangedInner(EditItem.Properties, "liChartColorPalette", CInt(Serie.m_Colors.Palette), UseSerie, GetColorPaletteList(False))
                    EditPropertyChangedInner(EditItem.Properties, "ChartTransparencyValue", Serie.TransparencyValue, UseSerie, Nothing)

                    EditPropertyChangedInner(EditItem.Properties, "liChartRenderer", Serie.RenderHint.Renderer.m_Type, UseSerie, GetRendererList())
                    ' When the renderer offers no inscription, the field is forced to None with
                    ' the flag set, whatever the series stores.
                    If IsChartInscriptionAvailable(Serie.RenderHint.Renderer.m_Type) Then
                        SerieChartInscriptionChanged(EditItem, Serie.m_Inscription, UseSerie, True, Serie.HasLegend)
                    Else
                        SerieChartInscriptionChanged(EditItem, ChartSeries.Serie.InscriptionType.None, True, False, False)
                    End If

                    ' Line width handling depends on the renderer type, so it is given the type
                    ' along with the stored size.
                    SerieChartLineSizeChanged(EditItem, Serie.RenderHint.Renderer.m_Type, Serie.LineSize, UseSerie)
                End If

                ' The column section is refreshed after every series change, followed by the
                ' toolbar.
                SetSerieColumn(EditItem)

                UpdateTB()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds all legend data from scratch: measures captions, clears the chart legend and
        ''' each series' entries, then for every available series with data rows assigns fill colors
        ''' and legend entries. Each series' legend is added to m_Legend.m_Data, including
        ''' unavailable or empty ones, which then carry no entries.
        ''' </summary>
        Private Sub SetLegendAndColors()
            SetLegendMaxInscription()

            If m_Legend.m_Data IsNot Nothing Then m_Legend.m_Data.Clear()

            For i As Integer = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(i)
                If Serie.m_Legend.m_Entries IsNot Nothing Then Serie.m_Legend.m_Entries.Clear()

                If IsAvailable(Serie) AndAlso Serie.m_Datarows.Count > 0 Then
                    ' Pie charts color each category in m_X rather than each data row, using a
                    ' temporary palette sized to the category count and disposed after use.
                    If Serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.Pie Then
                        Dim NumItem As Integer = Serie.m_X.Count
                        Using Colors As New ChartSeries.Serie.Colors(Serie.m_Colors.Palette, NumItem)
                            Dim pos As Integer = 0
                            ' Info is a value type, so one variable is refilled on each pass and
                            ' every Add stores its own copy.
                            Dim LegendEntries As ChartLegend.SerieLegend.Info
                            For col As Integer = 0 To NumItem - 1
                                LegendEntries.Color = Colors.Value(pos)
                                LegendEntries.Caption = Serie.m_X(col).Caption

                                Serie.m_Legend.m_Entries.Add(LegendEntries)

                                pos += 1
                                ' Wraps when the palette holds fewer colors than slices; for
                                ' example 3 colors and 5 slices use indices 0, 1, 2, 0, 1.
                                If pos >= Colors.Count Then pos = 0
                            Next
                        End Using

                    Else
                        ' Item-count palettes are regenerated to match the legend's entry count,
                        ' e.g. a legend of 4 entries with a 3-color palette gets a fresh 4-color
                        ' palette; other palettes keep their size and repeat.
                        Select Case Serie.m_Colors.Palette
                            Case ChartSeries.Serie.Colors.Type.CustomNumItems,
                                ChartSeries.Serie.Colors.Type.RAG_Bar_NumItems,
                                ChartSeries.Serie.Colors.Type.TrafficLight_NumItems,
                                ChartSeries.Serie.Colors.Type.RAG_Bar_NumItems_50
                                Dim numColLegend As Integer = Serie.m_Legend.Count
                                If numColLegend <> Serie.m_Colors.Count Then
                                    Serie.m_Colors.SetColors(Serie.m_Colors.Palette, numColLegend)
                                End If
                        End Select

                        Dim j As Integer = 0
                        For k As Integer = 0 To Serie.m_Datarows.Count - 1
                            Dim DataRow As ChartSeries.Serie.DataRows.DataRow = Serie.m_Datarows.Item(k)

                            ' The index wraps before use, so rows beyond the palette reuse colors
                            ' from the start: with 2 colors, rows 0..4 get 0, 1, 0, 1, 0.
                            If j >= Serie.m_Colors.Count Then j = 0
                            DataRow.m_FillColor = Serie.m_Colors.Value(j)

                            ' Rows of a series with a legend get one entry each with their own
                            ' caption; a donut without a legend gets one entry per row carrying
                            ' the series caption; other renderers without a legend get a fill
                            ' color but no entry.
                            If Serie.HasLegend Then
                                Dim LegendEntries As ChartLegend.SerieLegend.Info
                                LegendEntries.Color = Serie.m_Colors.Value(j)
                                LegendEntries.Caption = DataRow.m_LegendCaption
                                Serie.m_Legend.m_Entries.Add(LegendEntries)

                            ElseIf Serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.Donut Then
                                Dim LegendEntries As ChartLegend.SerieLegend.Info
                                LegendEntries.Color = Serie.m_Colors.Value(j)
                                LegendEntries.Caption = Serie.m_Legend.GetCaption
                                Serie.m_Legend.m_Entries.Add(LegendEntries)
                            End If

                            j += 1
                        Next
                    End If
                End If
                m_Legend.m_Data.Add(Serie.m_Legend)
            Next
        End Sub

        ''' <summary>
        ''' Computes the widest and tallest legend caption across available series in pixels with
        ''' the chart font and stores them in m_Legend for layout. It returns early while the chart
        ''' is in error, leaving the previous values in place.
        ''' </summary>
        Private Sub SetLegendMaxInscription()
            If m_ChartException Then Return

            Dim MaxWidth As Integer = 0
            Dim MaxHeight As Integer = 0
            For i As Integer = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(i)
                If IsAvailable(Serie) Then
                    ' A Graphics object from the container is created per available series, used
                    ' only for measuring text.
                    Using Graphics As System.Drawing.Graphics = Me.Container.CreateGraphics
                        Try
                            ' Series captions are measured only when there are several series, and
                            ' the legend square width is subtracted; e.g. an 80 px caption with a
                            ' 10 px square counts as 70.
                            If Series.Count > 1 Then
                                Dim legendCaption As String = Serie.m_Legend.GetCaption
                                Dim size As System.Drawing.SizeF = Graphics.MeasureString(legendCaption, m_Font)
                                MaxWidth = Math.Max(CInt(size.Width - m_Legend.m_SquareWidth), MaxWidth)
                                MaxHeight = Math.Max(CInt(size.Height), MaxHeight)
                            End If

                            ' Pie legends list categories, so every category caption is measured
                            ' instead of the series legend items.
                            If Serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.Pie Then
                                For col As Integer = 0 To Serie.m_X.Count - 1
                                    Dim legendCaption As String = Serie.m_X(col).Caption
                                    Dim size As System.Drawing.SizeF = Graphics.MeasureString(legendCaption, m_Font)
                                    MaxWidth = Math.Max(CInt(size.Width), MaxWidth)
                                    MaxHeight = Math.Max(CInt(size.Height), MaxHeight)
                                Next

                            ElseIf Not Serie.HasLegend Then
                                ' Perform measure for DonutCharts else MaxWidth/ MaxHeight stay 0 and chart is not present in excel or image
                                If Serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.Donut Then
                                    Dim legendCaption As String = Serie.m_Legend.GetCaption
                                    Dim size As System.Drawing.SizeF = Graphics.MeasureString(legendCaption, m_Font)
                                    MaxWidth = Math.Max(CInt(size.Width), MaxWidth)
                                    MaxHeight = Math.Max(CInt(size.Height), MaxHeight)
                                End If

                            Else
                                ' Legend items with a Nothing caption are measured as empty, and
                                ' captions are trimmed first so surrounding spaces don't widen the
                                ' legend.
                                For col As Integer = 0 To Serie.m_Legend.Count - 1
                                    Dim legendCaption As String = If(Serie.m_Legend.Item(col).Caption, "")
                                    Dim size As System.Drawing.SizeF = Graphics.MeasureString(legendCaption.Trim, m_Font)
                                    MaxWidth = Math.Max(CInt(size.Width), MaxWidth)
                                    MaxHeight = Math.Max(CInt(size.Height), MaxHeight)
                                Next
                            End If

                        Catch ex As Exception
                            ' A measuring failure is traced and the loop goes on with the next
                            ' series, keeping the maxima found so far.
                            m_Portal.Trace.BW2Trace(ex, Me)
                        Finally
                            Graphics.Dispose()
                        End Try
                    End Using
                End If
            Next

            ' With no available series both values end at 0.
            m_Legend.m_MaxInscriptionWidth = MaxWidth
            m_Legend.m_MaxInscriptionHeight = MaxHeight
        End Sub

#End Region

        '------------------------------------------
        '                 EXCEL
        '------------------------------------------

#Region "Functions that exports the Chart to EXCEL"

        ''' <summary>
        ''' Strings are always translatable; Decimal or Long columns only when the name ends in _ID
        ''' or _BOID. For example a Long column named ORDER_ID gives True, a Long named AMOUNT gives
        ''' False, and a Date column always gives False.
        ''' </summary>
        Private Function IsTranslateableField(ByVal Column As OblaTec.BW2Browser.Tools.Column) As Boolean
            If Column.DataType = DataTypeEnum.tString Then
                Return True

            ElseIf Column.m_Name.EndsWith("_ID") OrElse Column.m_Name.EndsWith("_BOID") Then
                If Column.DataType = DataTypeEnum.tDecimal OrElse Column.DataType = DataTypeEnum.tLong Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs the time-scale legend query and turns its first column into sorted, de-duplicated
        ''' root nodes. Returns Nothing when no query is set, the query fails, or it returns no
        ''' rows.
        ''' </summary>
        Private Function GetLegendEntriesFromSQL() As Chart.Nodes
            If m_TimeScale_Legend_SQL <> "" Then
                Dim xTable As Tools.Table

                ' An I/O failure is retried once; if the retry fails too, the first exception is
                ' reported. Any other error is reported at once without retry.
                Try
                    xTable = GetTable(m_TimeScale_Legend_SQL)
                Catch ex As BW2IOException
                    Try
                        xTable = GetTable(m_TimeScale_Legend_SQL)
                    Catch
                        DataIOException(ex)
                        Return Nothing
                    End Try
                Catch ex As Exception
                    DataException(ex)
                    Return Nothing

                End Try

                If xTable IsNot Nothing AndAlso xTable.RowCount > 0 Then
                    Dim Nodes As New Chart.Nodes
                    For i As Integer = 0 To xTable.RowCount - 1
                        Dim Value As Object = xTable.GetValue(i, 0)
                        ' Translatability depends only on column 0, so the answer is the same on
                        ' every row.
                        Dim isTrans As Boolean = IsTranslateableField(xTable.Columns.Column(0))

                        Dim Caption As String = ""
                        If isTrans Then
                            ' Translatable values are looked up in the portal cache by their
                            ' numeric value with the time-scale translation format.
                            Caption = m_Portal.Cache.GetItemText(CLng(Value), m_TimeScale_Legend_TransFormat)
                        Else
                            Caption = CStr(Value)
                        End If

                        ' The key is the value's string form, so the first row with a given key
                        ' supplies the caption and later duplicates are dropped.
                        If Not Nodes.KeyExists(CStr(Value)) Then
                            Nodes.AddToRoot(CStr(Value), Value, Caption, DataTypeEnum.tDate, DataTypeEnum.tDate)
                        End If
                    Next

                    ' Sorting after the loop puts the legend in node order regardless of the row
                    ' order the query returned.
                    Nodes.Sort()
                    Return Nodes
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Releases the sheet first, then either releases the workbook (Release True) or closes it
        ''' without saving.
        ''' </summary>
        Private Sub CloseExcel(ByVal Release As Boolean, ByVal xlWB As Workbook, ByVal xlSheet As Workbook.Sheet)
            If xlSheet IsNot Nothing Then
                xlSheet.Release()
                xlSheet = Nothing
            End If

            If xlWB IsNot Nothing Then
                If Release Then
                    xlWB.Release()
                Else
                    xlWB.Close(False)
                End If
                xlWB = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Counts categories on the shared X axis or, when that axis is empty, the largest
        ''' per-series category count; more than 256 switches the orientation. For example 300
        ''' categories give True and 256 give False.
        ''' </summary>
        Private Function ExcelSwitchAxis() As Boolean
            Dim MaxNum As Integer = m_Axes.m_X.Count
            If MaxNum <= 0 Then
                For NameTable As Integer = 0 To Series.Count - 1
                    MaxNum = Math.Max(Series.Item(NameTable).m_X.Count, MaxNum)
                Next
            End If

            Return MaxNum > 256
        End Function

        ''' <summary>
        ''' Returns the depth of the category hierarchy: the X axis node levels, or, when that is 0,
        ''' the deepest level among Pie and Donut series.
        ''' </summary>
        Private Function ExcelGetYOffset() As Integer
            ' Check Axis Levels
            Dim MaxNum As Integer = m_Axes.m_X.m_Nodes.MaxLevel
            If MaxNum <= 0 Then
                For NameTable As Integer = 0 To Series.Count - 1
                    Dim Serie As ChartSeries.Serie = Series.Item(NameTable)
                    Select Case Serie.RenderHint.Renderer.m_Type
                        Case ChartRenderer.Type.Pie, ChartRenderer.Type.Donut
                            MaxNum = Math.Max(Serie.m_X.m_Nodes.MaxLevel, MaxNum)
                    End Select
                Next
            End If

            Return MaxNum
        End Function

        ''' <summary>
        ''' Stops at the first available series drawn as a donut.
        ''' </summary>
        Private Function HaveSeriesDonutChart() As Boolean
            Dim HasDonutChart As Boolean = False
            For NameTable As Integer = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(NameTable)
                If IsAvailable(Serie) AndAlso Serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.Donut Then
                    HasDonutChart = True
                    Exit For
                End If
            Next

            Return HasDonutChart
        End Function

        ''' <summary>
        ''' Returns the renderer type shared by every available series as an Integer, or -1 as soon
        ''' as two differ. With no available series it returns Bar.
        ''' </summary>
        Private Function GetRendererForAllSeries() As Integer
            Dim Type As ChartRenderer.Type = ChartRenderer.Type.Bar
            Dim IsFirst As Boolean = True

            For i As Integer = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(i)
                If IsAvailable(Serie) Then
                    If IsFirst Then
                        Type = Serie.RenderHint.Renderer.m_Type
                        IsFirst = False
                    Else
                        If Type <> Serie.RenderHint.Renderer.m_Type Then
                            Return -1
                        End If
                    End If
                End If
            Next

            Return CInt(Type)
        End Function

        ''' <summary>
        ''' Styles the Excel series created from the sheet data to match each available series:
        ''' renderer, colors, inscription and line width. A renderer Excel rejects marks that series
        ''' with an exception and ends the styling of all remaining series.
        ''' </summary>
        Private Sub ExcelSetSeries(ByVal Chart As Excel.Chart,
                                         ByVal Sheet As Excel.Workbook.Sheet,
                                         ByVal SwitchAxis As Boolean)
            Dim StartRow As Integer = 0

            For NameTable As Integer = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(NameTable)

                If IsAvailable(Serie) Then
                    ' StartRow grows by NameTable times the row count plus 1 for each available
                    ' series; e.g. series 0 with 3 rows gives 1, then series 1 with 3 rows adds 4,
                    ' giving 5.
                    StartRow += CInt(NameTable * Serie.m_Datarows.Count + 1)

                    Dim RendererType As ChartRenderer.Type = Serie.RenderHint.Renderer.m_Type
                    ' Donut charts have one Excel series per category, found by its formatted
                    ' value, and their points are colored from the legend entries built in
                    ' SetLegendAndColors.
                    If RendererType = ChartRenderer.Type.Donut Then
                        For z As Integer = 0 To Serie.m_X.Count - 1
                            Dim ChartSerie As Excel.Chart.Serie = Chart.GetSerie(Sheet, Serie.m_X(z).m_FormattedValue, SwitchAxis, Serie.m_X.m_Nodes.MaxLevel)
                            ' Categories with no matching Excel series are skipped.
                            If ChartSerie Is Nothing Then Continue For
                            Try
                                ChartSerie.SetRendererType(RendererType)
                                For l As Integer = 0 To Serie.m_Legend.m_Entries.Count - 1
                                    Dim li As ChartLegend.SerieLegend.Info = CType(Serie.m_Legend.m_Entries.Item(l), ChartLegend.SerieLegend.Info)
                                    Dim Color As System.Drawing.Color = li.Color
                                    ChartSerie.SetPointsColor(Color, l)
                                Next
                            Catch ex As Exception
                                ' Renderer rejection is recognised only by the exception message
                                ' text; any other error is traced and styling continues.
                                If ex.Message = "BW2ChartRendererNotSupported" Then
                                    SetException("BW2ChartError_RendererNotSupported", Series.Item(NameTable), True)
                                    Return
                                Else
                                    m_Portal.Trace.BW2Trace(ex, Me)
                                End If
                            End Try
                        Next

                    Else
                        For j As Integer = 0 To Serie.m_Datarows.Count - 1
                            Dim DataRow As ChartSeries.Serie.DataRows.DataRow = Serie.m_Datarows.Item(j)

                            Dim serieName As String = DataRow.m_LegendCaption
                            ' Rows without a legend caption are looked up under the series caption
                            ' instead.
                            If serieName = "" Then serieName = Serie.m_Legend.GetCaption

                            ' The level count is at least 1 even when the series has no legend
                            ' items.
                            Dim ChartSerie As Excel.Chart.Serie = Chart.GetSerie(Sheet, serieName, SwitchAxis, Math.Max(Serie.m_Legend.Count, 1), StartRow)
                            If ChartSerie IsNot Nothing Then
                                Try
                                    ChartSerie.SetRendererType(RendererType)
                                    ChartSerie.SetBarInscription(Serie.m_Inscription)
                                    ' Pie points take the legend entry colors in order, entry l
                                    ' coloring point l.
                                    If RendererType = ChartRenderer.Type.Pie Then
                                        ' Le colonne diventano serie. Il colore degli spicchi nelle serie
                                        ' PieChart viene determinata in base alla dimenzionalit della Serie, per
                                        ' determinare quale legenda (e di conseguenza colori) assegnare agli spicchi
                                        For l As Integer = 0 To Serie.m_Legend.m_Entries.Count - 1
                                            Dim li As ChartLegend.SerieLegend.Info = CType(Serie.m_Legend.m_Entries.Item(l), ChartLegend.SerieLegend.Info)
                                            Dim Color As System.Drawing.Color = li.Color
                                            ChartSerie.SetPointsColor(Color, l)
                                        Next

                                    Else
                                        ' Non-pie rows use the fill color assigned in
                                        ' SetLegendAndColors.
                                        ChartSerie.SetColor(DataRow.m_FillColor)
                                    End If

                                    If RendererType = ChartRenderer.Type.Line Then
                                        ' Line series get the series line width and circle
                                        ' markers.
                                        ChartSerie.SetLineProperties(Serie.LineSize, Excel.Chart.Serie.MarkerStyle.Circle)
                                    End If
                                Catch ex As Exception
                                    If ex.Message = "BW2ChartRendererNotSupported" Then
                                        SetException("BW2ChartError_RendererNotSupported", Series.Item(NameTable), True)
                                        Return
                                    Else
                                        m_Portal.Trace.BW2Trace(ex, Me)
                                    End If
                                End Try
                            End If

                            ' A pie series is styled once, from its first data row only.
                            If RendererType = ChartRenderer.Type.Pie Then
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Applies axis visibility and gridlines; minor gridlines are always turned off on both
        ''' axes.
        ''' </summary>
        Private Sub ExcelSetAxis(ByVal Chart As Excel.Chart)
            Chart.AxisVisible(Excel.Chart.AxisType.Category) = m_Axes.m_X.m_Visible
            Chart.AxisVisible(Excel.Chart.AxisType.Value) = m_Axes.m_Y.m_Visible

            If m_Axes.m_X.m_Visible Then
                Dim xlAxis As Excel.Chart.Axis = Chart.GetAxis(Excel.Chart.AxisType.Category)
                xlAxis.IsBarStyle = m_Axes.m_IsBarStyle
                xlAxis.ShowMajorGridlines = m_Axes.m_X.m_ShowMajorGridlines
                xlAxis.ShowMinorGridlines = False
            End If

            If m_Axes.m_Y.m_Visible Then
                ' The value axis takes the minimum, maximum and step divisor calculated for the
                ' on-screen chart.
                Dim xlAxis As Excel.Chart.Axis = Chart.GetAxis(Excel.Chart.AxisType.Value)
                xlAxis.ShowMajorGridlines = m_Axes.m_Y.m_ShowMajorGridlines
                xlAxis.ShowMinorGridlines = False
                xlAxis.SetScaleAuto(False, False, True, False)
                'Set units to 1, in modo tale che alla creazione dell'assicurazione, l'excel non metta automaticamente 
                'unit diverse da 1. Da queste unit di Excel verr fatto lo scaling dell'asse come desidera l'utente
                xlAxis.SetScale(m_Axes.m_Y.MinCalculated, m_Axes.m_Y.MaxCalculated, 1D, m_Axes.m_Y.StepDivisor)
            End If

            ' All series are put on the primary axis after the axes are set up.
            Chart.SetSeriesToPrimaryAxis()
        End Sub

        ''' <summary>
        ''' Adds a chart on the table sheet's data, sets orientation, renderer, title, series
        ''' styling, axes and legend, then inserts it under the localized chart-sheet caption.
        ''' </summary>
        Private Sub ExcelCreateChart(ByVal xlWB As Excel.Workbook,
                                     ByVal Sheet As Excel.Workbook.Sheet,
                                     ByVal RendererForAllSeries As Integer,
                                     ByVal SwitchAxis As Boolean)
            Dim Chart As Excel.Chart = xlWB.Application.AddChart

            ' Plots by columns when every available series is a donut (a uniform renderer plus at
            ' least one donut) or when the axis was switched, otherwise by rows; e.g. all Donut
            ' gives columns, Donut mixed with Bar gives rows.
            If (RendererForAllSeries <> -1 AndAlso HaveSeriesDonutChart()) OrElse SwitchAxis Then
                Chart.SetData(Sheet, Excel.Chart.PlotBy.Columns)
            Else
                Chart.SetData(Sheet, Excel.Chart.PlotBy.Rows)
            End If

            ' Mixed renderers leave the chart-wide type untouched and rely on the per-series types
            ' set in ExcelSetSeries.
            If RendererForAllSeries <> -1 Then
                Chart.SetRendererType(CType(RendererForAllSeries, ChartRenderer.Type))
            End If
            Chart.SetTitle(m_Title.Caption, m_Title.FontName, m_Title.m_FontStyle, m_Title.FontSize)

            ' Series are styled before the axes, and the axes only when the chart draws them.
            ExcelSetSeries(Chart, Sheet, SwitchAxis)
            If m_Axes.m_ToDraw Then ExcelSetAxis(Chart)

            If m_Legend.Visible Then Chart.SetLegend(Excel.Chart.LegendPosition.Right)

            Chart.InsertChart(GetCaptionByKey("BW2ExcelChartSheetName"))
        End Sub

        ''' <summary>
        ''' Exports the chart to a new workbook, stopping with a notification when Excel is missing
        ''' or the chart has no data.
        ''' </summary>
        Private Sub ExcelExport()
            If Not Excel.Application.ExcelInstalled Then
                BalloonBox(Utilities.GetApplicationNotInstalledCaption(m_Portal, "Excel"), m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                Return
            End If

            If IsEmpty() Then
                Dim NoDataAvailableMessage As String = GetCaptionByKey("BW2ExcelIsEmpty")
                m_Portal.Trace.BW2Trace(New Exception(NoDataAvailableMessage), Me)
                BalloonBox(NoDataAvailableMessage, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                Return
            End If

            Dim xlWB As Excel.Workbook = Nothing
            Dim xlSheet As Excel.Workbook.Sheet = Nothing
            Try
                xlWB = New Excel.Workbook(m_Portal)

                ' Computed once and shared by the data sheet and the chart so both agree on
                ' whether a single renderer applies.
                Dim RendererForAllSeries As Integer = GetRendererForAllSeries()

                xlSheet = xlWB.GetSheet(1)
                xlSheet.Name = GetCaptionByKey("BW2ExcelTableSheetName")
                ' The same SwitchAxis value goes to ExcelSetData and ExcelCreateChart, keeping the
                ' sheet layout and the plot orientation consistent.
                Dim SwitchAxis As Boolean = ExcelSwitchAxis()
                ExcelSetData(xlSheet, RendererForAllSeries <> -1, SwitchAxis)

                ' Columns are sized after the data is written and before the chart is built from
                ' the sheet.
                xlSheet.AutoSize()

                ExcelCreateChart(xlWB, xlSheet, RendererForAllSeries, SwitchAxis)

                ' When the chart is in error after building, the workbook is closed unsaved and
                ' both locals are cleared, so the Finally call finds nothing left to release.
                If m_ChartException Then
                    Dim ExportFailedMessage As String = GetCaptionByKey("BW2ExcelExportFailed")

                    m_Portal.Trace.BW2Trace(New Exception(ExportFailedMessage), Me)
                    BalloonBox(ExportFailedMessage, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)

                    If xlSheet IsNot Nothing Then
                        xlSheet.Release()
                        xlSheet = Nothing
                    End If

                    If xlWB IsNot Nothing Then
                        xlWB.Close(False)
                        xlWB = Nothing
                    End If
                    Return
                End If

                ' On success Excel is shown, and Finally then calls CloseExcel with Release True
                ' instead of closing the workbook.
                xlWB.Application.Show()

            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
                ' On failure the workbook is closed without saving, and the notification appends
                ' the exception text to the localized message.
                CloseExcel(False, xlWB, xlSheet)

                Dim ExportFailedMessage As String = GetCaptionByKey("BW2ExcelExportFailed")
                BalloonBox(ExportFailedMessage & vbCrLf & ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)

            Finally
                CloseExcel(True, xlWB, xlSheet)
            End Try
        End Sub

#End Region

        '------------------------------------------
        '                CLIPBOARD
        '-----------------------------------------

#Region "Functions that exports the Image to Clipboard"

        ''' <summary>
        ''' Puts the current bitmap on the clipboard, passing True so the data stays after the
        ''' application exits. Clipboard access failures, calls from a non-STA thread and a Nothing
        ''' bitmap are logged, not shown to the user.
        ''' </summary>
        Private Sub Copy2Clipboard()
            Try
                Clipboard.SetDataObject(m_Bitmap, True)
            Catch ex As Runtime.InteropServices.ExternalException
                m_Portal.Trace.Log(ex, Me)
            Catch ex As Threading.ThreadStateException
                m_Portal.Trace.Log(ex, Me)
            Catch ex As ArgumentNullException
                m_Portal.Trace.Log(ex, Me)
            End Try
        End Sub

#End Region

    End Class

End Namespace
