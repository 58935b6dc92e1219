' Keeps the chart's edit dialog in step with its state, supplies the option lists used by its
' editors, and saves and restores the chart layout as a versioned binary stream. The change
' handlers read the current axis, toolbar and series values and push them through
' EditPropertyChangedInner and EditControlChangedInner, whose fourth argument is the read-only
' flag. Axis minimum and maximum handlers check m_IgnorePropertyChange, which SerieSQLChanged
' raises while it reloads data. OnGetLayoutStream and OnSetLayoutStream must write and read fields
' in exactly the same order, with OldSetLayoutStream taking over for streams of version 7 or
' lower.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Globalization
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.TooltipComponent

Namespace Controls
  Partial Public Class Chart
    Inherits Forms.Control
    Implements Forms.IFilterableControl

    ' These fields are declared in Chart.vb, with their initial values; this repeat of them is
    ' left out of the build.
#If CHART_FIELDS_REPEATED Then
    Friend m_TBHidePageSeries As Boolean, m_TBHidePageAxis As Boolean, m_TBHidePageCommon As Boolean,
      m_TBHideSubContainerColorPalette As Boolean, m_TBHideSubContainerRenderer As Boolean
#End If

    ''' <summary>
    ''' Updates the axis editors after the axis's m_Visible flag changes. Only m_Y counts as linear
    ''' and only m_X as time; any other axis matches neither, so no property is touched and every
    ''' input control receives False.
    ''' </summary>
    Friend Sub AxisVisiblityChanged(ByVal BItem As BusinessItem, ByVal Axis As ChartAxes.Axis)
      Dim IsLinear As Boolean = Axis Is m_Axes.m_Y
      Dim IsTime As Boolean = Axis Is m_Axes.m_X

      ' While the axis is visible, the linear axis only frees the Automatic switch and lets
      ' AxisAutomaticChanged decide about the remaining range fields.
      If Axis.m_Visible = True Then
        If IsLinear Then
          EditPropertyChangedInner(BItem.Properties, "ChartAxisAutomatic", CType(Axis, ChartAxes.Axis.Y).m_IsAutomatic, False, Nothing)
          Me.AxisAutomaticChanged(BItem, Axis)
        ElseIf IsTime Then
          EditPropertyChangedInner(BItem.Properties, "ChartAxisType", CType(Axis, ChartAxes.Axis.X).m_Type, False, Nothing)
          ' The value format stays read-only in the Normal style and can only be edited in the
          ' other styles.
          EditPropertyChangedInner(BItem.Properties, "TimeScaleAxisValueFormat", Axis.m_ValueFormat, m_Style = Chart.Style.Normal, Nothing)
        End If
      Else
        If IsLinear Then
          Dim A As ChartAxes.Axis.Y = CType(Axis, ChartAxes.Axis.Y)
          EditPropertyChangedInner(BItem.Properties, "ChartAxisAutomatic", A.m_IsAutomatic, True, Nothing)
          EditPropertyChangedInner(BItem.Properties, "ChartAxisAutoFrom0", A.m_IsAutoFrom0, True, Nothing)
          EditPropertyChangedInner(BItem.Properties, "ChartAxisMax", A.MaxCalculated, True, Nothing)
          EditPropertyChangedInner(BItem.Properties, "ChartAxisMin", A.MinCalculated, True, Nothing)
        ElseIf IsTime Then
          EditPropertyChangedInner(BItem.Properties, "ChartAxisType", CType(Axis, ChartAxes.Axis.X).m_Type, True, Nothing)
          EditPropertyChangedInner(BItem.Properties, "TimeScaleAxisValueFormat", Axis.m_ValueFormat, True, Nothing)
        End If
      End If

      ' Each input control gets the same flag twice, True only for the axis it belongs to. The
      ' type input belongs to the X axis and the four range inputs to the Y axis.
      EditControlChangedInner(BItem.Host, "InputChartAxisType", IsTime, IsTime, Nothing)
      EditControlChangedInner(BItem.Host, "InputChartAxisAutomatic", IsLinear, IsLinear, Nothing)
      EditControlChangedInner(BItem.Host, "InputChartAxisAutoFrom0", IsLinear, IsLinear, Nothing)
      EditControlChangedInner(BItem.Host, "InputChartAxisMax", IsLinear, IsLinear, Nothing)
      EditControlChangedInner(BItem.Host, "InputChartAxisMin", IsLinear, IsLinear, Nothing)
    End Sub

    ''' <summary>
    ''' Accepts a new entered maximum and keeps it above the entered minimum. Any repair is written
    ''' back to the ChartAxisMax property so the editor shows the value actually used.
    ''' </summary>
    Private Sub AxisMaxChanged(ByVal BItem As BusinessItem, ByVal Axis As ChartAxes.Axis, ByVal NewValue As Object)
      If m_IgnorePropertyChange Then Exit Sub
      Try
        ' A value that CDec cannot convert falls back to the calculated maximum. The range checks
        ' below then run on that fallback as well.
        Axis.m_MaxEntered = CDec(NewValue)
      Catch ex As Exception
        Axis.m_MaxEntered = Axis.MaxCalculated
        BItem.Properties("ChartAxisMax").Value = Axis.m_MaxEntered
      End Try
      ' Example: min 0 and max 0 gives max 10. Min 5 with an entered max of 3 gives max 15.
      If Axis.m_MaxEntered = 0 AndAlso Axis.m_MinEntered = 0 Then
        Axis.m_MaxEntered = 10
        BItem.Properties("ChartAxisMax").Value = Axis.m_MaxEntered
      ElseIf Axis.m_MaxEntered <= Axis.m_MinEntered Then
        Axis.m_MaxEntered = Axis.m_MinEntered + 10
        BItem.Properties("ChartAxisMax").Value = Axis.m_MaxEntered
      End If
    End Sub

    ''' <summary>
    ''' Mirror of AxisMaxChanged for the minimum. When both ends are zero it is the maximum that is
    ''' raised to 10, and the minimum stays 0.
    ''' </summary>
    Private Sub AxisMinChanged(ByVal BItem As BusinessItem, ByVal Axis As ChartAxes.Axis, ByVal NewValue As Object)
      If m_IgnorePropertyChange Then Exit Sub
      Try
        Axis.m_MinEntered = CDec(NewValue)
      Catch ex As Exception
        Axis.m_MinEntered = Axis.MinCalculated
        BItem.Properties("ChartAxisMin").Value = Axis.m_MinEntered
      End Try
      If Axis.m_MinEntered = 0 AndAlso Axis.m_MaxEntered = 0 Then
        Axis.m_MaxEntered = 10
        BItem.Properties("ChartAxisMax").Value = Axis.m_MaxEntered
      ElseIf Axis.m_MinEntered >= Axis.m_MaxEntered Then
        Axis.m_MinEntered = Axis.m_MaxEntered - 10
        BItem.Properties("ChartAxisMin").Value = Axis.m_MinEntered
      End If
    End Sub

    ''' <summary>
    ''' Fill loads the toolbar flag into the editor. Change applies a new value, and a Change with
    ''' no value returns before anything is updated. Any other mode skips both branches but still
    ''' refreshes the dependent options.
    ''' </summary>
    Private Sub TBChanged(ByVal EditItem As BusinessItem, ByVal Handling As Chart.EditModeType,
                          Optional ByVal NewValue As Object = Nothing)
      Select Case Handling
        Case Chart.EditModeType.Fill
          EditPropertyChangedInner(EditItem.Properties, "ChartTBVisible", Me.ToolbarVisible, False, Nothing)
        Case Chart.EditModeType.Change
          If NewValue Is Nothing Then
            Exit Sub
          Else
            Me.ToolbarVisible = CType(NewValue, Boolean)
          End If
      End Select

      ' Every toolbar sub-option is locked while the toolbar is hidden, and editable again once it
      ' is shown.
      EditPropertyChangedInner(EditItem.Properties, "ChartTBHidePageCommon", m_TBHidePageCommon,
                               Not Me.ToolbarVisible, Nothing)
      EditPropertyChangedInner(EditItem.Properties, "ChartTBHidePageSeries", m_TBHidePageSeries,
                               Not Me.ToolbarVisible, Nothing)
      EditPropertyChangedInner(EditItem.Properties, "ChartTBHidePageAxis", m_TBHidePageAxis, Not Me.ToolbarVisible, Nothing)
      EditPropertyChangedInner(EditItem.Properties, "ChartTBHideSubContainerColorPalette",
                               m_TBHideSubContainerColorPalette, Not Me.ToolbarVisible, Nothing)
      EditPropertyChangedInner(EditItem.Properties, "ChartTBHideSubContainerRenderer",
                               m_TBHideSubContainerRenderer, Not Me.ToolbarVisible, Nothing)
      EditPropertyChangedInner(EditItem.Properties, "ChartTBShowFilters", m_TBShowFilters, Not Me.ToolbarVisible, Nothing)
    End Sub

    ''' <summary>
    ''' Sets the series legend checkbox. When the chart has a legend, the caller's read-only flag is
    ''' used as it is.
    ''' </summary>
    Friend Sub SerieLegendVisibilityChanged(ByVal BItem As BusinessItem, ByVal RendererType As ChartRenderer.Type,
                                            ByVal Visible As Boolean, ByVal HasLegend As Boolean,
                                            Optional ByVal IsReadOnly As Boolean = False)
      If HasLegend Then
        EditPropertyChangedInner(BItem.Properties, "ChartSerieLegendVisible", Visible, IsReadOnly, Nothing)
        Exit Sub
      End If

      ' Without a legend, the checkbox is only editable for Pie and Donut, and only if the caller
      ' did not already ask for read-only. Example: a Bar series with no legend is forced
      ' read-only.
      If Not IsReadOnly Then
        IsReadOnly = True
        Select Case RendererType
          Case ChartRenderer.Type.Pie, ChartRenderer.Type.Donut : IsReadOnly = False
        End Select
      End If

      EditPropertyChangedInner(BItem.Properties, "ChartSerieLegendVisible", Visible, IsReadOnly, Nothing)
    End Sub

    ''' <summary>
    ''' Builds the inscription choices for a series. The first choice always has key 0 and an empty
    ''' text, and Values and Names are added only on request.
    ''' </summary>
    Friend Sub SerieChartInscriptionChanged(ByVal BItem As BusinessItem,
                                            ByVal SelectedInscription As ChartSeries.Serie.InscriptionType,
                                            ByVal [ReadOnly] As Boolean, Optional ByVal AddValues As Boolean = False,
                                            Optional ByVal AddNames As Boolean = False)
      Dim List As New ListItems(True)
      List.Add(0, "")
      If AddValues Then List.Add(CType(ChartSeries.Serie.InscriptionType.Values, Integer),
                                 ChartSeries.Serie.InscriptionType.Values.ToString)
      If AddNames Then List.Add(CType(ChartSeries.Serie.InscriptionType.Names, Integer),
                                ChartSeries.Serie.InscriptionType.Names.ToString)

      ' A selection that is not offered falls back to None. For example, Names with AddNames False
      ' is shown as None.
      If Not List.KeyExists(CType(SelectedInscription, Integer)) Then _
        SelectedInscription = ChartSeries.Serie.InscriptionType.None
      EditPropertyChangedInner(BItem.Properties, "liChartInscr", SelectedInscription, [ReadOnly], List)
    End Sub

    ''' <summary>
    ''' The line-width input differs between the chart edit item and the toolbar item. In both cases
    ''' its second flag is True and its third is True only for the Line renderer.
    ''' </summary>
    Friend Sub SerieChartLineSizeChanged(ByVal BItem As BusinessItem, ByVal RendererType As ChartRenderer.Type, ByVal Value As Integer, ByVal [ReadOnly] As Boolean)

      If TypeOf BItem Is Design.EditChartItem Then
        EditControlChangedInner(BItem.Host, "ChartSeriesLineWidth", True, RendererType = ChartRenderer.Type.Line, Nothing)
      Else
        EditControlChangedInner(BItem.Host, "ChartTBLineWidth", True, RendererType = ChartRenderer.Type.Line, Nothing)
      End If
      If RendererType = ChartRenderer.Type.Line Then
        EditPropertyChangedInner(BItem.Properties, "ChartLineWidth", Value, [ReadOnly], Nothing)
      Else
        BItem.Properties("ChartLineWidth").ReadOnly = True
      End If
    End Sub

    ''' <summary>
    ''' Reloads the data after a series query changes and then refreshes that series' editor.
    ''' </summary>
    Private Sub SerieSQLChanged(ByVal EditItem As BusinessItem, ByVal Serie As ChartSeries.Serie)
      Try
        ' Property-change handlers check this flag, so values written back during the refresh are
        ' not treated as user edits.
        m_IgnorePropertyChange = True
        ' Balloons are hidden first unless the edit item asks to keep them.
        If Not CType(EditItem, Design.EditChartItem).m_IgnoreHideBalloons Then
          HideBalloons(Nothing)
        End If
        Me.RefreshData()
        Me.SetSerie(EditItem, Serie)
      Catch ex As Exception
        m_Portal.Trace.BW2Trace(ex, Me)
      Finally
        m_IgnorePropertyChange = False
      End Try
    End Sub

    ''' <summary>
    ''' Lists every installed font family, with each family's name used as both key and text.
    ''' </summary>
    Friend Function GetFontNameList() As ListItems
      Dim List As New ListItems(True)
      For Each I As FontFamily In FontFamily.Families : List.Add(I.Name, I.Name) : Next
      Return List
    End Function

    ''' <summary>
    ''' Lists the FontStyle values, each keyed by its integer value and labelled with its enum name.
    ''' </summary>
    Friend Function GetFontList() As listitems
      Dim List As New ListItems(True)
      List.Add(CType(FontStyle.Bold, Integer), FontStyle.Bold.ToString)
      List.Add(CType(FontStyle.Italic, Integer), FontStyle.Italic.ToString)
      List.Add(CType(FontStyle.Regular, Integer), FontStyle.Regular.ToString)
      List.Add(CType(FontStyle.Strikeout, Integer), FontStyle.Strikeout.ToString)
      List.Add(CType(FontStyle.Underline, Integer), FontStyle.Underline.ToString)
      Return List
    End Function

    ''' <summary>
    ''' Renderer choices are keyed by the renderer type's integer value, each with a text key and an
    ''' icon.
    ''' </summary>
    Friend Function GetRendererList() As ListItems
      Dim LI As New ListItems(True)
      LI.Add(CType(ChartRenderer.Type.Bar, Integer), "BW2ChartRendererBar", m_BarIcon)
      LI.Add(CType(ChartRenderer.Type.StackedBar, Integer), "BW2ChartRendererStackedBar", m_StackedBarIcon)
      LI.Add(CType(ChartRenderer.Type.Line, Integer), "BW2ChartRendererLine", m_LineIcon)
      LI.Add(CType(ChartRenderer.Type.Area, Integer), "BW2ChartRendererArea", m_AreaIcon)
      LI.Add(CType(ChartRenderer.Type.Pie, Integer), "BW2ChartRendererPie", m_PieIcon)
      LI.Add(CType(ChartRenderer.Type.Donut, Integer), "BW2ChartRendererDonut", m_DonutIcon)
      Return LI
    End Function

    ''' <summary>
    ''' Offers the same palettes in the same order either way; ShowIcons only adds the third string
    ''' argument to each entry.
    ''' </summary>
    Friend Function GetColorPaletteList(ByVal ShowIcons As Boolean) As ListItems
      Dim LI As New ListItems(True)
      If ShowIcons Then
        LI.Add(CType(ChartSeries.Serie.Colors.Type.Colorful, Integer), "BW2ChartColorPaletteColorful", "PaletteFat")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.PastelShade, Integer), "BW2ChartColorPalettePastelShade", "PalettePastelle")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.HighContrast, Integer), "BW2ChartColorPaletteHighContrast", "PaletteHighContrast")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniBlue, Integer), "BW2ChartColorPaletteUniBlue", "PaletteUniBlue")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniGreen, Integer), "BW2ChartColorPaletteUniGreen", "PaletteUniGreen")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniRed, Integer), "BW2ChartColorPaletteUniRed", "PaletteUniRed")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniYellow, Integer), "BW2ChartColorPaletteUniYellow", "PaletteUniYellow")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesBlue, Integer), "BW2ChartColorPaletteShadesBlue", "PaletteShadesBlue")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesGreen, Integer), "BW2ChartColorPaletteShadesGreen", "PaletteShadesGreen")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesRed, Integer), "BW2ChartColorPaletteShadesRed", "PaletteShadesRed")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesYellow, Integer), "BW2ChartColorPaletteShadesYellow", "PaletteShadesYellow")
      Else
        LI.Add(CType(ChartSeries.Serie.Colors.Type.Colorful, Integer), "BW2ChartColorPaletteColorful")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.PastelShade, Integer), "BW2ChartColorPalettePastelShade")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.HighContrast, Integer), "BW2ChartColorPaletteHighContrast")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniBlue, Integer), "BW2ChartColorPaletteUniBlue")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniGreen, Integer), "BW2ChartColorPaletteUniGreen")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniRed, Integer), "BW2ChartColorPaletteUniRed")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.UniYellow, Integer), "BW2ChartColorPaletteUniYellow")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesBlue, Integer), "BW2ChartColorPaletteShadesBlue")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesGreen, Integer), "BW2ChartColorPaletteShadesGreen")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesRed, Integer), "BW2ChartColorPaletteShadesRed")
        LI.Add(CType(ChartSeries.Serie.Colors.Type.ShadesYellow, Integer), "BW2ChartColorPaletteShadesYellow")
      End If
      Return LI
    End Function

    ''' <summary>
    ''' Inscriptions are offered only for the Bar renderer and for no other type.
    ''' </summary>
    Friend Function IsChartInscriptionAvailable(ByVal RendererType As ChartRenderer.Type) As Boolean
      Select Case RendererType
        Case ChartRenderer.Type.Bar : Return True
        Case Else : Return False
      End Select
    End Function

    ''' <summary>
    ''' Writes the current layout. The leading Int32 11 is the version that OnSetLayoutStream reads
    ''' first, and every later field must keep this order for the reader to stay aligned.
    ''' </summary>
    Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
      Writer.Write(11)

      ' A missing caption key is written as an empty string, so that Write gets a string and the
      ' reader always finds one.
      Writer.Write(If(m_Title.CaptionKey, ""))
      Writer.Write(m_Title.FontSize)
      Writer.Write(m_Title.FontName)
      Writer.Write(CInt(m_Title.m_FontStyle))

      Writer.Write(Me.ToolbarVisible)
      Writer.Write(m_TBHidePageSeries)
      Writer.Write(m_TBHidePageAxis)
      Writer.Write(m_TBHidePageCommon)
      Writer.Write(m_TBHideSubContainerColorPalette)
      Writer.Write(m_TBHideSubContainerRenderer)
      ' A fixed False fills the slot that OnSetLayoutStream reads and discards after the toolbar
      ' flags.
      Writer.Write(False)

      Me.m_Axes.WriteToStream(Writer)
      Me.m_Legend.WriteToStream(Writer)
      Me.Series.WriteToStream(Writer)

      ' The style is written as one byte to match the ReadByte in OnSetLayoutStream.
      Writer.Write(CByte(m_Style))
      Writer.Write(If(m_TimeScale_Legend_SQL, ""))
      Writer.Write(If(m_TimeScale_Legend_TransFormat, ""))
      ' The filter currently selected is saved, and on load it becomes the filter's default key.
      Writer.Write(If(m_DatabaseFilters.SelectedFilterGUID, ""))
      Writer.Write(m_TBShowFilters)

      ' The default layout is saved after each time the stream is written.
      Me.SaveDefaultLayout()
    End Sub

    ''' <summary>
    ''' Reads layouts of version 0 through 7. Each higher version appends blocks, so every block is
    ''' gated on the version. Values that no longer have a place in the chart are still read and
    ''' dropped to keep the reader aligned.
    ''' </summary>
    Private Sub OldSetLayoutStream(ByVal Version As Integer, ByRef Reader As System.IO.BinaryReader)
      Dim Holder As New Holder
      Dim Holders As New ArrayList
      Dim Count As Integer = 0

      If Version >= 0 Then
        ' Toolbar visibility sits between two booleans that are read and ignored.
        Reader.ReadBoolean()
        Me.ToolbarVisible = Reader.ReadBoolean()
        Reader.ReadBoolean()

        Me.m_Axes.m_X.m_Visible = Reader.ReadBoolean
        Me.m_Axes.m_Y.m_Visible = Reader.ReadBoolean
        Me.m_Axes.m_Y.m_IsAutomatic = Reader.ReadBoolean
        Me.m_Axes.m_Y.m_MaxEntered = Reader.ReadDecimal
        Me.m_Axes.m_Y.m_MinEntered = Reader.ReadDecimal

        m_Title.SetCaption(Reader.ReadString())
        m_Title.FontSize = Reader.ReadInt32
        m_Title.FontName = Reader.ReadString
        m_Title.m_FontStyle = CType(Reader.ReadInt32, FontStyle)
        m_Title.SetFont(False)
        ' Series names come as a separate list and are matched to the series below by position.
        Dim SerieNames As New ArrayList
        Count = Reader.ReadInt32
        For I As Integer = 0 To Count - 1 : SerieNames.Add(Reader.ReadString) : Next
        Count = Reader.ReadInt32
        For I As Integer = 0 To Count - 1
          Dim Serie As New ChartSeries.Serie(Series)
          Serie.m_InternalName = CStr(SerieNames.Item(I))
          Serie.m_SQLSelect = Reader.ReadString
          Serie.m_SQLWhere = Reader.ReadString
          Serie.m_SQLGroupBy = Reader.ReadString
          Serie.m_SQLOrderBy = Reader.ReadString
          Serie.m_SQLHaving = Reader.ReadString
          ' In VB the For upper bound is evaluated once, so each of these lines reads one count
          ' and then skips that many strings.
          For J As Integer = 0 To Reader.ReadInt32 - 1 : Reader.ReadString() : Next
          For J As Integer = 0 To Reader.ReadInt32 - 1 : Reader.ReadString() : Next
          For J As Integer = 0 To Reader.ReadInt32 - 1 : Reader.ReadString() : Next
          ' The column names are kept in Holders and turned into real columns only after every
          ' versioned block has been read, because the column details arrive in the version 7
          ' block.
          Holder.XInternalName = Reader.ReadString
          Holder.LegendInternalName = Reader.ReadString
          Holder.ValueInternalName = Reader.ReadString
          Holders.Add(Holder)
          ' The renderer name is trimmed and lower-cased with the invariant culture, so " Bar "
          ' still matches. An unknown name becomes Bar.
          Select Case Reader.ReadString.Trim.ToLower(CultureInfo.InvariantCulture)
            Case "area" : Serie.RenderHint.SetRenderer(ChartRenderer.Type.Area)
            Case "bar" : Serie.RenderHint.SetRenderer(ChartRenderer.Type.Bar)
            Case "donut" : Serie.RenderHint.SetRenderer(ChartRenderer.Type.Donut)
            Case "line" : Serie.RenderHint.SetRenderer(ChartRenderer.Type.Line)
            Case "pie" : Serie.RenderHint.SetRenderer(ChartRenderer.Type.Pie)
            Case "stackedbar" : Serie.RenderHint.SetRenderer(ChartRenderer.Type.StackedBar)
            Case Else : Serie.RenderHint.SetRenderer(ChartRenderer.Type.Bar)
          End Select

          For J As Integer = 0 To Reader.ReadInt32 - 1 : Reader.ReadString() : Next
          ' The inscription is stored either as a number or as an enum name. Any other text
          ' becomes None.
          Dim InscrString As String = Reader.ReadString
          If IsNumeric(InscrString) Then
            Serie.m_Inscription = CType(InscrString, ChartSeries.Serie.InscriptionType)
          Else
            Select Case InscrString
              Case ChartSeries.Serie.InscriptionType.Names.ToString : Serie.m_Inscription = _
                ChartSeries.Serie.InscriptionType.Names
              Case ChartSeries.Serie.InscriptionType.Values.ToString : Serie.m_Inscription = _
                ChartSeries.Serie.InscriptionType.Values
              Case Else : Serie.m_Inscription = ChartSeries.Serie.InscriptionType.None
            End Select
          End If
          Serie.m_Colors.SetColors(CType(Reader.ReadInt32, ChartSeries.Serie.Colors.Type), 0)
          Serie.LineSize = Reader.ReadInt32()
          Me.Series.Add(Serie)
        Next
      End If

      ' Version 1 added the axis gridline flags and, per series, the legend, exception and
      ' transparency values.
      If Version > 0 Then
        Me.m_Axes.m_Y.m_IsAutoFrom0 = Reader.ReadBoolean()
        Me.m_Axes.m_Y.m_ShowMajorGridlines = Reader.ReadBoolean()
        For I As Integer = 0 To Count - 1
          With Me.Series.Item(I)
            .m_Legend.m_Visible = Reader.ReadBoolean
            .m_ChartException = Reader.ReadBoolean
            Dim HasColorAlpha As Boolean = Reader.ReadBoolean
            ' The stored alpha on a 0–255 scale becomes a percentage. Example: 128/255*100 = 50.2,
            ' which rounds to 50.
            Dim AlphaColorValue As Integer = CInt(Reader.ReadInt32 / 255 * 100)
            If HasColorAlpha Then
              .TransparencyValue = AlphaColorValue
            Else
              ' A series without a stored alpha is set to 100.
              .TransparencyValue = 100
            End If
          End With
        Next
      End If

      ' Version 2 stored one boolean per series, which is skipped here.
      If Version > 1 Then
        For I As Integer = 0 To Count - 1
          Reader.ReadBoolean()
        Next
      End If

      ' Version 3 added two string lists per series, both skipped, and the X and legend
      ' translation formats, which are stored in that series' holder.
      If Version > 2 Then
        For I As Integer = 0 To Count - 1
          For J As Integer = 0 To Reader.ReadInt32 - 1 : Reader.ReadString() : Next
          For J As Integer = 0 To Reader.ReadInt32 - 1 : Reader.ReadString() : Next

          Dim H As Holder = CType(Holders.Item(I), Holder)
          With H
            .XTransFormat = Reader.ReadString
            .LegendTransFormat = Reader.ReadString
          End With
          Holders.Item(I) = H
        Next
      End If

      ' Version 4 added the X gridline flag and per-series captions between two values that are
      ' skipped.
      If Version > 3 Then
        Reader.ReadBoolean()
        Me.m_Axes.m_X.m_ShowMajorGridlines = Reader.ReadBoolean()
        Reader.ReadInt32()
        For I As Integer = 0 To Count - 1 : Me.Series.Item(I).SetCaption(Reader.ReadString) : Next
      End If

      ' Version 5 added the toolbar page flags, with a skipped boolean in the middle, and a
      ' per-series enabled flag.
      If Version > 4 Then
        m_TBHidePageSeries = Reader.ReadBoolean()
        m_TBHidePageAxis = Reader.ReadBoolean()
        m_TBHidePageCommon = Reader.ReadBoolean()
        Reader.ReadBoolean()
        m_TBHideSubContainerColorPalette = Reader.ReadBoolean()
        m_TBHideSubContainerRenderer = Reader.ReadBoolean()

        For I As Integer = 0 To Count - 1
          Me.Series.Item(I).m_Enabled = Reader.ReadBoolean()
        Next
      End If

      If Version > 5 Then
        Reader.ReadBoolean()
        Reader.ReadString()
      End If

      ' Version 7 stored each series' available columns: internal name, display name, data type as
      ' a byte, ID flag and translation format.
      If Version > 6 Then
        For I As Integer = 0 To Count - 1
          With Me.Series.Item(I)
            For J As Integer = 0 To Reader.ReadInt32 - 1
              Dim ColAvailable As New ChartSeries.Serie.Columns.Column(.m_ColumnsAvailable)
              With ColAvailable
                .m_InternalName = Reader.ReadString
                .m_Name = Reader.ReadString
                .m_Datatype = CType(Reader.ReadByte, DataTypeEnum)
                .m_IsIDColumn = Reader.ReadBoolean
                .m_TranslationFormat = Reader.ReadString
              End With
              .m_ColumnsAvailable.Add(ColAvailable)
            Next
          End With
        Next

      End If

      ' Rebuilds each series' category and data columns from its holder, plus a value-axis column
      ' when a legend column was named. Name, data type and ID flag are copied from the available
      ' column with the same internal name when one exists.
      For I As Integer = 0 To Holders.Count - 1
        Dim H As Holder = CType(Holders.Item(I), Holder)
        Dim S As ChartSeries.Serie = Me.Series.Item(I)
        With S
          Dim ColumnX As New ChartSeries.Serie.Columns.Column(.ColumnsCategoryAxis)
          With ColumnX
            .m_InternalName = H.XInternalName
            .m_TranslationFormat = H.XTransFormat
            .m_Type = ChartSeries.Serie.Columns.Type.CategoryAxis
            Dim ColAva As ChartSeries.Serie.Columns.Column = S.m_ColumnsAvailable.Item(.m_InternalName)
            If ColAva IsNot Nothing Then
              .m_Name = ColAva.m_Name
              .m_Datatype = ColAva.m_Datatype
              .m_IsIDColumn = ColAva.m_IsIDColumn
            End If
          End With
          .ColumnsCategoryAxis.Add(ColumnX)

          ColumnX = New ChartSeries.Serie.Columns.Column(.ColumnsData)
          With ColumnX
            .m_InternalName = H.ValueInternalName
            .m_TranslationFormat = H.ValueTransFormat
            .m_Type = ChartSeries.Serie.Columns.Type.Data
            Dim ColAva As ChartSeries.Serie.Columns.Column = S.m_ColumnsAvailable.Item(.m_InternalName)
            If ColAva IsNot Nothing Then
              .m_Name = ColAva.m_Name
              .m_Datatype = ColAva.m_Datatype
              .m_IsIDColumn = ColAva.m_IsIDColumn
            End If
          End With
          .ColumnsData.Add(ColumnX)

          If H.LegendInternalName <> "" Then
            ColumnX = New ChartSeries.Serie.Columns.Column(.ColumnsValueAxis)
            With ColumnX
              .m_InternalName = H.LegendInternalName
              .m_Type = ChartSeries.Serie.Columns.Type.ValueAxis
              .m_TranslationFormat = H.LegendTransFormat
              Dim ColAva As ChartSeries.Serie.Columns.Column = S.m_ColumnsAvailable.Item(.m_InternalName)
              If ColAva IsNot Nothing Then
                .m_Name = ColAva.m_Name
                .m_Datatype = ColAva.m_Datatype
                .m_IsIDColumn = ColAva.m_IsIDColumn
              End If
            End With
            .ColumnsValueAxis.Add(ColumnX)
          End If
        End With
      Next
    End Sub

    ''' <summary>
    ''' Restores a layout written by OnGetLayoutStream or by an older version. Versions above 7 use
    ''' the block-based format, and anything lower goes through OldSetLayoutStream.
    ''' </summary>
    Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
      m_IsLayoutSet = True
      Dim Version As Integer = Reader.ReadInt32
      m_LayoutVersion = Version

      If Version > 7 Then
        m_Title.SetCaption(Reader.ReadString())
        m_Title.FontSize = Reader.ReadInt32
        m_Title.FontName = Reader.ReadString
        m_Title.m_FontStyle = CType(Reader.ReadInt32, FontStyle)
        m_Title.SetFont(False)

        Me.ToolbarVisible = Reader.ReadBoolean
        m_TBHidePageSeries = Reader.ReadBoolean()
        m_TBHidePageAxis = Reader.ReadBoolean()
        m_TBHidePageCommon = Reader.ReadBoolean()
        m_TBHideSubContainerColorPalette = Reader.ReadBoolean()
        m_TBHideSubContainerRenderer = Reader.ReadBoolean()
        ' This discarded boolean matches the fixed False written after the toolbar flags.
        Reader.ReadBoolean()

        Me.m_Axes.ReadFromStream(Reader)
        Me.m_Legend.ReadFromStream(Reader)
        Me.Series.ReadFromStream(Reader)
      Else
        OldSetLayoutStream(Version, Reader)
      End If

      ' The trailing fields are gated by version, so older streams keep the current values.
      ' Example: version 9 restores style and time-scale legend settings but keeps the filter key
      ' and the show-filters flag. Streams of version 7 or lower skip every block here.
      If Version > 8 Then
        Me.m_Style = CType(Reader.ReadByte, Chart.Style)
        Me.m_TimeScale_Legend_SQL = Reader.ReadString()
        Me.m_TimeScale_Legend_TransFormat = Reader.ReadString()
      End If

      If Version > 9 Then m_DatabaseFilters.m_DefaultSelectedKey = Reader.ReadString()
      If Version > 10 Then m_TBShowFilters = Reader.ReadBoolean()

      ' After loading, the first series is selected when series exist and none is selected yet.
      If Me.Series.Count > 0 AndAlso m_SelectedSerie Is Nothing Then
        m_SelectedSerie = Me.Series.Item(0)
      End If
    End Sub

    ''' <summary>
    ''' Adds one non-empty name to the search text, each on its own line.
    ''' </summary>
    Private Sub WriteSearchTextToText(ByVal Buf As System.Text.StringBuilder, ByVal Name As String)
      If Name = "" Then Exit Sub
      Buf.Append(Name)
      Buf.Append(ControlChars.NewLine)
    End Sub

    ''' <summary>
    ''' Adds each column's name and translation format to the search text. Names and formats are
    ''' de-duplicated in separate tables, so the same text can appear once as a name and once as a
    ''' format.
    ''' </summary>
    Private Sub WriteSearchTextToHeader(ByVal Buf As System.Text.StringBuilder, ByVal Columns As ChartSeries.Serie.Columns, ByVal Cols As Hashtable, ByVal Formats As Hashtable)
      For I As Integer = 0 To Columns.Count - 1
        With Columns.Item(I)
          Me.WriteSearchTextToColumn(Buf, .m_Name, Cols)
          Me.WriteSearchTextToColumn(Buf, .m_TranslationFormat, Formats)
        End With
      Next
    End Sub

    ''' <summary>
    ''' Skips empty names and names already in Cols. The first occurrence is recorded in the table
    ''' and appended, followed by a line break.
    ''' </summary>
    Private Sub WriteSearchTextToColumn(ByVal Buf As System.Text.StringBuilder, ByVal ColName As String, ByVal Cols As Hashtable)
      If ColName = "" Then Exit Sub
      If Cols.ContainsKey(ColName) Then Exit Sub
      Cols.Add(ColName, ColName)
      Buf.Append(ColName)
      Buf.Append(ControlChars.NewLine)
    End Sub
  End Class
End Namespace
