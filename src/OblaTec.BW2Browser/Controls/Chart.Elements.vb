' Applies edits from a property editor to the chart's series, columns, title and Y axis, then
' writes the resulting state back into the editor's properties and controls. The Raise* helpers
' pass a value to OnEditPropertyChanged under a fixed key, and several of those keys match cases
' in EditSeriePropertyChanged, which updates the series model and refreshes the chart.
' EditPropertyChangedInner and EditControlChangedInner are the shared write-back helpers, and they
' skip properties or controls the editor does not have. The m_IgnorePropertyChange flag is set
' while the chart writes back into the editor, so the notifications caused by those writes are
' dropped.
Imports System.Drawing
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Controls
Partial Public Class Chart
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements IFilterableControl

#Region "Elements"
#End Region

    ''' <summary>
    ''' Branches on the property key and updates the series or the selected column
    ''' (m_SelectedColumn). Almost every case returns early when the stored value already equals the
    ''' new one, so a repeated notification does no work. The method returns at once when no series
    ''' is given or while m_IgnorePropertyChange is set, which happens while another case is writing
    ''' values back into EditItem.
    ''' </summary>
    Private Sub EditSeriePropertyChanged(ByVal EditItem As BusinessItem, ByVal Name As String, ByVal NewValue As Object, ByVal Serie As ChartSeries.Serie)
        If (Serie Is Nothing) OrElse (m_IgnorePropertyChange = True) Then
            Return
        End If
        Select Case Name
            ' Each SQL clause case stores the new clause text on the series and then calls
            ' SerieSQLChanged. Identical text returns before that call.
            Case "ChartSQLSelect"
                If Serie.m_SQLSelect = CStr(NewValue) Then
                    Return
                End If
                Serie.m_SQLSelect = CStr(NewValue)
                SerieSQLChanged(EditItem, m_SelectedSerie)
            Case "ChartSQLWhere"
                If Serie.m_SQLWhere = CStr(NewValue) Then
                    Return
                End If
                Serie.m_SQLWhere = CStr(NewValue)
                SerieSQLChanged(EditItem, Serie)
            Case "ChartSQLGroupBy"
                If Serie.m_SQLGroupBy = CStr(NewValue) Then
                    Return
                End If
                Serie.m_SQLGroupBy = CStr(NewValue)
                SerieSQLChanged(EditItem, Serie)
            Case "ChartSQLHaving"
                If Serie.m_SQLHaving = CStr(NewValue) Then
                    Return
                End If
                Serie.m_SQLHaving = CStr(NewValue)
                SerieSQLChanged(EditItem, Serie)
            Case "ChartSQLOrderBy"
                If Serie.m_SQLOrderBy = CStr(NewValue) Then
                    Return
                End If
                Serie.m_SQLOrderBy = CStr(NewValue)
                SerieSQLChanged(EditItem, Serie)
            Case "ChartSerieCaptionKey"
                Serie.SetCaption(CStr(NewValue))
                ' The series list entry uses the internal name when the caption resolves to an
                ' empty string, so the entry never shows blank text. It updates
                ' m_ListSeries.SelectedItem, so this series must be the one selected in the list.
                If Serie.Caption = "" Then
                    m_ListSeries.SelectedItem.m_CurrentCaption = Serie.m_InternalName
                Else
                    m_ListSeries.SelectedItem.m_CurrentCaption = Serie.Caption
                End If
                ' The legend and colours are rebuilt only when the chart has data. RefreshLocal
                ' runs in both cases.
                If Not (IsEmpty() = True) Then
                    SetLegendAndColors()
                End If
                RefreshLocal()
            Case "ChartEnabled"
                If Serie.m_Enabled = CBool(NewValue) Then
                    Return
                End If
                ' SetSerie writes values back into EditItem, so the flag blocks the notifications
                ' this causes. Finally clears the flag even if SetSerie or Refresh throws, because
                ' a stuck flag would make every later edit return at once.
                Try
                    m_IgnorePropertyChange = True
                    Serie.m_Enabled = CBool(NewValue)
                    SetSerie(EditItem, Serie)
                    Refresh()
                Finally
                    m_IgnorePropertyChange = False
                End Try
            Case "liChartRenderer"
                ' A Nothing value is ignored. The renderer is compared as its integer type code.
                If NewValue Is Nothing OrElse Serie.RenderHint.Renderer.m_Type = CInt(NewValue) Then
                    Return
                End If
                Try
                    m_IgnorePropertyChange = True
                    Serie.RenderHint.SetRenderer(CType(NewValue, ChartRenderer.Type))
                    ' Inscriptions are kept only when the new renderer type supports them;
                    ' otherwise the inscription is forced to None. Legend visibility and line size
                    ' are then checked again against the new renderer type before SetSeries
                    ' rebuilds the series.
                    If IsChartInscriptionAvailable(Serie.RenderHint.Renderer.m_Type) = True Then
                        SerieChartInscriptionChanged(EditItem, Serie.m_Inscription, False, True, Serie.HasLegend)
                    Else
                        SerieChartInscriptionChanged(EditItem, ChartSeries.Serie.InscriptionType.None, True, False, False)
                    End If
                    SerieLegendVisibilityChanged(EditItem, Serie.RenderHint.Renderer.m_Type, Serie.m_Legend.m_Visible, Serie.HasLegend, False)
                    SerieChartLineSizeChanged(EditItem, Serie.RenderHint.Renderer.m_Type, Serie.LineSize, False)
                    SetSeries()
                    RefreshLocal()
                Finally
                    m_IgnorePropertyChange = False
                End Try
            Case "ChartLineWidth"
                If Serie.LineSize = CInt(NewValue) Then
                    Return
                End If
                Try
                    m_IgnorePropertyChange = True
                    Serie.LineSize = CInt(NewValue)
                    ' LineSize is read back after the set and written to the editor, so the editor
                    ' shows whatever the series holds. That write is the reason the flag is set
                    ' around this block.
                    EditItem.Properties.Item("ChartLineWidth").Value = Serie.LineSize
                    Refresh()
                Finally
                    m_IgnorePropertyChange = False
                End Try
            Case "liChartInscr"
                ' No flag is needed here because nothing is written back to EditItem.
                If Serie.m_Inscription = CType(NewValue, ChartSeries.Serie.InscriptionType) Then
                    Return
                End If
                Serie.m_Inscription = CType(NewValue, ChartSeries.Serie.InscriptionType)
                Refresh()
            Case "ChartSerieLegendVisible"
                If Serie.m_Legend.m_Visible = CBool(NewValue) Then
                    Return
                End If
                Serie.m_Legend.m_Visible = CBool(NewValue)
                If Not (IsEmpty() = True) Then
                    SetLegendAndColors()
                End If
                RefreshLocal()
            Case "liChartColorPalette"
                If NewValue Is Nothing OrElse Serie.m_Colors.Palette = CInt(NewValue) Then
                    Return
                End If
                ' The palette type is passed along with the current legend count, and colours are
                ' applied to the legend only when the chart has data.
                Serie.m_Colors.SetColors(CType(NewValue, ChartSeries.Serie.Colors.Type), Serie.m_Legend.Count)
                If Not (IsEmpty() = True) Then
                    SetLegendAndColors()
                End If
                Refresh()
            Case "ChartTransparencyValue"
                If NewValue Is Nothing OrElse Serie.TransparencyValue = CInt(NewValue) Then
                    Return
                End If
                Try
                    m_IgnorePropertyChange = True
                    Serie.TransparencyValue = CInt(NewValue)
                    EditItem.Properties.Item("ChartTransparencyValue").Value = Serie.TransparencyValue
                    Refresh()
                Finally
                    m_IgnorePropertyChange = False
                End Try
            Case "ChartColumnType"
                ' The case does nothing when no column is selected, when the value is Nothing, or
                ' when the type is unchanged.
                If (NewValue Is Nothing) OrElse (m_SelectedColumn Is Nothing) OrElse (m_SelectedColumn.m_Type = CType(NewValue, ChartSeries.Serie.Columns.Type)) Then
                    Return
                End If
                'Remove the column and re-add it to make sure that where that needs to take place, it happens
                Serie.RemoveColumn(m_SelectedColumn)
                ' The type is changed between RemoveColumn and AddColumn, so AddColumn places the
                ' column by its new type. The data is then reloaded and the series properties are
                ' filled again.
                m_SelectedColumn.m_Type = CType(NewValue, ChartSeries.Serie.Columns.Type)
                Serie.AddColumn(m_SelectedColumn)
                RefreshData()
                SetSerie(EditItem, Serie)
            Case "ChartColumnCaptionKey"
                ' SetCaption runs inside this condition, and thanks to OrElse it runs only when a
                ' column is selected. A False result ends the case with no refresh.
                If (m_SelectedColumn Is Nothing) OrElse (m_SelectedColumn.SetCaption(CStr(NewValue)) = False) Then
                    Return
                End If
                ' The rebuilt column list goes straight into ListSelectedColumns2, while
                ' ListSelectedColumns receives a clone instead of the same ListItems instance and
                ' is also enabled and made visible.
                Dim NewItems As ListItems = GetSelectedColumnsList(True, m_SelectedColumn)
                CType(EditItem.Host.Control("ListSelectedColumns2"), Tools.List).Value = NewItems
                EditControlChangedInner(EditItem.Host, "ListSelectedColumns", True, True, CType(NewItems.Clone, ListItems))
                If Not (IsEmpty() = True) Then
                    SetLegendAndColors()
                End If
                RefreshLocal()
            Case "ChartColumnRelatedColumns"
                ' Related columns are only stored; nothing is refreshed.
                If (m_SelectedColumn Is Nothing) OrElse (m_SelectedColumn.m_RelatedColumns = CStr(NewValue)) Then
                    Return
                End If
                m_SelectedColumn.m_RelatedColumns = CStr(NewValue)
            Case "ChartColumnValueFormat"
                If (m_SelectedColumn Is Nothing) OrElse (m_SelectedColumn.m_ValueFormat = CStr(NewValue)) Then
                    Return
                End If
                m_SelectedColumn.m_ValueFormat = CStr(NewValue)
                ' A new value format triggers a local data refresh only for value-axis and
                ' category-axis columns. For other column types the format is just stored.
                Select Case m_SelectedColumn.m_Type
                    Case ChartSeries.Serie.Columns.Type.ValueAxis
                        RefreshDataLocal()
                    Case ChartSeries.Serie.Columns.Type.CategoryAxis
                        RefreshDataLocal()
                End Select
            Case "ChartColumnTransFormat"
                If (m_SelectedColumn Is Nothing) OrElse (m_SelectedColumn.m_TranslationFormat = CStr(NewValue)) Then
                    Return
                End If
                m_SelectedColumn.m_TranslationFormat = CStr(NewValue)
                ' Every origin table is translated again against the column set that matches the
                ' selected column's type. An empty table array has upper bound -1, so the loop is
                ' skipped. Pool columns are translated without a data refresh, while axis columns
                ' also refresh.
                Select Case m_SelectedColumn.m_Type
                    Case ChartSeries.Serie.Columns.Type.Pool
                        For I As Integer = 0 To Serie.m_OriginTables.GetUpperBound(0) Step 1
                            TranslateTable(Serie.m_OriginTables(I), Serie.m_ColumnsPool)
                        Next
                    Case ChartSeries.Serie.Columns.Type.ValueAxis
                        For I As Integer = 0 To Serie.m_OriginTables.GetUpperBound(0) Step 1
                            TranslateTable(Serie.m_OriginTables(I), Serie.ColumnsValueAxis)
                        Next
                        RefreshDataLocal()
                    Case ChartSeries.Serie.Columns.Type.CategoryAxis
                        For I As Integer = 0 To Serie.m_OriginTables.GetUpperBound(0) Step 1
                            TranslateTable(Serie.m_OriginTables(I), Serie.ColumnsCategoryAxis)
                        Next
                        RefreshDataLocal()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Properties are filled only while the organize window exists and has not been closed.
    ''' </summary>
    Private Sub InitOrganizeWindow()
        If IsOrganizeWindowEnabled() = True Then
            m_OrganizeWindow.FillProperties()
        End If
    End Sub

    ''' <summary>
    ''' The function returns False by default when the window is Nothing or already closed.
    ''' </summary>
    Private Function IsOrganizeWindowEnabled() As Boolean
        If (m_OrganizeWindow Is Nothing) = False AndAlso (m_OrganizeWindow.IsClosed = False) Then
            IsOrganizeWindowEnabled = True
        End If
    End Function

    ''' <summary>
    ''' Each Raise* helper sends the new value under its own fixed key. For example, liChartRenderer
    ''' and liChartInscr below are cases in EditSeriePropertyChanged.
    ''' </summary>
    Friend Sub RaiseTitleFontStyleChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "liChartTitleFontStyle", NewValue)
    End Sub

    Friend Sub RaiseTitleFontNameChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "liChartTitleFontFamily", NewValue)
    End Sub

    Friend Sub RaiseAxisVisibilityChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartAxisVisible", NewValue)
    End Sub

    Friend Sub RaiseAxisAutomaticChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartAxisAutomatic", NewValue)
    End Sub

    Friend Sub RaiseAxisAutoFrom0Changed(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartAxisAutoFrom0", NewValue)
    End Sub

    Friend Sub RaiseAxisMaxChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartAxisMax", NewValue)
    End Sub
    Friend Sub RaiseAxisMinChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartAxisMin", NewValue)
    End Sub

    Friend Sub RaiseAxisMajorGridlinesChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartAxisMajorGridlines", NewValue)
    End Sub

    ''' <summary>
    ''' These two keys match the column format cases in EditSeriePropertyChanged.
    ''' </summary>
    Friend Sub RaiseColumnTranslationFormatChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartColumnTransFormat", NewValue)
    End Sub

    Friend Sub RaiseColumnValueFormatChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartColumnValueFormat", NewValue)
    End Sub

