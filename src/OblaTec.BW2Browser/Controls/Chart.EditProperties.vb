' Applies edits from the chart's property editor to the chart. A property-change handler
' dispatches on the property name to update toolbar flags, the title font, the selected axis, the
' chart style, the time-scale legend and settings of the selected serie, then redraws or reloads.
' A control-event handler reacts to editor button clicks and row selections, adding, removing and
' reordering series and moving columns into or out of the selected serie. m_SelectedAxis and
' m_SelectedSerie decide which object an edit applies to. m_IgnorePropertyChange suppresses the
' property handler while this code itself writes values back into the editor.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Business
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Drawing.Design
Imports OblaTec.BW2Browser.Forms
Imports System.ComponentModel.Design

Namespace Controls
    Partial Public Class Chart
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements IFilterableControl


#Disable Warning IDE1006 ' Naming Styles

#Enable Warning IDE1006 ' Naming Styles

        ''' <summary>
        ''' Dispatches on the edited property's name, and most branches skip all work when the new
        ''' value equals the current one. Exit Sub leaves the whole handler, not only the current
        ''' Case.
        ''' </summary>
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, Name As String, NewValue As Object)
            ' While the flag is set, every notification is dropped, so values written back to the
            ' editor from inside this handler do not re-enter it.
            If Not m_IgnorePropertyChange Then
                Select Case Name
                    Case "ChartTBVisible"
                        ' Toolbar visibility is passed to TBChanged, and the chart is then redrawn
                        ' locally.
                        TBChanged(EditItem, EditModeType.Change, NewValue)
                        RefreshLocal()

                    Case "ChartTBHidePageSeries"
                        ' The toolbar page-hiding flags are only stored here; nothing is redrawn.
                        m_TBHidePageSeries = NewValue

                    Case "ChartTBHidePageAxis"
                        m_TBHidePageAxis = NewValue

                    Case "ChartTBHidePageCommon"
                        m_TBHidePageCommon = NewValue

                    Case "ChartTBHideSubContainerColorPalette"
                        m_TBHideSubContainerColorPalette = NewValue

                    Case "ChartTBHideSubContainerRenderer"
                        m_TBHideSubContainerRenderer = NewValue

                    Case "ChartTBShowFilters"
                        ShowFilters = NewValue


                    Case "ChartTitle"
                        TitleChanged(EditItem, EditModeType.Change, False, NewValue, True)
                    Case "ChartTitleFontSize"
                        ' Both sides are compared as Integer, so an unchanged size does nothing.
                        If m_Title.FontSize <> CInt(NewValue) Then
                            Try
                                m_IgnorePropertyChange = True
                                m_Title.FontSize = NewValue
                                ' If the FontSize setter kept a different value from the one
                                ' requested, the editor field is overwritten with the value
                                ' actually kept, so editor and title agree. The flag stops that
                                ' write from re-entering this handler.
                                If m_Title.FontSize <> CInt(NewValue) Then EditItem.Properties("ChartTitleFontSize").OverrideReadOnly(m_Title.FontSize)
                                m_Title.SetFont(True)
                            Finally
                                m_IgnorePropertyChange = False
                            End Try
                        End If
                    Case "liChartTitleFontStyle"
                        If m_Title.m_FontStyle = CInt(NewValue) Then Exit Sub
                        m_Title.m_FontStyle = NewValue
                        m_Title.SetFont(True)
                    Case "liChartTitleFontFamily"
                        ' A Nothing font family is ignored rather than applied.
                        If NewValue Is Nothing OrElse m_Title.FontName = CStr(NewValue) Then Exit Sub
                        m_Title.FontName = NewValue
                        m_Title.SetFont(True)

                    Case "ChartAxisVisible"
                        Try
                            m_IgnorePropertyChange = True
                            ' The edit is applied only when an axis is selected and its visibility
                            ' actually changes. The flag keeps editor updates made by
                            ' AxisVisiblityChanged from re-entering.
                            If Me.m_SelectedAxis IsNot Nothing AndAlso Me.m_SelectedAxis.m_Visible <> CBool(NewValue) Then
                                Me.m_SelectedAxis.m_Visible = NewValue
                                AxisVisiblityChanged(EditItem, Me.m_SelectedAxis)
                                RefreshLocal()
                            End If
                        Finally
                            m_IgnorePropertyChange = False
                        End Try
                    Case "ChartAxisMajorGridlines"
                        If Me.m_SelectedAxis Is Nothing OrElse Me.m_SelectedAxis.m_ShowMajorGridlines = CBool(NewValue) Then Exit Sub
                        Me.m_SelectedAxis.m_ShowMajorGridlines = NewValue
                        Refresh()
                    Case "ChartAxisType"
                        ' Axis type applies only to an X axis; for a Y axis or no selection it is
                        ' ignored.
                        If Me.m_SelectedAxis Is Nothing OrElse Not (TypeOf Me.m_SelectedAxis Is ChartAxes.Axis.X) Then Exit Sub
                        With CType(Me.m_SelectedAxis, ChartAxes.Axis.X)
                            If .m_Type = CInt(NewValue) Then Exit Sub
                            .m_Type = NewValue
                        End With
                        ' A type change reloads data with RefreshData, not just a local redraw,
                        ' and updates the scroll caption as well.
                        RefreshData()
                        UpdateScrollCaption()

                    Case "ChartAxisAutomatic"
                        ' Automatic scaling applies only to a Y axis. SetAxis runs after the flag
                        ' change so the axes are recomputed before the redraw.
                        If Me.m_SelectedAxis Is Nothing OrElse Not (TypeOf Me.m_SelectedAxis Is ChartAxes.Axis.Y) Then Exit Sub
                        With CType(Me.m_SelectedAxis, ChartAxes.Axis.Y)
                            If .m_IsAutomatic = CBool(NewValue) Then Exit Sub
                            Try
                                m_IgnorePropertyChange = True
                                .m_IsAutomatic = NewValue
                                AxisAutomaticChanged(EditItem, CType(Me.m_SelectedAxis, ChartAxes.Axis.Y))
                                Me.m_Axes.SetAxis()
                                RefreshLocal()
                            Finally
                                m_IgnorePropertyChange = False
                            End Try
                        End With
                    Case "ChartAxisAutoFrom0"
                        If Me.m_SelectedAxis Is Nothing OrElse Not (TypeOf Me.m_SelectedAxis Is ChartAxes.Axis.Y) Then Exit Sub
                        With CType(Me.m_SelectedAxis, ChartAxes.Axis.Y)
                            If .m_IsAutoFrom0 = CBool(NewValue) Then Exit Sub
                            .m_IsAutoFrom0 = NewValue
                            Me.m_Axes.SetAxis()
                            RefreshLocal()
                        End With
                    Case "ChartAxisMax"
                        If Me.m_SelectedAxis Is Nothing Then Exit Sub
                        ' Max and Min have no equality check here; AxisMaxChanged or
                        ' AxisMinChanged is called on every edit, then the axes are recomputed and
                        ' redrawn.
                        AxisMaxChanged(EditItem, Me.m_SelectedAxis, NewValue)
                        Me.m_Axes.SetAxis()
                        RefreshLocal()
                    Case "ChartAxisMin"
                        If Me.m_SelectedAxis Is Nothing Then Exit Sub
                        AxisMinChanged(EditItem, Me.m_SelectedAxis, NewValue)
                        Me.m_Axes.SetAxis()
                        RefreshLocal()

                    Case "TimeScaleAxisValueFormat"
                        ' The format string is compared as String, and a changed format triggers
                        ' RefreshDataLocal.
                        If Me.m_SelectedAxis.m_ValueFormat = CStr(NewValue) Then Exit Sub
                        Me.m_SelectedAxis.m_ValueFormat = NewValue
                        RefreshDataLocal()

                    Case "Style"
                        ' The style is compared as Integer; the same style does nothing.
                        If Me.m_Style = CInt(NewValue) Then Exit Sub

                        Me.m_Style = NewValue

                        For i As Integer = 0 To Me.Series.Count - 1
                            With Me.Series(i)
                                ' -----> Switch from a Normal style to TimeScale style : clear the category axis
                                If Me.m_Style = Style.TimeScale AndAlso .ColumnsCategoryAxis.Count > 1 Then
                                    ' The loop bound is evaluated once, and index 1 is taken on
                                    ' each pass because removal shifts the rest down. Example:
                                    ' with 3 category columns, j runs 1 and 2, the count goes 3,
                                    ' 2, 1, and the first column stays.
                                    For j As Integer = 1 To .ColumnsCategoryAxis.Count - 1
                                        Dim cColumn As ChartSeries.Serie.Columns.Column = .ColumnsCategoryAxis(1)
                                        .RemoveColumn(cColumn)
                                        cColumn.m_Type = ChartSeries.Serie.Columns.Type.Pool
                                        .AddColumn(cColumn)
                                    Next j
                                End If
                            End With
                        Next i

                        ' While the X axis is selected, its type and value-format fields are
                        ' refreshed. bIsX_Disabled is True when that axis is hidden or the style
                        ' is not TimeScale.
                        If Me.m_SelectedAxis Is Me.m_Axes.m_X Then
                            Dim bIsX_Disabled As Boolean = Not Me.m_SelectedAxis.m_Visible OrElse Me.m_Style <> Style.TimeScale
                            EditPropertyChangedInner(EditItem.Properties, "ChartAxisType", CType(Me.m_SelectedAxis, ChartAxes.Axis.X).m_Type, bIsX_Disabled, Nothing)
                            EditPropertyChangedInner(EditItem.Properties, "TimeScaleAxisValueFormat", Me.m_SelectedAxis.m_ValueFormat, bIsX_Disabled, Nothing)
                        End If

                        ' The legend SQL and legend format fields are refreshed with Style =
                        ' Normal as their flag, so they follow the chosen style.
                        EditPropertyChangedInner(EditItem.Properties, "TimeScaleLegendSQL", Me.m_TimeScale_Legend_SQL, Me.m_Style = Style.Normal, Nothing)
                        EditPropertyChangedInner(EditItem.Properties, "TimeScaleLegendValueFormat", Me.m_TimeScale_Legend_TransFormat, Me.m_Style = Style.Normal, Nothing)

                        ' The toolbar and the column editor fields are reconfigured to match the
                        ' new style.
                        ConfigureTB()

                        SetSerieColumn(EditItem)

                    Case "TimeScaleLegendSQL"
                        If Me.m_TimeScale_Legend_SQL = CStr(NewValue) Then Exit Sub

                        Me.m_TimeScale_Legend_SQL = NewValue
                        ' Legend entries are built once from the legend SQL, and that one result
                        ' is assigned to every serie's legend before colours are set and the chart
                        ' is redrawn.
                        Dim cLegendEntries As Nodes = GetLegendEntriesFromSQL()
                        For i As Integer = 0 To Me.Series.Count - 1
                            Me.Series(i).m_Legend.m_Nodes = cLegendEntries
                        Next i

                        SetLegendAndColors()
                        RefreshLocal()

                    Case "TimeScaleLegendValueFormat"
                        If Me.m_TimeScale_Legend_TransFormat = CStr(NewValue) Then Exit Sub

                        Me.m_TimeScale_Legend_TransFormat = NewValue
                        ' A new legend format also rebuilds the entries through
                        ' GetLegendEntriesFromSQL, so the format is applied to freshly loaded
                        ' entries.
                        Dim cLegendEntries As Nodes = GetLegendEntriesFromSQL()
                        For i As Integer = 0 To Me.Series.Count - 1
                            Me.Series(i).m_Legend.m_Nodes = cLegendEntries
                        Next i

                        SetLegendAndColors()
                        RefreshLocal()

                    ' SQL clause edits are forwarded to the per-serie handler for the selected
                    ' serie.
                    Case "ChartSQLSelect", "ChartSQLWhere", "ChartSQLGroupBy", "ChartSQLHaving", "ChartSQLOrderBy"
                        EditSeriePropertyChanged(EditItem, Name, NewValue, Me.m_SelectedSerie)

                    ' Column and serie properties are likewise forwarded with the selected serie.
                    Case "ChartColumnValueFormat", "ChartColumnTransFormat", "ChartColumnType", "ChartColumnCaptionKey",
                         "ChartSerieCaptionKey", "ChartEnabled", "ChartSerieLegendVisible", "liChartRenderer", "liChartInscr",
                         "ChartLineWidth", "liChartColorPalette", "ChartTransparencyValue", "ChartColumnRelatedColumns"

                        EditSeriePropertyChanged(EditItem, Name, NewValue, Me.m_SelectedSerie)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Dispatches first on the event name (Click or RowSelect), then on the name of the editor
        ''' control that raised it.
        ''' </summary>
        Protected Overrides Sub OnEditControlEvent(ByRef EditItem As BusinessItem, Sender As Forms.Control, e As Forms.ControlEventArg)
            Select Case e.Name
                Case "Click"
                    Select Case Sender.Name

                        Case "ButtonAddSerie"
                            ' The new serie gets a generated internal name and becomes the
                            ' selected serie; the serie list and the button states are then
                            ' refreshed.
                            Me.m_SelectedSerie = Me.series.Add(Me.Series.CreateInternalName, -1)
                            ChangeSeriesList(EditItem)
                            QuerySerieButtons()
                        Case "ButtonRemoveSerie"
                            ' Removing the selected serie also reloads chart data through
                            ' RefreshDataLocal.
                            Me.series.Remove(Me.m_SelectedSerie)
                            ChangeSeriesList(EditItem)
                            QuerySerieButtons()
                            RefreshDataLocal()
                        Case "ButtonMoveSerieUp"
                            ' Reordering only changes drawing order, so the list is rebuilt and
                            ' the chart redrawn without reloading data.
                            Me.series.MoveUp(Me.m_SelectedSerie)
                            ChangeSeriesList(EditItem)
                            RefreshLocal()
                        Case "ButtonMoveSerieDown"
                            Me.series.MoveDown(Me.m_SelectedSerie)
                            ChangeSeriesList(EditItem)
                            RefreshLocal()


                        Case "ButtonAddColumn"
                            ' Column buttons do nothing without a selected serie.
                            If Me.m_SelectedSerie Is Nothing Then Exit Sub
                            Dim cList As ListItems = CType(CType(EditItem.Host("ListAvailableColumns"), Tools.List).Value, ListItems)
                            For i As Integer = 0 To cList.Count - 1
                                If cList.Item(i).Selected Then
                                    ' Each list item's Key holds a Column object. Every selected
                                    ' one is typed Pool and given an internal name, made by the
                                    ' serie's pool from the column name, before it is added.
                                    Dim cColumn As ChartSeries.Serie.Columns.Column = cList.Item(i).Key
                                    cColumn.m_Type = ChartSeries.Serie.Columns.Type.Pool
                                    cColumn.m_InternalName = Me.m_SelectedSerie.m_ColumnsPool.CreateInternalName(cColumn.m_Name)
                                    Me.m_SelectedSerie.m_ColumnsPool.Add(cColumn)
                                End If
                            Next i
                            ' Selection is cleared, and the available list is pushed back to the
                            ' editor control.
                            cList.ClearSelection()

                            EditControlChangedInner(EditItem.Host, "ListAvailableColumns", True, True, cList)

                            ' The selected-columns list is rebuilt for the serie, cleared and set
                            ' to multi-select before it is shown.
                            cList = GetSelectedColumnsList(True, Nothing)
                            cList.ClearSelection()
                            cList.Type = ListItems.ListItemsType.MultiSelect

                            EditControlChangedInner(EditItem.Host, "ListSelectedColumns", True, True, cList)

                            ' SetSerieColumn refreshes the column editor fields after the column
                            ' set changed.
                            SetSerieColumn(EditItem)

                        Case "ButtonRemoveColumn"
                            If Me.m_SelectedSerie Is Nothing Then Exit Sub
                            Dim bChanged As Boolean = False
                            Dim cList As ListItems = CType(CType(EditItem.Host("ListSelectedColumns"), Tools.List).Value, ListItems)
                            For i As Integer = 0 To cList.Count - 1
                                If cList.Item(i).Selected Then
                                    Dim cColumn As ChartSeries.Serie.Columns.Column = cList.Item(i).Key
                                    ' Each selected column is removed from the first collection
                                    ' that reports a removal, tried in order: pool, category axis,
                                    ' value axis, then data.
                                    bChanged = Me.m_SelectedSerie.m_ColumnsPool.Remove(cColumn)
                                    If Not bChanged Then bChanged = Me.m_SelectedSerie.ColumnsCategoryAxis.Remove(cColumn)
                                    If Not bChanged Then bChanged = Me.m_SelectedSerie.ColumnsValueAxis.Remove(cColumn)
                                    If Not bChanged Then bChanged = Me.m_SelectedSerie.ColumnsData.Remove(cColumn)
                                End If
                            Next i

                            cList = GetSelectedColumnsList(True, Nothing)
                            cList.ClearSelection()
                            cList.Type = ListItems.ListItemsType.MultiSelect

                            EditControlChangedInner(EditItem.Host, "ListSelectedColumns", True, True, cList)

                            SetSerieColumn(EditItem)

                            ' Data is reloaded only when bChanged is True after the loop.
                            If bChanged Then RefreshData()
                    End Select

                Case "RowSelect"
                    Select Case Sender.Name

                        Case "ListSelectedColumns2"
                            ' Selecting a row in the column list passes that column to
                            ' SetSerieColumn.
                            SetSerieColumn(EditItem, CType(e("Key"), ChartSeries.Serie.Columns.Column))

                        Case "ListAxis"
                            ' Selecting a row in the axis list passes the clicked axis to SetAxis.
                            SetAxis(EditItem, CType(e("Key"), ChartAxes.Axis))

                    End Select

            End Select
        End Sub

    End Class

End Namespace
