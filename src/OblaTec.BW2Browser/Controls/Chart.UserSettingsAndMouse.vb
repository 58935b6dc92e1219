' Persists the chart's layout and per-user settings, and turns mouse input into a context menu and
' tooltips. The default layout is a binary blob: SaveDefaultLayout writes it and
' RestoreDefaultLayout reads it back. RestoreLayout clears every user setting keyed by the
' control's GUID, re-applies that blob, resets database filters and refreshes the data.
' SaveUserSettings stores title, axes, selected serie, a per-series property table and filters
' under GUID-prefixed keys, and LoadUserSettings reads them back, falling back to RestoreLayout on
' any exception. Mouse move resolves tooltips by hit-testing the legend first and then series
' regions through FindToolTipPos.
Imports OblaTec.BW2Global.ManagedConversion
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Global
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Globalization

Namespace Controls
Partial Public Class Chart
  Inherits Forms.Control
  Implements IFilterableControl
  '+++ Default layout
  ' 4 byte Integer: Version - the layout is only read if this value is greater or equal to zero
  ' String: m_Title.CaptionKey
  ' 4 byte Integer: m_Title.FontSize
  ' String: m_Title.FontName
  ' 4 byte Integer: m_Title.m_FontStyle
  ' Boolean: m_TBHideSubContainerRenderer
  ' Boolean: m_TBHideSubContainerColorPalette
  ' Axes => m_Axes.WriteToStream(BinaryWriter)
  ' Series => Series.WriteToStream(BinaryWriter)

  Private Sub WriteSearchText()
    ' Accumulates text from each serie's SQL clauses and column lists, then the timescale legend
    ' SQL, its translation format and the selected filter GUID.
    Dim SB As New Text.StringBuilder(500)

    ' Both hashtables are created once and shared by every WriteSearchTextToHeader call across all
    ' series, so entries gathered for one serie are still present when the next is processed.
    Dim InternalName As New Hashtable
    Dim HeaderSearchText As New Hashtable
    ' Upper bound is Count - 1, so with no series the loop body never runs and only the three
    ' trailing values are written.
    Dim SerieCount As Integer = Series.Count - 1
    For I As Integer = 0 To SerieCount
      With Series.Item(I)
        WriteSearchTextToText(SB, .m_SQLSelect)
        WriteSearchTextToText(SB, .m_SQLWhere)
        WriteSearchTextToText(SB, .m_SQLGroupBy)
        WriteSearchTextToText(SB, .m_SQLOrderBy)
        WriteSearchTextToText(SB, .m_SQLHaving)
        WriteSearchTextToHeader(SB, .m_ColumnsAvailable, InternalName, HeaderSearchText)
        WriteSearchTextToHeader(SB, .m_ColumnsPool, InternalName, HeaderSearchText)
        WriteSearchTextToHeader(SB, .ColumnsCategoryAxis, InternalName, HeaderSearchText)
        WriteSearchTextToHeader(SB, .ColumnsData, InternalName, HeaderSearchText)
        WriteSearchTextToHeader(SB, .ColumnsValueAxis, InternalName, HeaderSearchText)
      End With
    Next
    WriteSearchTextToText(SB, m_TimeScale_Legend_SQL)
    WriteSearchTextToText(SB, m_TimeScale_Legend_TransFormat)
    WriteSearchTextToText(SB, m_DatabaseFilters.SelectedFilterGUID)
  End Sub

  Private Sub RestoreLayout()
    Try
      ' The flag stays set for the whole restore and is cleared in Finally, even if ConfigureTB or
      ' RefreshData throws.
      m_RestoringLayout = True
      ' Removes every stored value whose key starts with this control's GUID, which covers all
      ' keys written by SaveUserSettings, so a later load finds nothing.
      UserSettings.RemoveAllValuesByPrefix(GUID)

      RestoreDefaultLayout()
      m_DatabaseFilters.Reset()
      ' The selection is taken after the default layout has been read, so it refers to the series
      ' as restored; with zero series the previous m_SelectedSerie is kept.
      If Series.Count > 0 Then m_SelectedSerie = Series.Item(0)

      ConfigureTB()
      RefreshData()
    Finally
      m_RestoringLayout = False
    End Try
  End Sub

  Public Overrides Function SupportsUserSettingVersions() As Boolean
    Return True
  End Function

  Private Sub RestoreDefaultLayout()
    ' A Nothing or empty blob leaves the current title, axes and series untouched.
    If Not (m_DefaultLayout Is Nothing) AndAlso (m_DefaultLayout.Length > 0) Then
      Dim InputStream As New IO.MemoryStream(m_DefaultLayout)
      Dim BinRead As New IO.BinaryReader(InputStream)
      Try
        ' SaveDefaultLayout always writes 0 here; a negative version skips every field, so only
        ' the version integer is consumed.
        Dim LayoutVersion As Integer = BinRead.ReadInt32
        If LayoutVersion >= 0 Then ' Only layouts with a version greater or equal to zero are read
          ' Title
          m_Title.SetCaption(BinRead.ReadString)
          m_Title.FontSize = BinRead.ReadInt32
          m_Title.FontName = BinRead.ReadString
          m_Title.m_FontStyle = CType(BinRead.ReadInt32, FontStyle)
          ' Renderer
          m_TBHideSubContainerRenderer = BinRead.ReadBoolean
          ' Color Palette
          m_TBHideSubContainerColorPalette = BinRead.ReadBoolean
          ' Axes
          m_Axes.ReadFromStream(BinRead)
          ' Series
          Series.ReadFromStream(BinRead)
        End If
      Finally
        ' There is no Catch, so a truncated blob raises EndOfStreamException to the caller after
        ' the reader and stream are closed, and fields read before the failure stay applied.
        BinRead.Close()
        InputStream.Close()
      End Try
    End If
  End Sub

  Private Sub SaveDefaultLayout()
    Dim OutputStream As New IO.MemoryStream
    Dim BinWrite As New IO.BinaryWriter(OutputStream)
    Try
      BinWrite.Write(0) ' Layout Version
      ' Title
      BinWrite.Write(If(m_Title.CaptionKey, ""))
      BinWrite.Write(m_Title.FontSize)
      BinWrite.Write(m_Title.FontName)
      BinWrite.Write(CInt(m_Title.m_FontStyle))
      ' Renderer
      BinWrite.Write(m_TBHideSubContainerRenderer)
      ' Color Palette
      BinWrite.Write(m_TBHideSubContainerColorPalette)
      ' Axes
      m_Axes.WriteToStream(BinWrite)
      ' Series
      Series.WriteToStream(BinWrite)

      ' The array is copied out only after every field was written; if any write throws,
      ' m_DefaultLayout keeps its previous value.
      m_DefaultLayout = OutputStream.ToArray
    Finally
      BinWrite.Close()
      OutputStream.Close()
    End Try
  End Sub

  Private Function CreateOrganizeWindowTable() As Tools.Table
    ' Column order defines the indices 0 to 14 used when saving and loading series rows, so
    ' inserting or reordering columns shifts every position. Index 7 actually carries m_Enabled,
    ' and index 11 carries the timescale start date as ticks.
    Dim OrgWin As New Tools.Table
    With OrgWin.Columns
      .Add("SerieIndex", DataTypeEnum.tInteger)
      .Add("Renderer", DataTypeEnum.tInteger)
      .Add("Inscription", DataTypeEnum.tInteger)
      .Add("ColorPalette", DataTypeEnum.tInteger)
      .Add("LineWidth", DataTypeEnum.tInteger)
      .Add("IsTransparent", DataTypeEnum.tBoolean)
      .Add("TransparencyValue", DataTypeEnum.tInteger)
      .Add("NotUsed(", DataTypeEnum.tBoolean)
      .Add("LegendVisible", DataTypeEnum.tBoolean)
      .Add("XTransFormat", DataTypeEnum.tString)
      .Add("LegendTransFormat", DataTypeEnum.tString)
      .Add("ScrollStatement", DataTypeEnum.tString)
      .Add("XValueFormat", DataTypeEnum.tString)
      .Add("LegendValueFormat", DataTypeEnum.tString)
      .Add("ValueValueFormat", DataTypeEnum.tString)
    End With
    Return OrgWin
  End Function

  Private Sub SaveSerieUserSettings( _
                                    ByVal EditItem As BusinessItem, _
                                    ByVal Serie As ChartSeries.Serie _
                                    )
    ' A Nothing serie is ignored entirely, including the column formats below.
    If Not (Serie Is Nothing) Then
      Serie.m_Enabled = CBool(EditItem.Properties("ChartEnabled").Value)

      If Not (m_SelectedColumn Is Nothing) Then
        ' If turns a Nothing property value into an empty string.
        m_SelectedColumn.m_TranslationFormat = If(CStr(EditItem.Properties("ChartColumnTransFormat").Value), "")
        m_SelectedColumn.m_ValueFormat = If(CStr(EditItem.Properties("ChartColumnValueFormat").Value), "")
      End If

      Dim RendererContainer As Forms.Container = EditItem.Host.ControlContainer("RendererContainer")
      ' Renderer fields are read only while their container is visible; a hidden section leaves
      ' the serie's current renderer, inscription and line width unchanged. The palette block
      ' below follows the same rule.
      If RendererContainer.Visible Then
        Serie.RenderHint.SetRenderer(CType(CInt(EditItem.Properties("liChartRenderer").Value), ChartRenderer.Type))
        Serie.m_Inscription = CType(CInt(EditItem.Properties("liChartInscr").Value), ChartSeries.Serie.InscriptionType)
        Serie.LineSize = CInt(EditItem.Properties("ChartLineWidth").Value)
      End If
      Dim ColorPaletteContainer As Forms.Container = EditItem.Host.ControlContainer("ColorPaletteContainer")
      If ColorPaletteContainer.Visible Then
        Serie.m_Colors.SetColors(CType(CInt(EditItem.Properties("liChartColorPalette").Value), ChartSeries.Serie.Colors.Type), 0)
        Serie.TransparencyValue = CInt(EditItem.Properties("ChartTransparencyValue").Value)
      End If

      Serie.m_Legend.m_Visible = CBool(EditItem.Properties("ChartSerieLegendVisible").Value)
    End If
  End Sub


  Friend Sub SaveUserSettings(ByVal EditItem As BusinessItem)
    ' Copies the dialog values into the title, the selected axis and the selected serie, then
    ' persists everything through the parameterless overload.
    m_Title.SetCaption(CType(EditItem.Properties("ChartTitle").Value, String))
    m_Title.FontSize = CInt(EditItem.Properties("ChartTitleFontSize").Value)
    m_Title.m_FontStyle = CType(CInt(EditItem.Properties("liChartTitleFontStyle").Value), FontStyle)
    m_Title.FontName = CType(EditItem.Properties("liChartTitleFontFamily").Value, String)
    ' Applied once, after all four title properties have been assigned.
    m_Title.SetFont(False)

    If Not (m_SelectedAxis Is Nothing) Then
      m_SelectedAxis.m_Visible = CBool(EditItem.Properties("ChartAxisVisible").Value)
      m_SelectedAxis.m_ShowMajorGridlines = CBool(EditItem.Properties("ChartAxisMajorGridlines").Value)
      ' Reference comparison: the Y-only range and automatic-scale fields are taken only when the
      ' selected axis is the Y axis instance itself.
      If m_SelectedAxis Is m_Axes.m_Y Then
        Dim Y As ChartAxes.Axis.Y = CType(m_SelectedAxis, ChartAxes.Axis.Y)
        Y.m_IsAutomatic = CBool(EditItem.Properties("ChartAxisAutomatic").Value)
        Y.m_IsAutoFrom0 = CBool(EditItem.Properties("ChartAxisAutoFrom0").Value)
        Y.m_MinEntered = CDec(EditItem.Properties("ChartAxisMin").Value)
        Y.m_MaxEntered = CDec(EditItem.Properties("ChartAxisMax").Value)
      End If
    End If

    If Series.Count > 0 Then
      ' Uses the same filter as the per-series table: a serie with neither data nor the enabled
      ' flag is not updated.
      If m_SelectedSerie.HasData OrElse m_SelectedSerie.m_Enabled Then SaveSerieUserSettings(EditItem, m_SelectedSerie)
    End If

    SaveUserSettings()
  End Sub

  Protected Overrides Sub OnSaveUserSettings()
    ' Lets the base class persist the current state without a dialog item.
    SaveUserSettings()
  End Sub

  Private Sub SaveSerieUserSettings( _
                                   ByVal Serie As ChartSeries.Serie, _
                                   ByVal tb As Tools.Table _
                                   )
    Try
      ' IndexOf gives -1 for a serie not in the collection, and the range check then adds no row.
      Dim SerieIndex As Integer = Series.IndexOf(Serie)
      If (SerieIndex >= 0) AndAlso (SerieIndex < Series.Count) Then
        ' The new row's index is the row count before the Add.
        Dim Row As Integer = tb.RowCount
        tb.Rows.Add(1)
        tb.SetValue(Row, 0, SerieIndex) ' SerieIndex
        tb.SetValue(Row, 1, CInt(Serie.RenderHint.Renderer.m_Type)) ' Renderer
        tb.SetValue(Row, 2, CInt(Serie.m_Inscription)) ' Inscription
        tb.SetValue(Row, 3, CInt(Serie.m_Colors.Palette)) ' ColorPalette
        tb.SetValue(Row, 4, Serie.LineSize) ' Line width
        ' Always written as True, so loading always takes the stored transparency; the 100
        ' fallback applies only to rows with False in this column.
        tb.SetValue(Row, 5, True) ' IsTransparent
        ' Layouts up to version 7 keep transparency on a 0 to 255 scale: a value of 40 is stored
        ' as CInt(0.4 * 255) = 102, and loading turns 102 back into 40.
        If (m_LayoutVersion <= 7) Then
          tb.SetValue(Row, 6, CInt((Serie.TransparencyValue / 100) * 255)) ' Transparency
        Else
          tb.SetValue(Row, 6, Serie.TransparencyValue) ' Transparency
        End If
        tb.SetValue(Row, 7, Serie.m_Enabled) ' Not used
        tb.SetValue(Row, 8, Serie.m_Legend.m_Visible) ' LegendVisible
        If Serie.ColumnsCategoryAxis.Count > 0 Then tb.SetValue(Row, 9, Serie.ColumnsCategoryAxis(0).m_TranslationFormat) ' XTransFormat
        ' Columns 10 and 13 are filled only when the serie has a legend; otherwise those cells
        ' stay unset.
        If Serie.HasLegend Then tb.SetValue(Row, 10, Serie.ColumnsValueAxis(0).m_TranslationFormat) ' LegendTransFormat
        ' Every row carries the same chart-wide start date; on load each row with a numeric value
        ' overwrites it, so the last one wins.
        tb.SetValue(Row, 11, m_TimeScale_StartDate.Ticks) ' Scroll Statement
        If Serie.ColumnsCategoryAxis.Count > 0 Then tb.SetValue(Row, 12, Serie.ColumnsCategoryAxis(0).m_ValueFormat) ' XValueFormat
        If Serie.HasLegend Then tb.SetValue(Row, 13, Serie.ColumnsValueAxis(0).m_ValueFormat) ' LegendValueFormat
        If Serie.ColumnsData.Count > 0 Then tb.SetValue(Row, 14, Serie.ColumnsData(0).m_ValueFormat) ' ValueValueFormat
      End If
    Catch ex As Exception
      ' Exceptions are traced and swallowed; a row already added may stay partly filled.
      m_Portal.Trace.BW2Trace(ex, Me)
    End Try
  End Sub

  Private Sub SaveUserSettings()
    ' Every key is prefixed with GUID so RestoreLayout's prefix removal clears all of them.
    UserSettings.SetValue(GUID & "_ChartTitle", If(m_Title.CaptionKey, ""))
    If m_Title.Caption = "" Then
      ' Default value if caption = "" ...
      UserSettings.SetValue(GUID & "_ChartTitleFontSize", CInt(10))
      UserSettings.SetValue(GUID & "_liChartTitleFontStyle", CInt(0))
      UserSettings.SetValue(GUID & "_liChartTitleFontFamily", "Arial")
    Else
      ' Values set, by user
      UserSettings.SetValue(GUID & "_ChartTitleFontSize", m_Title.FontSize)
      UserSettings.SetValue(GUID & "_liChartTitleFontStyle", CInt(m_Title.m_FontStyle))
      UserSettings.SetValue(GUID & "_liChartTitleFontFamily", m_Title.FontName)
    End If

    UserSettings.SetValue(GUID & "_ChartXVisible", CBool(m_Axes.m_X.m_Visible))
    UserSettings.SetValue(GUID & "_ChartXMajorGridlines", CBool(m_Axes.m_X.m_ShowMajorGridlines))

    UserSettings.SetValue(GUID & "_ChartXTimeScaleType", CInt(m_Axes.m_X.m_Type))

    UserSettings.SetValue(GUID & "_ChartYVisible", CBool(m_Axes.m_Y.m_Visible))
    UserSettings.SetValue(GUID & "_ChartYMajorGridlines", CBool(m_Axes.m_Y.m_ShowMajorGridlines))
    UserSettings.SetValue(GUID & "_ChartYAuto", CBool(m_Axes.m_Y.m_IsAutomatic))
    UserSettings.SetValue(GUID & "_ChartYAutoFrom0", CBool(m_Axes.m_Y.m_IsAutoFrom0))
    ' Decimal.ToInt64 drops the fraction, so 12.7 is stored as 12, and values beyond the Int64
    ' range throw OverflowException. Loading converts the long back to Decimal, so fractional
    ' limits do not survive.
    Dim MinEnteredYAutoFrom0 As Int64 = Decimal.ToInt64(m_Axes.m_Y.m_MinEntered)
    Dim MaxEnteredYAutoFrom0 As Int64 = Decimal.ToInt64(m_Axes.m_Y.m_MaxEntered)
    UserSettings.SetValue(GUID & "_ChartYMin", MinEnteredYAutoFrom0)
    UserSettings.SetValue(GUID & "_ChartYMax", MaxEnteredYAutoFrom0)

    If m_SelectedSerie Is Nothing Then
      UserSettings.SetValue(GUID & "_ChartSelectedSerieKey", "")
    Else
      UserSettings.SetValue(GUID & "_ChartSelectedSerieKey", m_SelectedSerie.m_InternalName)
    End If

    ' Save Organize Series window info
    If Series.Count > 0 Then
      ' The series of the organize serie window are displayed in a Grid. First of all created a Tools.Table (recordset)
      Dim OrgWin As Tools.Table = CreateOrganizeWindowTable()
      Dim SerieCount As Integer = Series.Count - 1
      For I As Integer = 0 To SerieCount
        Dim Serie As ChartSeries.Serie = Series.Item(I)
        If Serie.HasData OrElse Serie.m_Enabled Then SaveSerieUserSettings(Serie, OrgWin)
      Next
      UserSettings.SetValue(GUID & "_ChartSeriesProps", OrgWin)
    End If

    SaveUserDBFilters()
  End Sub

  ''' <summary>
  ''' Rows are matched to series by stored index, not by name, so if series order changes between
  ''' save and load the properties land on different series.
  ''' </summary>
  Private Sub LoadSerieUserSettings(ByVal tb As Tools.Table)
    Try
      ' A missing table is treated as no rows.
      If tb Is Nothing Then Exit Sub
      For tbRow As Integer = 0 To tb.RowCount - 1
        Dim SerieIndex As Integer = CInt(tb.GetValue(tbRow, 0))
        If (SerieIndex >= 0) AndAlso (SerieIndex < Series.Count) Then
          Dim Serie As ChartSeries.Serie = Series.Item(SerieIndex)
          Serie.RenderHint.SetRenderer(CType(CInt(tb.GetValue(tbRow, 1)), ChartRenderer.Type))
          Serie.m_Inscription = CType(CInt(tb.GetValue(tbRow, 2)), ChartSeries.Serie.InscriptionType)
          Serie.m_Colors.SetColors(CType(CInt(tb.GetValue(tbRow, 3)), ChartSeries.Serie.Colors.Type), 0)
          Serie.LineSize = CInt(tb.GetValue(tbRow, 4))
          If CBool(tb.GetValue(tbRow, 5)) Then
            Dim TransparencyValue As Integer = CInt(tb.GetValue(tbRow, 6))
            If (m_LayoutVersion <= 7) Then
              ' Inverse of the save conversion: 255 becomes 100, and 102 becomes 40.
              TransparencyValue = CInt((TransparencyValue / 255) * 100)
            End If
            Serie.TransparencyValue = TransparencyValue
          Else
            Serie.TransparencyValue = 100
          End If
          Serie.m_Enabled = CBool(tb.GetValue(tbRow, 7))
          Serie.m_Legend.m_Visible = CBool(tb.GetValue(tbRow, 8))
          If Serie.ColumnsCategoryAxis.Count > 0 Then
            Serie.ColumnsCategoryAxis(0).m_TranslationFormat = CType(tb.GetValue(tbRow, 9), String)
          End If
          If Serie.HasLegend Then
            Serie.ColumnsValueAxis(0).m_TranslationFormat = CType(tb.GetValue(tbRow, 10), String)
          End If
          Dim TimeScale_StartDate As Object = tb.GetValue(tbRow, 11)
          ' IsNumeric skips empty or non-numeric cells, which leave m_TimeScale_StartDate as it
          ' was; otherwise the ticks are rebuilt into a DateTime.
          If IsNumeric(TimeScale_StartDate) Then m_TimeScale_StartDate = New DateTime(CType(TimeScale_StartDate, Long))
          If Serie.ColumnsCategoryAxis.Count > 0 Then
            Serie.ColumnsCategoryAxis(0).m_ValueFormat = CType(tb.GetValue(tbRow, 12), String)
          End If
          If Serie.HasLegend Then
            Serie.ColumnsValueAxis(0).m_ValueFormat = CType(tb.GetValue(tbRow, 13), String)
          End If
          If Serie.ColumnsData.Count > 0 Then
            Serie.ColumnsData(0).m_ValueFormat = CType(tb.GetValue(tbRow, 14), String)
          End If
        End If
      Next
    Catch ex As Exception
      m_Portal.Trace.BW2Trace(ex, Me)
      ' Rows applied before the failure stay in effect, and the stored table is replaced by an
      ' empty one so the next load does not meet the same data.
      UserSettings.SetValue(GUID & "_ChartSeriesProps", New Tools.Table)
    End Try
  End Sub

  Friend Sub LoadUserSettings()
    ' Property-change handling is suppressed for the whole load and re-enabled in Finally,
    ' including after the fallback restore.
    m_IgnorePropertyChange = True
    Try

      ' Title

      If UserSettings.KeyExists(GUID & "_ChartTitle") Then m_Title.SetCaption(If(UserSettings.GetString(GUID & "_ChartTitle"), ""))
      ' Each setting is applied only if its key exists, so missing keys keep the values from the
      ' default layout.
      If UserSettings.KeyExists(GUID & "_ChartTitleFontSize") Then m_Title.FontSize = UserSettings.GetInteger(GUID & "_ChartTitleFontSize")
      If UserSettings.KeyExists(GUID & "_liChartTitleFontFamily") Then m_Title.FontName = If(UserSettings.GetString(GUID & "_liChartTitleFontFamily"), "")
      If UserSettings.KeyExists(GUID & "_liChartTitleFontStyle") Then m_Title.m_FontStyle = CType(UserSettings.GetInteger(GUID & "_liChartTitleFontStyle"), FontStyle)
      m_Title.SetFont(False)

      ' Axes

      If UserSettings.KeyExists(GUID & "_ChartXVisible") Then m_Axes.m_X.m_Visible = UserSettings.GetBoolean(GUID & "_ChartXVisible")
      If UserSettings.KeyExists(GUID & "_ChartXMajorGridlines") Then m_Axes.m_X.m_ShowMajorGridlines = UserSettings.GetBoolean(GUID & "_ChartXMajorGridlines")
      If UserSettings.KeyExists(GUID & "_ChartXTimeScaleType") Then m_Axes.m_X.m_Type = CType(UserSettings.GetInteger(GUID & "_ChartXTimeScaleType"), ChartAxes.Axis.X.Type)

      If UserSettings.KeyExists(GUID & "_ChartYVisible") Then m_Axes.m_Y.m_Visible = UserSettings.GetBoolean(GUID & "_ChartYVisible")
      If UserSettings.KeyExists(GUID & "_ChartYMajorGridlines") Then m_Axes.m_Y.m_ShowMajorGridlines = UserSettings.GetBoolean(GUID & "_ChartYMajorGridlines")
      If UserSettings.KeyExists(GUID & "_ChartYAuto") Then m_Axes.m_Y.m_IsAutomatic = UserSettings.GetBoolean(GUID & "_ChartYAuto")
      If UserSettings.KeyExists(GUID & "_ChartYAutoFrom0") Then m_Axes.m_Y.m_IsAutoFrom0 = UserSettings.GetBoolean(GUID & "_ChartYAutoFrom0")
      If UserSettings.KeyExists(GUID & "_ChartYMax") Then m_Axes.m_Y.m_MaxEntered = CType(UserSettings.GetLong(GUID & "_ChartYMax"), Decimal)
      If UserSettings.KeyExists(GUID & "_ChartYMin") Then m_Axes.m_Y.m_MinEntered = CType(UserSettings.GetLong(GUID & "_ChartYMin"), Decimal)

      If UserSettings.KeyExists(GUID & "_ChartSelectedSerieKey") Then
        Dim InternalName As String = UserSettings.GetString(GUID & "_ChartSelectedSerieKey")
        ' Looks the serie up by internal name; an empty stored key leaves the current selection.
        If InternalName <> "" Then m_SelectedSerie = Series.Item(InternalName)
      End If

      ' Load Organize Series window info
      If UserSettings.KeyExists(GUID & "_ChartSeriesProps") Then
        LoadSerieUserSettings(UserSettings.GetTable(GUID & "_ChartSeriesProps"))
      End If

      LoadUserDBFilters()

    Catch ex As Exception
      m_Portal.Trace.Log(ex, Me)
      ' One bad value discards all of this control's user settings, because RestoreLayout removes
      ' every GUID-prefixed key and re-applies the default layout.
      RestoreLayout()
    Finally
      m_IgnorePropertyChange = False
    End Try
  End Sub

  Friend Sub LoadUserDBFilters()
    ' Filters are loaded from and saved to the same UserSettings store as the other chart keys.
    m_DatabaseFilters.LoadUserSettings(UserSettings)
  End Sub

  Friend Sub SaveUserDBFilters()
    m_DatabaseFilters.SaveUserSettings(UserSettings)
  End Sub

  Protected Overrides Sub OnMouseDown( _
                                     ByVal x As Integer, _
                                     ByVal y As Integer, _
                                     ByVal Buttons As MouseButtons _
                                     )
    ' Only the right button counts, and the press must lie strictly more than 5 pixels inside
    ' every edge; for a width of 200, x from 6 to 194 qualifies.
    If (Buttons = MouseButtons.Right) AndAlso _
       (x > 5) AndAlso _
       (x < (Size.Width - 5)) AndAlso _
       (y > 5) AndAlso _
       (y < (Size.Height - 5)) _
       Then
      ' Only a flag is set here; the menu appears on release.
      m_ShowContextMenu = True
    End If
  End Sub

  Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
    If m_ShowContextMenu Then
      ' Cleared first, so each press shows the menu at most once.
      m_ShowContextMenu = False

      Dim MenuBar As New Tools.MenuBar
      ' The Copy item is registered once per GUID in the shared MenuItem collection and reused,
      ' while each release builds a fresh MenuBar.
      If Not MenuItem.KeyExists(GUID & "Copy") Then
        MenuItem.Add(GUID & "Copy", "Copy", "copy", "Copy to Clipboard")
      End If
      MenuBar.Add(MenuItem.Item(GUID & "Copy"))

      MenuBar.ShowPopUp()
    End If
  End Sub

  Private Function FindToolTipPos( _
                                 ByVal X As Integer, _
                                 ByVal Y As Integer, _
                                 ByRef FoundIndex As Integer, _
                                 ByRef Region As RegionInfo _
                                 ) As Boolean
    If Series.Count > 0 Then
      ' Series are searched from the last index to the first, as are points and data rows within
      ' each, and the first hit wins. FoundIndex and Region return the matching index and region;
      ' on a miss they hold whatever the loops last left.
      For SerieIndex As Integer = Series.Count - 1 To 0 Step -1
        Dim _Serie As ChartSeries.Serie = Series.Item(SerieIndex)
        If IsAvailable(_Serie) Then
          Select Case _Serie.RenderHint.Renderer.m_Type
            Case ChartRenderer.Type.Donut
              Dim PointCount As Integer = _Serie.m_X.Count
              ' A donut serie with no points ends the whole search with False, so series with
              ' lower indices are not examined; the same holds for other series with no data rows.
              If PointCount <= 0 Then Return False
              For I As Integer = (PointCount - 1) To 0 Step -1
                With _Serie
                  Region = .m_XRegions(I)
                  If Not Region.m_DataMultipleRegions Is Nothing Then
                    For FoundIndex = Region.m_DataMultipleRegions.Length - 1 To 0 Step -1
                      If Not (Region.m_DataMultipleRegions(FoundIndex) Is Nothing) Then
                        If Region.m_DataMultipleRegions(FoundIndex).IsVisible(CSng(X), CSng(Y)) Then
                          Return True
                        End If
                      End If
                    Next
                  End If
                End With
              Next
            Case Else
              If Not (_Serie.m_Datarows.Count > 0) Then Return False
              For DataRowIndex As Integer = _Serie.m_Datarows.Count - 1 To 0 Step -1
                Region = _Serie.m_Datarows(DataRowIndex).m_Region
                Select Case _Serie.RenderHint.Renderer.m_Type
                  Case ChartRenderer.Type.LineBroken, ChartRenderer.Type.LineCurve
                    ' Check lines first
                    If Not (Region.m_DataMultiplePath Is Nothing) Then
                      For FoundIndex = Region.m_DataMultiplePath.Length - 1 To 0 Step -1
                        If Not (Region.m_DataMultiplePath(FoundIndex) Is Nothing) Then
                          Try
                            ' The line path test takes a Graphics built from the chart bitmap. A
                            ' failure is traced and that path is treated as not hit.
                            Using G As Graphics = Graphics.FromImage(GetBitmap())
                              If Region.m_DataMultiplePath(FoundIndex).IsVisible(X, Y, G) Then
                                Return True
                              End If
                            End Using
                          Catch ex As Exception
                            m_Portal.Trace.BW2Trace(ex, Me)
                          End Try
                        End If
                      Next
                    End If
                    ' After the line paths, the row's own data region is tested; it is the region
                    ' the tooltip branch checks first.
                    If (Not (Region.m_DataRegion Is Nothing)) AndAlso (Region.m_DataRegion.IsVisible(CSng(X), CSng(Y))) Then
                      Return True
                    End If
                  Case Else
                    If Not (Region.m_DataMultipleRegions Is Nothing) Then
                      For FoundIndex = Region.m_DataMultipleRegions.Length - 1 To 0 Step -1
                        If Not (Region.m_DataMultipleRegions(FoundIndex) Is Nothing) Then
                          If Region.m_DataMultipleRegions(FoundIndex).IsVisible(CSng(X), CSng(Y)) Then
                            Return True
                          End If
                        End If
                      Next
                    End If
                End Select
              Next
          End Select
        End If
      Next
    End If
    Return False
  End Function

  Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
    Dim Legend = New Rectangle(m_Legend.m_Pos, m_Legend.m_Size)
    Dim DrawArea = New Rectangle(m_DrawArea.m_Pos, m_DrawArea.m_Size)
    ' The legend is tested before the draw area, so it wins where they overlap; outside both, the
    ' current tooltip is left unchanged.
    If Legend.Contains(x, y) Then
      Dim ToolTip As String = m_Legend.GetToolTip(x, y)
      If ToolTip = "" Then
        Container.ToolTipTextDeActivate()
      Else
        Container.ToolTipTextActivate(ToolTip)
      End If
    ElseIf DrawArea.Contains(x, y) Then
      Dim FoundIndex As Integer = 0
      Dim Region As RegionInfo
      If FindToolTipPos(x, y, FoundIndex, Region) Then
        ' Tooltip text depends on which region fields are set. With values(2) = "15", XNames(2) =
        ' "Mar" and row name "Sales", the result is "15 (Sales, Mar)".
        If Not (Region.m_DataRegion Is Nothing) Then
          Container.ToolTipTextActivate(Region.m_DatarowName.Trim)
        ElseIf Region.m_XNames Is Nothing Then
          Container.ToolTipTextActivate(Region.m_Values(FoundIndex) + " (" + Region.m_DataRowNames(FoundIndex).Trim + ", " + Region.m_XName.Trim + ")")
        ElseIf (Region.m_XNames.Length > 0) AndAlso _
               (Region.m_Values.Length > 0) Then
          ' With an empty row name the text drops it, giving "15 (Mar)".
          If Region.m_DatarowName = "" Then
            Container.ToolTipTextActivate(Region.m_Values(FoundIndex) + " (" + Region.m_XNames(FoundIndex).Trim + ")")
          Else
            Container.ToolTipTextActivate(Region.m_Values(FoundIndex) + " (" + Region.m_DatarowName.Trim + ", " + Region.m_XNames(FoundIndex).Trim + ")")
          End If
        End If
      Else
        ' No region under the pointer inside the draw area hides the tooltip.
        Container.ToolTipTextDeActivate()
      End If
    End If
  End Sub

End Class
End Namespace