#Region "Handling Series Click"
#Region "Other Items"
    Friend Sub RaiseSerieRendererChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "liChartRenderer", NewValue)
    End Sub

    Friend Sub RaiseSerieColorPaletteChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "liChartColorPalette", NewValue)
    End Sub

    Friend Sub RaiseSerieLegendVisibilityChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartSerieLegendVisible", NewValue)
    End Sub

    Friend Sub RaiseSerieEnabledChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "ChartEnabled", NewValue)
    End Sub

    Friend Sub RaiseSerieChartInscriptionChanged(ByVal BItem As BusinessItem, ByVal NewValue As Object)
        OnEditPropertyChanged(BItem, "liChartInscr", NewValue)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Writes a value into a named editor property, and silently does nothing if the property set
    ''' is Nothing or lacks that name. ReadOnly is cleared before the write and set again only when
    ''' IsReadOnly is True, so the property ends up read-only exactly when the caller asks. The list
    ''' items are replaced only when a list is passed.
    ''' </summary>
    Friend Sub EditPropertyChangedInner(ByVal Properties As BusinessProperties, ByVal PropertyName As String, ByVal Value As Object, ByVal IsReadOnly As Boolean, Optional ByVal List As ListItems = Nothing)
        If (Properties Is Nothing) OrElse (Properties.Exists(PropertyName) = False) Then
            Return
        End If
        Dim BusProperty As BusinessProperty = Properties.Item(PropertyName)
        BusProperty.ReadOnly = False
        If (List Is Nothing) = False Then
            BusProperty.ListItems = List
        End If
        ' The value is converted to the property's declared type. For example, the Decimal 12.7
        ' stored into a tInteger property becomes 13 through CInt. tID and tGUID are both stored
        ' as Long, and data types not listed here leave the value unchanged.
        Select Case BusProperty.DataType
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary : BusProperty.Value = CByte(Value)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean : BusProperty.Value = CBool(Value)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes : BusProperty.Value = CType(Value, Byte())
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor : BusProperty.Value = CType(Value, Color)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate : BusProperty.Value = CDate(Value)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal : BusProperty.Value = CDec(Value)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tID, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID : BusProperty.Value = CLng(Value)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger : BusProperty.Value = CInt(Value)
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tNone : BusProperty.Value = Value
            Case BusinessProperty.BusinessPropertyDataTypeEnum.tString : BusProperty.Value = CStr(Value)
        End Select
        If (IsReadOnly = True) Then
            BusProperty.ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' An unknown control name is ignored. When ListItems is given, the control must be a
    ''' Tools.List or the cast throws. Enabled and Visible are always applied.
    ''' </summary>
    Friend Sub EditControlChangedInner(ByVal Host As FormHost, ByVal ControlName As String, ByVal Enabled As Boolean, ByVal Visible As Boolean, Optional ByVal ListItems As ListItems = Nothing)
        If (Host Is Nothing) OrElse (Host.ControlNames.ContainsKey(ControlName) = False) Then
            Return
        End If
        If (ListItems Is Nothing) = False Then
            CType(Host.Control(ControlName), Tools.List).Value = ListItems
        End If
        Host.Control(ControlName).Enabled = Enabled
        Host.Control(ControlName).Visible = Visible
    End Sub

    ''' <summary>
    ''' The series list is rebuilt and written as the list of liChartSeries, with the selected
    ''' series as its value. When nothing is selected, SetSerie is still called with Nothing.
    ''' </summary>
    Private Sub ChangeSeriesList(ByVal EditItem As BusinessItem)
        m_ListSeries = GetSeriesList()
        EditPropertyChangedInner(EditItem.Properties, "liChartSeries", m_SelectedSerie, False, m_ListSeries)
        If (m_SelectedSerie Is Nothing) Then
            SetSerie(EditItem, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Uses the m_Edititem field, so it must be set before this runs. The buttons stay visible in
    ''' every case. Remove is enabled once at least one series exists, and the move buttons need
    ''' two. For example, a single series enables Remove but disables both move buttons, and a
    ''' missing list disables all three.
    ''' </summary>
    Private Sub QuerySerieButtons()
        If (m_ListSeries Is Nothing) Then
            EditControlChangedInner(m_Edititem.Host, "ButtonRemoveSerie", False, True, Nothing)
            EditControlChangedInner(m_Edititem.Host, "ButtonMoveSerieDown", False, True, Nothing)
            EditControlChangedInner(m_Edititem.Host, "ButtonMoveSerieUp", False, True, Nothing)
            Return
        End If
        EditControlChangedInner(m_Edititem.Host, "ButtonRemoveSerie", If(m_ListSeries.Count > 0, True, False), True, Nothing)
        EditControlChangedInner(m_Edititem.Host, "ButtonMoveSerieDown", If(m_ListSeries.Count > 1, True, False), True, Nothing)
        EditControlChangedInner(m_Edititem.Host, "ButtonMoveSerieUp", If(m_ListSeries.Count > 1, True, False), True, Nothing)
    End Sub

    ''' <summary>
    ''' In Fill mode the title's caption key is trimmed, applied and pushed into ChartTitle. In
    ''' Change mode the new value is trimmed and applied. Other modes only synchronise the font
    ''' properties.
    ''' </summary>
    Friend Sub TitleChanged(ByVal BItem As BusinessItem, ByVal Handling As EditModeType, ByVal IsReadOnly As Boolean, Optional ByVal NewValue As Object = Nothing, Optional ByVal Refresh As Boolean = True)
        Dim IsEmptyTitle As Boolean
        Select Case Handling
            Case EditModeType.Fill
                m_Title.SetCaption(TrimString(m_Title.CaptionKey))
                EditPropertyChangedInner(BItem.Properties, "ChartTitle", m_Title.CaptionKey, False, Nothing)
            Case EditModeType.Change
                m_Title.SetCaption(TrimString(CStr(NewValue)))
        End Select
        IsEmptyTitle = (m_Title.Caption = "")
        ' An empty caption resets the font to Arial, size 10, regular, and makes the three font
        ' properties read-only. A non-empty caption leaves them editable.
        If IsEmptyTitle = True Then
            m_Title.SetFont("Arial", 10, FontStyle.Regular, False)
        End If
        EditPropertyChangedInner(BItem.Properties, "ChartTitleFontSize", m_Title.FontSize, IsEmptyTitle, Nothing)
        EditPropertyChangedInner(BItem.Properties, "liChartTitleFontStyle", CInt(m_Title.m_FontStyle), IsEmptyTitle, GetFontList())
        EditPropertyChangedInner(BItem.Properties, "liChartTitleFontFamily", m_Title.FontName, IsEmptyTitle, GetFontNameList())
        If IsReadOnly = True Then
            BItem.Properties.Item("ChartTitle").ReadOnly = True
        End If
        If Refresh = True Then
            RefreshLocal()
        End If
    End Sub

    ''' <summary>
    ''' Only the Y axis is handled; for any other axis the method does nothing. AutoFrom0 is
    ''' read-only whenever the axis is not automatic. In automatic mode the calculated range is
    ''' shown read-only.
    ''' </summary>
    Private Sub AxisAutomaticChanged(ByVal BItem As BusinessItem, ByVal Axis As ChartAxes.Axis)
        If Axis Is m_Axes.m_Y Then
            With CType(Axis, ChartAxes.Axis.Y)
                EditPropertyChangedInner(BItem.Properties, "ChartAxisAutoFrom0", .m_IsAutoFrom0, Not (.m_IsAutomatic), Nothing)
                If .m_IsAutomatic = True Then
                    EditPropertyChangedInner(BItem.Properties, "ChartAxisMax", .MaxCalculated, True, Nothing)
                    EditPropertyChangedInner(BItem.Properties, "ChartAxisMin", .MinCalculated, True, Nothing)
                Else
                    Dim Max As Decimal = CDec(BItem.Properties.Item("ChartAxisMax").Value)
                    Dim Min As Decimal = CDec(BItem.Properties.Item("ChartAxisMin").Value)
                    ' Entered limits are accepted only when they are not both zero and Max is
                    ' greater than Min. For example, 100/0 is accepted but 5/10 is rejected. When
                    ' both the editor values and the stored entries are zero, the calculated range
                    ' seeds the entries.
                    If ((Max <> 0D) Or (Min <> 0D)) AndAlso (Max > Min) Then
                        .m_MaxEntered = Max
                        .m_MinEntered = Min
                    ElseIf (.m_MaxEntered = 0D) AndAlso (.m_MinEntered = 0D) Then
                        .m_MaxEntered = .MaxCalculated
                        .m_MinEntered = .MinCalculated
                    Else
                        EditPropertyChangedInner(BItem.Properties, "ChartAxisMax", .MaxCalculated, False, Nothing)
                        EditPropertyChangedInner(BItem.Properties, "ChartAxisMin", .MinCalculated, False, Nothing)
                    End If
                    ' In every manual case the editor ends up showing the stored entered limits,
                    ' and they stay editable.
                    EditPropertyChangedInner(BItem.Properties, "ChartAxisMax", .m_MaxEntered, False, Nothing)
                    EditPropertyChangedInner(BItem.Properties, "ChartAxisMin", .m_MinEntered, False, Nothing)
                End If
            End With
        End If
    End Sub

End Class
End Namespace
