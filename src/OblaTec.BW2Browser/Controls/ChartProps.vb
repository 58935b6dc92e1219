' Lets the user edit a chart's settings through named business properties, with changes applied to
' the chart as they are made. OnCreate registers the properties. OnLayout gives the list-type
' properties their choices from the chart, then FillProperties copies the chart's selected series,
' column, axis and title into the fields. OnPropertyChanged sends each user edit back to the
' chart, and m_IgnoreChanges keeps the code's own writes from being treated as edits. SaveIt saves
' the chart's user settings and closes; closing without saving reloads the chart's stored
' settings, which discards the live edits.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Controls
''' <summary>
''' Works only through BusinessItem overrides and the m_Chart reference; while m_Chart is Nothing,
''' most members do nothing.
''' </summary>
Friend Class ChartProps
    Inherits BusinessItem
    Friend Event DisableTBItem(ByVal ButtonName As String)
    ''' <summary>
    ''' Raised only from OnClose, with a button name made of the chart's GUID followed by
    ''' "ChartProps".
    ''' </summary>
    Friend Event EnableTBItem(ByVal ButtonName As String)
    ''' <summary>
    ''' The chart being edited. The Hide handler below sets it to Nothing before closing, so OnClose
    ''' then skips both the reload and the toolbar event.
    ''' </summary>
    Friend WithEvents m_Chart As Chart
    ''' <summary>
    ''' While True, OnPropertyChanged ignores every change. Each method that writes fields itself
    ''' sets it around those writes and clears it in a Finally block.
    ''' </summary>
    Friend m_IgnoreChanges As Boolean = False
    ''' <summary>
    ''' Only SaveIt sets this to True; every edit that OnPropertyChanged accepts sets it back to
    ''' False. OnClose uses it to choose between keeping and discarding the chart's live state.
    ''' </summary>
    Private m_IsSaved As Boolean = False

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The flag is held True while the properties are registered, so none of these additions is
    ''' sent to the chart as an edit.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        Try
            m_IgnoreChanges = True
            Properties.Add("ChartActiveSerie", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("ChartEnabled", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("liChartColorPalette", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)
            Properties.Add("ChartTransparencyValue", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            Properties.Add("liChartRenderer", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            Properties.Add("liChartInscr", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            Properties.Add("ChartLineWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            Properties.Add("ChartSerieLegendVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ChartColumnValueFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            Properties.Add("ChartColumnTransFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)

            Properties.Add("ChartAxisVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ChartAxisMajorGridlines", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ChartAxisAutomatic", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ChartAxisAutoFrom0", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            Properties.Add("ChartAxisMax", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
            Properties.Add("ChartAxisMin", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)

            Properties.Add("ChartTitle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("ChartTitleFontSize", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            Properties.Add("liChartTitleFontStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)
            Properties.Add("liChartTitleFontFamily", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Finally
            m_IgnoreChanges = False
        End Try
    End Sub

    ''' <summary>
    ''' The base close runs first. A failure while reloading or refreshing the toolbar is swallowed,
    ''' so it never stops the close.
    ''' </summary>
    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        MyBase.OnClose(cancel)
        Try
            If m_Chart IsNot Nothing Then
                ' When not saved, the edits already applied to the chart are undone by reloading
                ' the stored user settings and refreshing the chart's data.
                If m_IsSaved = False Then
                    m_Chart.LoadUserSettings()
                    m_Chart.RefreshDataLocal()
                End If
                RaiseEvent EnableTBItem(m_Chart.GUID & "ChartProps")
                m_Chart.m_TB.Refresh()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fills the fields in a fixed order: series, then column, then axis, then title. The chart's
    ''' selected column and axis are set along the way.
    ''' </summary>
    Friend Sub FillProperties()
        If m_Chart IsNot Nothing Then
            Try
                m_IgnoreChanges = True
                SetSerie()
                ' Stays Nothing if there is no ListColumns control or no row is selected, and
                ' SetColumn(Nothing) then clears both column format fields.
                Dim Column As ChartSeries.Serie.Columns.Column = Nothing
                If Host.ControlNames.ContainsKey("ListColumns") Then
                    Dim ListColumns As ListItems = m_Chart.GetSelectedColumnsList(False)
                    CType(Host("ListColumns"), OblaTec.BW2Browser.Tools.List).Value = ListColumns
                    If ListColumns.SelectedItem IsNot Nothing Then
                        ' Each list item's Key holds the column object itself, the same object
                        ' that the RowSelect handler receives through e("Key").
                        Column = CType(ListColumns.SelectedItem.Key, ChartSeries.Serie.Columns.Column)
                    End If
                End If
                SetColumn(Column)
                If Host.ControlNames.ContainsKey("ListAxis") Then
                    CType(Host("ListAxis"), OblaTec.BW2Browser.Tools.List).Value = m_Chart.GetAxisList()
                End If
                ' Passes the chart's own current axis back in, so the axis fields are rebuilt even
                ' when the selection has not changed.
                SetAxis(m_Chart.SelectedAxis)
                ' Uses Fill mode with no value, unlike the Change mode and new value that
                ' OnPropertyChanged passes for ChartTitle.
                m_Chart.TitleChanged(Me, Chart.EditModeType.Fill, False, Nothing, True)
            Finally
                m_IgnoreChanges = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the axis as the chart's selection. With no axis, the visibility and gridline
    ''' properties are cleared, and the four input controls are addressed by control name on Host,
    ''' not by property name. With an axis, its visibility and gridline flags are loaded, and
    ''' AxisVisiblityChanged updates the fields that depend on them.
    ''' </summary>
    Private Sub SetAxis(ByVal Axis As ChartAxes.Axis)
        Try
            m_IgnoreChanges = True
            m_Chart.SelectedAxis = Axis
            If m_Chart.SelectedAxis Is Nothing Then
                m_Chart.EditPropertyChangedInner(Properties, "ChartAxisMajorGridlines", Nothing, True)
                m_Chart.EditPropertyChangedInner(Properties, "ChartAxisVisible", Nothing, True)
                m_Chart.EditControlChangedInner(Host, "InputChartAxisAutomatic", False, False, Nothing)
                m_Chart.EditControlChangedInner(Host, "InputChartAxisAutoFrom0", False, False, Nothing)
                m_Chart.EditControlChangedInner(Host, "InputChartAxisMax", False, False, Nothing)
                m_Chart.EditControlChangedInner(Host, "InputChartAxisMin", False, False, Nothing)
            Else
                m_Chart.EditPropertyChangedInner(Properties, "ChartAxisVisible", m_Chart.SelectedAxis.m_Visible, False)
                m_Chart.EditPropertyChangedInner(Properties, "ChartAxisMajorGridlines", m_Chart.SelectedAxis.m_ShowMajorGridlines, False)
                m_Chart.AxisVisiblityChanged(Me, m_Chart.SelectedAxis)
            End If
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        Finally
            m_IgnoreChanges = False
        End Try
    End Sub

    ''' <summary>
    ''' Stores the column as the chart's selection and loads its format fields. Each format value
    ''' comes with a list of choices that the chart builds for that column.
    ''' </summary>
    Private Sub SetColumn(ByVal Column As ChartSeries.Serie.Columns.Column)
        Try
            m_IgnoreChanges = True
            m_Chart.SelectedColumn = Column
            If m_Chart.SelectedColumn Is Nothing Then
                m_Chart.EditPropertyChangedInner(Properties, "ChartColumnTransFormat", Nothing, True)
                m_Chart.EditPropertyChangedInner(Properties, "ChartColumnValueFormat", Nothing, True)
            Else
                ' A translation format applies only to ID columns. For example, an ID column fills
                ' both fields, while any other column clears the translation field and fills only
                ' the value format.
                If m_Chart.SelectedColumn.m_IsIDColumn = True Then
                    m_Chart.EditPropertyChangedInner(Properties, "ChartColumnTransFormat", m_Chart.SelectedColumn.m_TranslationFormat, False, m_Chart.GetTranslationFormatList(m_Chart.SelectedColumn))
                Else
                    m_Chart.EditPropertyChangedInner(Properties, "ChartColumnTransFormat", Nothing, True)
                End If
                m_Chart.EditPropertyChangedInner(Properties, "ChartColumnValueFormat", m_Chart.SelectedColumn.m_ValueFormat, False, m_Chart.GetDataTypeFormatList(m_Chart.SelectedColumn))
            End If
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        Finally
            m_IgnoreChanges = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no series is selected, so the fields keep their earlier values. The
    ''' renderer and palette containers are shown or hidden according to the chart's m_TBHide flags.
    ''' </summary>
    Private Sub SetSerie()
        If m_Chart.SelectedSerie IsNot Nothing Then
            Try
                m_IgnoreChanges = True
                Dim Serie As ChartSeries.Serie = m_Chart.SelectedSerie
                m_Chart.EditPropertyChangedInner(Properties, "ChartActiveSerie", Serie.Caption, True)
                m_Chart.EditPropertyChangedInner(Properties, "ChartEnabled", Serie.m_Enabled, False)
                CType(Host.ControlContainer("RendererContainer"), OblaTec.BW2Browser.Forms.Container).Visible = Not m_Chart.m_TBHideSubContainerRenderer
                CType(Host.ControlContainer("ColorPaletteContainer"), OblaTec.BW2Browser.Forms.Container).Visible = Not m_Chart.m_TBHideSubContainerColorPalette
                ' For a disabled series, only the fields in containers that are shown are cleared,
                ' together with the legend field. The line size is passed as 0.
                If Serie.m_Enabled = False Then
                    If Not m_Chart.m_TBHideSubContainerRenderer Then
                        m_Chart.EditPropertyChangedInner(Properties, "liChartRenderer", Nothing, True)
                        m_Chart.EditPropertyChangedInner(Properties, "liChartInscr", Nothing, True)
                        m_Chart.SerieChartLineSizeChanged(Me, Serie.RenderHint.Renderer.m_Type, 0, True)
                    End If
                    If Not m_Chart.m_TBHideSubContainerColorPalette Then
                        m_Chart.EditPropertyChangedInner(Properties, "liChartColorPalette", Nothing, True)
                        m_Chart.EditPropertyChangedInner(Properties, "ChartTransparencyValue", Nothing, True)
                    End If
                    m_Chart.EditPropertyChangedInner(Properties, "ChartSerieLegendVisible", Nothing, True)
                Else
                    m_Chart.EditPropertyChangedInner(Properties, "liChartRenderer", Serie.RenderHint.Renderer.m_Type, False)
                    m_Chart.SerieChartLineSizeChanged(Me, Serie.RenderHint.Renderer.m_Type, Serie.LineSize, False)
                    ' Whether an inscription is possible depends on the renderer type. Without
                    ' one, InscriptionType.None is passed with different flags and the legend
                    ' argument is False.
                    If m_Chart.IsChartInscriptionAvailable(Serie.RenderHint.Renderer.m_Type) = True Then
                        m_Chart.SerieChartInscriptionChanged(Me, Serie.m_Inscription, False, True, Serie.HasLegend)
                    Else
                        m_Chart.SerieChartInscriptionChanged(Me, ChartSeries.Serie.InscriptionType.None, True, False, False)
                    End If
                    ' The palette enum is stored as an Integer, which is the form the list
                    ' property holds.
                    m_Chart.EditPropertyChangedInner(Properties, "liChartColorPalette", CType(Serie.m_Colors.Palette, Integer), False)
                    m_Chart.EditPropertyChangedInner(Properties, "ChartTransparencyValue", Serie.TransparencyValue, False)
                    m_Chart.SerieLegendVisibilityChanged(Me, Serie.RenderHint.Renderer.m_Type, Serie.m_Legend.m_Visible, Serie.HasLegend, False)
                End If
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            Finally
                m_IgnoreChanges = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the flag is clear and a chart is attached. Most names are passed on to a
    ''' matching Raise method of the chart. Title font size, line width and transparency are written
    ''' straight onto the chart objects instead.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        If m_IgnoreChanges = False Then
            If m_Chart IsNot Nothing Then
                ' Any accepted edit makes the current state unsaved again, even after an earlier
                ' save.
                m_IsSaved = False
                With m_Chart
                    Select Case sender.Name
                        Case "ChartTitle"
                            .TitleChanged(Me, Chart.EditModeType.Change, False, sender.Value, True)
                        Case "ChartTitleFontSize"
                            ' An unchanged value returns at once. The write-back below happens
                            ' with the flag set, so if it comes back here it is ignored.
                            If .m_Title.FontSize = CType(sender.Value, Integer) Then Exit Sub
                            Try
                                m_IgnoreChanges = True
                                .m_Title.FontSize = CType(sender.Value, Integer)
                                ' Copies the value held by the title back into the field, so the
                                ' field shows what the title actually stored.
                                Properties("ChartTitleFontSize").Value = .m_Title.FontSize
                                .m_Title.SetFont(True)
                            Finally
                                m_IgnoreChanges = False
                            End Try
                        Case "liChartTitleFontStyle"
                            .RaiseTitleFontStyleChanged(Me, sender.Value)
                        Case "liChartTitleFontFamily"
                            .RaiseTitleFontNameChanged(Me, sender.Value)
                        Case "ChartAxisVisible"
                            .RaiseAxisVisibilityChanged(Me, sender.Value)
                        Case "ChartAxisAutomatic"
                            .RaiseAxisAutomaticChanged(Me, sender.Value)
                        Case "ChartAxisAutoFrom0"
                            .RaiseAxisAutoFrom0Changed(Me, sender.Value)
                        Case "ChartAxisMajorGridlines"
                            .RaiseAxisMajorGridlinesChanged(Me, sender.Value)
                        Case "ChartAxisMax"
                            .RaiseAxisMaxChanged(Me, sender.Value)
                        Case "ChartAxisMin"
                            .RaiseAxisMinChanged(Me, sender.Value)
                        Case "ChartEnabled"
                            .RaiseSerieEnabledChanged(Me, sender.Value)
                        Case "ChartColumnTransFormat"
                            .RaiseColumnTranslationFormatChanged(Me, sender.Value)
                        Case "ChartColumnValueFormat"
                            .RaiseColumnValueFormatChanged(Me, sender.Value)
                        Case "liChartRenderer"
                            .RaiseSerieRendererChanged(Me, sender.Value)
                        Case "liChartInscr"
                            .RaiseSerieChartInscriptionChanged(Me, sender.Value)
                        Case "ChartLineWidth"
                            ' Also returns when no series is selected, so the edit has no effect,
                            ' although m_IsSaved is already False.
                            If .SelectedSerie Is Nothing OrElse .SelectedSerie.LineSize = CType(sender.Value, Integer) Then Exit Sub
                            Try
                                m_IgnoreChanges = True
                                .SelectedSerie.LineSize = CType(sender.Value, Integer)
                                Properties("ChartLineWidth").Value = .SelectedSerie.LineSize
                                ' The flag is cleared before Refresh, unlike in the transparency
                                ' case, so a property change raised during the refresh is handled
                                ' as an edit.
                                m_IgnoreChanges = False
                                m_Chart.Refresh()
                            Finally
                                m_IgnoreChanges = False
                            End Try
                        Case "ChartSerieLegendVisible"
                            .RaiseSerieLegendVisibilityChanged(Me, sender.Value)
                        Case "liChartColorPalette"
                            .RaiseSerieColorPaletteChanged(Me, sender.Value)
                        Case "ChartTransparencyValue"
                            ' Uses a wrapping condition instead of Exit Sub. A missing series or
                            ' an unchanged value leaves everything as it is.
                            If .SelectedSerie IsNot Nothing AndAlso .SelectedSerie.TransparencyValue <> CType(sender.Value, Integer) Then
                                Try
                                    m_IgnoreChanges = True
                                    .SelectedSerie.TransparencyValue = CType(sender.Value, Integer)
                                    Properties("ChartTransparencyValue").Value = .SelectedSerie.TransparencyValue
                                    m_Chart.Refresh()
                                Finally
                                    m_IgnoreChanges = False
                                End Try
                            End If
                    End Select
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to RowSelect from ListAxis or ListColumns. The event's "Key" item is cast to an
    ''' axis or a column, matching the keys the lists were filled with.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As ControlEventArg)
        Select Case e.Name
            Case "RowSelect"
                Select Case sender.Name
                    Case "ListAxis"
                        SetAxis(CType(e("Key"), ChartAxes.Axis))
                    Case "ListColumns"
                        SetColumn(CType(e("Key"), ChartSeries.Serie.Columns.Column))
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The list choices are assigned before FillProperties runs, so the values written into list
    ''' fields have entries to match. FillProperties still runs when there is no chart, but then it
    ''' does nothing.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        If m_Chart IsNot Nothing Then
            With Properties

                .Item("liChartRenderer").ListItems = m_Chart.GetRendererList()
                .Item("liChartColorPalette").ListItems = m_Chart.GetColorPaletteList(False)

                .Item("liChartTitleFontStyle").ListItems = m_Chart.GetFontList
                .Item("liChartTitleFontFamily").ListItems = m_Chart.GetFontNameList
            End With
        End If

        FillProperties()
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        ' The existence checks keep repeated toolbar fills from adding the SaveIt menu or button
        ' twice.
        If Menus.KeyExists("SaveIt") = False Then Menus.Add("SaveIt", "SaveAndClose", "GenSaveClose")
        If Host.ToolBar.Exists("SaveIt") = False Then Host.ToolBar.Add(Menus("SaveIt"))
        Host.ToolBar.Visible = True
    End Sub

    Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As MouseButtons)
        Select Case sender.Key
            Case "SaveIt"
                With Application
                    Try
                        .Hourglass()
                        ' Set before SaveUserSettings so OnClose skips the reload. If the save
                        ' throws, the flag is cleared again and Close is not reached.
                        m_IsSaved = True
                        ' Without a chart, nothing is saved but Close still runs, and OnClose then
                        ' skips the reload anyway.
                        If Me.m_Chart IsNot Nothing Then m_Chart.SaveUserSettings(Me)
                        Close()
                    Catch ex As Exception
                        ' Clearing the flag again means a later close without saving will still
                        ' reload the stored settings.
                        m_IsSaved = False
                        .Portal.Trace.BW2Trace(ex, Me)
                    Finally
                        ' The hourglass is ended on success and on failure alike.
                        .EndHourglass()
                    End Try
                End With
        End Select
    End Sub

    ''' <summary>
    ''' The reference is cleared before Close, so OnClose does not touch the chart, which neither
    ''' reloads its settings nor raises EnableTBItem.
    ''' </summary>
    Private Sub m_Chart_Hide(ByVal sender As OblaTec.BW2Browser.Forms.Control) Handles m_Chart.Hide
        m_Chart = Nothing
        Me.Close()
    End Sub
End Class
End Namespace
