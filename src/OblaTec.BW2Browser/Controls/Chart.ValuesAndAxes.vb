' Turns chart table rows into values, category keys, legend keys and tree nodes, and drives the
' scrolling window of time-scale charts. GetValue, GetFormattedKey, GetFormattedLegendKey and
' AddNode all read cells through GetValueInner, format them with GetFormattedValue and fill blanks
' with GetEmptyKey, so every key is built the same way. The Scroll methods and ScrollTo send the
' new window through the container as a TimeScaleSettingsChanged event and then through
' SetTimeScaleAxis, which changes state and refreshes data. The Friend and list methods fill
' editor lists and track the selected axis and serie in m_SelectedAxis and m_SelectedSerie.
#Region "Imports"
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid

#End Region

Namespace Controls
Partial Public Class Chart
	Inherits Control
	Implements IFilterableControl


#Region "Fields"

#End Region

#Region "Enumerations"
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

#Region "Constructors"
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

#Region "Private"
#Region "Refresh Data"
	''' <summary>
	''' Reads a cell by the column's translated name when translation is asked for and that name is
	''' set, and by its plain name otherwise.
	''' </summary>
	Private Function GetValueInner(Table As Table, RowIndex As Integer, Column As ChartSeries.Serie.Columns.Column, UseTranslation As Boolean) As Object
		Dim value As Object
		If UseTranslation AndAlso Column.m_TranslatedName <> "" Then
			value = Table.GetValue(RowIndex, Column.m_TranslatedName)
		Else
			value = Table.GetValue(RowIndex, Column.m_Name)
		End If
		Return value
	End Function

	''' <summary>
	''' Returns 0 when the serie has no data columns. Only the first data column is used, even when
	''' there are several.
	''' </summary>
	Private Function GetValue(Serie As ChartSeries.Serie, Table As Table, RowIndex As Integer, OLAPTable As OLAPTable, XKey As String, LegendKey As String) As Decimal
		Dim result As Decimal = 0
		If Serie.ColumnsData.Count > 0 Then
			' For a count measure with an OLAP table, the value comes from the pivot cell for this
			' X key and legend key, not from the row. Node keys are looked up as a comma followed
			' by the lowercased key, so "Berlin" is found as ",berlin".
			If Serie.ColumnsData(0).m_IsCountMeasure AndAlso OLAPTable IsNot Nothing Then
				Dim rowNodeIndex As Integer = OLAPTable.RowNodes.GetIndexFromKey("," & XKey.ToLower(Globalization.CultureInfo.InvariantCulture))
				Dim colNodeIndex As Integer = OLAPTable.ColNodes.GetIndexFromKey("," & LegendKey.ToLower(Globalization.CultureInfo.InvariantCulture))
				result = CDec(OLAPTable.GetDisplayValue(rowNodeIndex, colNodeIndex, -1, "", True))
			Else
				result = CDec(Table.GetValue(RowIndex, Serie.ColumnsData(0).m_Name))
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' With an empty format, the value is only turned to text and trimmed. The pattern is
	''' lowercased before its Month, Weekday, Week and Quarter words are replaced, so "Week #0" and
	''' "week #0" act the same.
	''' </summary>
	Private Function GetFormattedValue(Value As Object, ValueFormat As String) As String
		If ValueFormat = "" Then
			Return TrimStringSimple(CStr(Value))
		End If
		If IsNumeric(Value) Then
			Dim lowerFormat As String = ValueFormat.ToLower(Globalization.CultureInfo.InvariantCulture)
			' Month takes the number as a month of a fixed year: 3 gives the name of March under
			' the pattern MMMM. A number outside 1 to 12 makes the Date constructor throw.
			If InStr(lowerFormat, "month") > 0 Then
				Return TrimString(Format(New Date(2000, CInt(Value), 1), Replace(lowerFormat, "month", "MMMM")))
			ElseIf InStr(lowerFormat, "weekday") > 0 Then
				Return TrimString(Format(Value, Replace(lowerFormat, "weekday", GetCaptionByKey("Weekday"))))
			ElseIf InStr(lowerFormat, "week") > 0 Then
				Return TrimString(Format(Value, Replace(lowerFormat, "week", GetCaptionByKey("Week"))))
			ElseIf InStr(lowerFormat, "quarter") > 0 Then
				Return TrimString(Format(Value, Replace(lowerFormat, "quarter", GetCaptionByKey("Quarter"))))
			End If
		End If
		' Non-numeric values, and numeric values whose pattern has none of the words above, use
		' the original unlowered pattern.
		Return TrimStringSimple(Format(Value, ValueFormat))
	End Function

	''' <summary>
	''' Joins the formatted values of all columns with m_KeySeparator. For values 2023 and blank it
	''' gives "2023", the separator, then the blank column's empty caption. With no columns at all
	''' the key is m_EmptyKey.
	''' </summary>
	Private Function GetFormattedKey(Table As Table, RowIndex As Integer, Columns As ChartSeries.Serie.Columns) As String
		Dim key As String = ""
		For i As Integer = 0 To Columns.Count - 1
			Dim value As Object = GetValueInner(Table, RowIndex, Columns(i), True)
			Dim formattedValue As String = GetFormattedValue(value, Columns(i).m_ValueFormat)
			If formattedValue = "" Then
				formattedValue = GetEmptyKey(Columns(i).m_Name)
			End If
			If key <> "" Then
				key &= m_KeySeparator
			End If
			key &= formattedValue
		Next
		If key = "" Then
			key = m_EmptyKey
		End If
		Return key
	End Function

	''' <summary>
	''' With a legend, the key comes from the value-axis columns of the row. Without one, it does
	''' not depend on the row and joins the data column names, so every row of the serie shares one
	''' legend key.
	''' </summary>
	Private Function GetFormattedLegendKey(Serie As ChartSeries.Serie, Table As Table, RowIndex As Integer) As String
		Dim key As String = ""
		If Serie.HasLegend Then
			key = GetFormattedKey(Table, RowIndex, Serie.ColumnsValueAxis)
		Else
			For i As Integer = 0 To Serie.ColumnsData.Count - 1
				Dim columnName As String = Serie.ColumnsData(i).m_Name
				If columnName = "" Then
					columnName = GetEmptyKey("")
				End If
				If key <> "" Then
					key &= m_KeySeparator
				End If
				key &= columnName
			Next
		End If
		Return key
	End Function

	''' <summary>
	''' Adds one node per column as a path: each level's key is the parent key, separator and
	''' caption, and each caption is the parent caption, m_CaptionSeperator and caption. Rows
	''' Germany/Berlin and Germany/Munich share the Germany node and add two children under it.
	''' Existing keys are skipped but still become the parent of the next level.
	''' </summary>
	Private Sub AddNode(Nodes As Nodes, Columns As ChartSeries.Serie.Columns, Table As Table, RowIndex As Integer, Optional AdditionalNodes As Nodes = Nothing)
		Dim parentKey As String = ""
		Dim parentCaption As String = ""
		' With no columns, all rows fall into a single node keyed m_EmptyKey.
		If Columns.Count <= 0 Then
			Dim key As String = m_EmptyKey
			If Not Nodes.KeyExists(key) Then
				Nodes.Add(parentKey, key, "", "", "", key, False, BW2Global.DataTypeEnum.tString)
				If AdditionalNodes IsNot Nothing AndAlso Not AdditionalNodes.KeyExists(key) Then
					AdditionalNodes.Add(parentKey, key, "", "", "", key, False, BW2Global.DataTypeEnum.tString)
				End If
			End If
		Else
			For i As Integer = 0 To Columns.Count - 1
				Dim column As ChartSeries.Serie.Columns.Column = Columns(i)
				Dim value As Object = GetValueInner(Table, RowIndex, column, True)
				Dim caption As String = GetFormattedValue(value, column.m_ValueFormat)
				If caption = "" Then
					caption = GetEmptyKey(column.m_Name)
				End If
				Dim nodeKey As String = ""
				Dim nodeCaption As String = ""
				If parentKey = "" Then
					nodeKey = caption
					nodeCaption = caption
				Else
					nodeKey = parentKey & m_KeySeparator & caption
					nodeCaption = parentCaption & m_CaptionSeperator & caption
				End If
				If Not Nodes.KeyExists(nodeKey) Then
					' A translated column holds translated text rather than the raw type, so its
					' node is typed as a string.
					Dim dataType As BW2Global.DataTypeEnum = column.m_Datatype
					If column.m_TranslatedName <> "" Then
						dataType = BW2Global.DataTypeEnum.tString
					End If
					Nodes.Add(parentKey, nodeKey, value, caption, value, nodeCaption, column.m_SortDescending, dataType)
					' AdditionalNodes receives the same nodes, each added only if missing from
					' that collection too.
					If AdditionalNodes IsNot Nothing AndAlso Not AdditionalNodes.KeyExists(nodeKey) Then
						AdditionalNodes.Add(parentKey, nodeKey, value, caption, value, nodeCaption, column.m_SortDescending, dataType)
					End If
				End If
				parentKey = nodeKey
				parentCaption = nodeCaption
			Next
		End If
	End Sub

	''' <summary>
	''' A legend with no entries and one with more than 50 entries both mark the serie with an
	''' exception. Sorting is only needed when there are two or more entries.
	''' </summary>
	Private Sub CheckLegend(Serie As ChartSeries.Serie)
		If Serie.HasLegend Then
			Dim count As Integer = Serie.m_Legend.Count
			If count <= 0 Then
				Dim message As String = GetCaptionByKey("BW2ChartError_WrongLegendTranslationFormat")
				SetException(message, Serie, True)
			ElseIf count > 50 Then
				Dim message As String = GetCaptionByKey("BW2ChartError_TooManyColumns")
				' Fills the count and the 50 limit into the placeholders of the caption text.
				message = Replace(message, "[{ColumnCount}]", count.ToString())
				message = Replace(message, "[{MaxColumnCount}]", CStr(50))
				SetException(message, Serie, True)
			ElseIf count > 1 Then
				Serie.m_Legend.m_Nodes.Sort()
			End If
		End If
	End Sub

	''' <summary>
	''' Uses the caption for columnname followed by "_EMPTY" first. A returned caption equal to the
	''' key is taken as no caption. Then it falls back to the ChartAggregationEMPTY caption and at
	''' last to the literal "EMPTY", so the result is never empty.
	''' </summary>
	Private Function GetEmptyKey(columnname As String) As String
		Dim caption As String = Nothing
		If columnname <> "" Then
			Dim key As String = columnname & "_EMPTY"
			caption = GetCaptionByKey(key)
			If caption = key Then
				caption = ""
			End If
		End If
		If caption = "" Then
			caption = GetCaptionByKey("ChartAggregationEMPTY")
		End If
		If caption = "" Then
			caption = "EMPTY"
		End If
		Return caption
	End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

#Region "Scrolling"
	''' <summary>
	''' Returns Nothing for axis types other than Day, Week, WorkWeek, Month and Year.
	''' </summary>
	Private Function GetScrollCaption() As String
		Dim caption As String = Nothing
		Select Case m_Axes.m_X.m_Type
			Case ChartAxes.Axis.X.Type.Day
				caption = Format(m_TimeScale_StartDate, "ddd dd.MM.yyyy")
			Case ChartAxes.Axis.X.Type.Week, ChartAxes.Axis.X.Type.WorkWeek
				Dim weekCaption As String = GetCaptionByKey("Week")
				Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
				' The week number follows the current culture's calendar, week rule and first
				' weekday, so the same date can show different numbers under different cultures.
				caption = weekCaption & " " & culture.Calendar.GetWeekOfYear(m_TimeScale_StartDate, culture.DateTimeFormat.CalendarWeekRule, culture.DateTimeFormat.FirstDayOfWeek).ToString()
			Case ChartAxes.Axis.X.Type.Month
				caption = Format(m_TimeScale_StartDate, "MMMM") & " " & m_TimeScale_StartDate.Year.ToString()
			Case ChartAxes.Axis.X.Type.Year
				caption = m_TimeScale_StartDate.Year.ToString()
		End Select
		Return caption
	End Function

	''' <summary>
	''' Does nothing for Date.MinValue or for the current start date. Other controls are told
	''' through the container before this chart applies the date itself.
	''' </summary>
	Public Sub ScrollTo(ToDate As Date)
		If ToDate <> Date.MinValue AndAlso m_TimeScale_StartDate.CompareTo(ToDate) <> 0 Then
			Dim settings As New TimeScaleSettingsChanged()
			settings.StartDate = ToDate
			settings.Style = m_Style
			settings.TimeAxisType = m_Axes.m_X.m_Type
			Container.RaiseControlEvent(Me, settings)
			SetTimeScaleAxis(settings)
		End If
	End Sub

	''' <summary>
	''' Works only in time-scale style. It steps the start date by one axis unit, where Week and
	''' WorkWeek both step seven days and AddMonths clamps the day, so 31 January goes to the last
	''' day of February.
	''' </summary>
	Public Sub ScrollForward()
		If m_Style = Style.TimeScale Then
			Dim previousStartDate As Date = m_TimeScale_StartDate
			Select Case m_Axes.m_X.m_Type
				Case ChartAxes.Axis.X.Type.Day
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddDays(1)
				Case ChartAxes.Axis.X.Type.Month
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddMonths(1)
				Case ChartAxes.Axis.X.Type.Week, ChartAxes.Axis.X.Type.WorkWeek
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddDays(7)
				Case ChartAxes.Axis.X.Type.Year
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddYears(1)
			End Select
			Dim settings As New TimeScaleSettingsChanged()
			settings.StartDate = m_TimeScale_StartDate
			settings.Style = m_Style
			settings.TimeAxisType = m_Axes.m_X.m_Type
			' The field is put back after the new date is copied into the settings.
			' SetTimeScaleAxis applies a change only when the date differs from the field, so
			' leaving the new date in place would make it skip the refresh.
			m_TimeScale_StartDate = previousStartDate
			Container.RaiseControlEvent(Me, settings)
			SetTimeScaleAxis(settings)
		End If
	End Sub

	''' <summary>
	''' Mirrors ScrollForward with negative steps. It restores the start date before raising the
	''' event for the same reason.
	''' </summary>
	Public Sub ScrollBackward()
		If m_Style = Style.TimeScale Then
			Dim previousStartDate As Date = m_TimeScale_StartDate
			Select Case m_Axes.m_X.m_Type
				Case ChartAxes.Axis.X.Type.Day
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddDays(-1)
				Case ChartAxes.Axis.X.Type.Month
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddMonths(-1)
				Case ChartAxes.Axis.X.Type.Week, ChartAxes.Axis.X.Type.WorkWeek
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddDays(-7)
				Case ChartAxes.Axis.X.Type.Year
					m_TimeScale_StartDate = m_TimeScale_StartDate.AddYears(-1)
			End Select
			Dim settings As New TimeScaleSettingsChanged()
			settings.StartDate = m_TimeScale_StartDate
			settings.Style = m_Style
			settings.TimeAxisType = m_Axes.m_X.m_Type
			m_TimeScale_StartDate = previousStartDate
			Container.RaiseControlEvent(Me, settings)
			SetTimeScaleAxis(settings)
		End If
	End Sub

	''' <summary>
	''' Works only when an item keyed by GUID and "ScrollCaption" exists, and sets the caption only
	''' when it differs.
	''' </summary>
	Private Sub UpdateScrollCaption()
		If m_TB.Exists(GUID & "ScrollCaption") Then
			Dim caption As String = GetScrollCaption()
			With m_TB(GUID & "ScrollCaption")
				If .CurrentCaption <> caption Then
					.CurrentCaption = caption
				End If
			End With
		End If
	End Sub

	''' <summary>
	''' Events for another style, or for a chart not in time-scale style, are ignored, as are events
	''' that change nothing. A changed axis type calls ConfigureTB. A new date alone only updates
	''' the scroll caption. Both cases reload data.
	''' </summary>
	Public Sub SetTimeScaleAxis(e As TimeScaleSettingsChanged)
		If m_Style = Style.TimeScale AndAlso e.Style = m_Style Then
			If m_Axes.m_X.m_Type <> e.TimeAxisType OrElse e.StartDate <> m_TimeScale_StartDate Then
				Dim typeChanged As Boolean = Not (m_Axes.m_X.m_Type = e.TimeAxisType)
				m_Axes.m_X.m_Type = e.TimeAxisType
				m_TimeScale_StartDate = e.StartDate
				If typeChanged Then
					ConfigureTB()
				Else
					UpdateScrollCaption()
				End If
				RefreshData()
			End If
		End If
	End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

#End Region

#Region "Friends"
	''' <summary>
	''' Also resets m_SelectedAxis to the X axis, matching the item marked as selected.
	''' </summary>
	Friend Function GetAxisList() As ListItems
		Dim items As New ListItems(True)
		items.Add(m_Axes.m_X, "BW2ChartXAxis")
		items.Add(m_Axes.m_Y, "BW2ChartYAxis")
		items(0).Selected = True
		m_SelectedAxis = m_Axes.m_X
		Return items
	End Function

	''' <summary>
	''' m_IgnorePropertyChange stays True while the editor fields are written, and the Finally
	''' resets it even when an update throws and is only traced.
	''' </summary>
	Private Sub SetAxis(EditItem As BusinessItem, Axis As ChartAxes.Axis)
		Try
			m_IgnorePropertyChange = True
			m_SelectedAxis = Axis
			' Without axes, each axis field is given Nothing. The value-format field's flag
			' depends on whether the style is Normal.
			If m_Axes Is Nothing Then
				EditPropertyChangedInner(EditItem.Properties, "ChartAxisMajorGridlines", Nothing, True, Nothing)
				EditPropertyChangedInner(EditItem.Properties, "ChartAxisVisible", Nothing, True, Nothing)
				EditControlChangedInner(EditItem.Host, "InputChartAxisAutomatic", False, False, Nothing)
				EditControlChangedInner(EditItem.Host, "InputChartAxisAutoFrom0", False, False, Nothing)
				EditControlChangedInner(EditItem.Host, "InputChartAxisMax", False, False, Nothing)
				EditControlChangedInner(EditItem.Host, "InputChartAxisMin", False, False, Nothing)
				EditControlChangedInner(EditItem.Host, "InputChartAxisType", False, False, Nothing)
				EditPropertyChangedInner(EditItem.Properties, "TimeScaleAxisValueFormat", Nothing, m_Style = Style.Normal, Nothing)
			Else
				EditPropertyChangedInner(EditItem.Properties, "ChartAxisMajorGridlines", Axis.m_ShowMajorGridlines, False, Nothing)
				EditPropertyChangedInner(EditItem.Properties, "ChartAxisVisible", Axis.m_Visible, False, Nothing)
				AxisVisiblityChanged(EditItem, Axis)
			End If
		Catch ex As Exception
			m_Portal.Trace.BW2Trace(ex, Me)
		Finally
			m_IgnorePropertyChange = False
		End Try
	End Sub

	''' <summary>
	''' A serie counts as available only when it has data, is enabled and has no chart exception.
	''' Nothing gives False.
	''' </summary>
	Private Function IsAvailable(Serie As ChartSeries.Serie) As Boolean
		Return Serie IsNot Nothing AndAlso Serie.HasData AndAlso Serie.m_Enabled AndAlso Not Serie.m_ChartException
	End Function

	''' <summary>
	''' Turns each entry of the semicolon-separated cached property list into a "[{Name}]"
	''' placeholder. Blank entries are skipped, and so is any placeholder already present as a
	''' caption or key, so repeated calls add no duplicates.
	''' </summary>
	Private Sub AddTranslationProperties(BOInfo As BusinessObjectInfo, ListItems As ListItems)
		Try
			Dim properties As String() = Split(BOInfo.CachedProperties, ";")
			For i As Integer = 0 To properties.GetUpperBound(0)
				Dim propertyName As String = TrimString(properties(i))
				If propertyName <> "" AndAlso Not ListItems.CaptionExists("[{" & propertyName & "}]") AndAlso Not ListItems.KeyExists("[{" & propertyName & "}]") Then
					ListItems.Add("[{" & propertyName & "}]", "[{" & propertyName & "}]")
				End If
			Next
		Catch ex As Exception
			m_Portal.Trace.BW2Trace(ex, Me)
		End Try
	End Sub

	''' <summary>
	''' Starts with the blank, Short, Medium and Long entries, then adds placeholders from every
	''' business object that has a field named like the column. A business object whose cached
	''' lookup throws is traced and skipped.
	''' </summary>
	Friend Function GetTranslationFormatList(Column As ChartSeries.Serie.Columns.Column) As ListItems
		Dim infos As BusinessObjectInfo() = m_Portal.ConfigurationInfo.GetBusinessObjectsByFieldName(Column.m_Name)
		Dim items As New ListItems(False)
		items.Add("", "")
		items.Add("Short", "Short")
		items.Add("Medium", "Medium")
		items.Add("Long", "Long")
		If infos IsNot Nothing Then
			Dim info As BusinessObjectInfo
			For Each info In infos
				Dim cachedInfo As BusinessObjectInfo = Nothing
				Try
					cachedInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(info.ID)
				Catch ex As Exception
					m_Portal.Trace.BW2Trace(ex, Me)
				End Try
				If cachedInfo IsNot Nothing Then
					AddTranslationProperties(info, items)
				End If
			Next
		End If
		Return items
	End Function

	''' <summary>
	''' Only boolean, date and numeric types get entries; any other type gets just the blank one.
	''' The numeric Month, Week #0, Weekday #0 and #0 Quarter patterns are the ones
	''' GetFormattedValue rewrites.
	''' </summary>
	Friend Function GetDataTypeFormatList(Column As ChartSeries.Serie.Columns.Column) As ListItems
		Dim items As New ListItems(False)
		items.Add("", "")
		Select Case Column.m_Datatype
			Case BW2Global.DataTypeEnum.tBoolean
				items.Add("True/False", "True/False")
				items.Add("Yes/No", "Yes/No")
				items.Add("On/Off", "On/Off")
			Case BW2Global.DataTypeEnum.tDate
				items.Add("ddd dd.MM.yyyy", "ddd dd.MM.yyyy")
				items.Add("ddd dd.MM.yyyy HH:mm", "ddd dd.MM.yyyy HH:mm")
				items.Add("Short Date", "Short Date")
				items.Add("Medium Date", "Medium Date")
				items.Add("Long Date", "Long Date")
				items.Add("General Date", "General Date")
				items.Add("Short Time", "Short Time")
				items.Add("Medium Time", "Medium Time")
				items.Add("Long Time", "Long Time")
			Case BW2Global.DataTypeEnum.tInteger, BW2Global.DataTypeEnum.tLong, BW2Global.DataTypeEnum.tDouble, BW2Global.DataTypeEnum.tDouble, BW2Global.DataTypeEnum.tDecimal, BW2Global.DataTypeEnum.tDecimal
				items.Add("#,##0.##", "#,##0.##")
				items.Add("#,##0.00", "#,##0.00")
				items.Add("General Number", "General Number")
				items.Add("Currency", "Currency")
				items.Add("Fixed", "Fixed")
				items.Add("Standard", "Standard")
				items.Add("Percent", "Percent")
				items.Add("Scientific", "Scientific")
				items.Add("Month", "Month")
				items.Add("Week #0", "Week #0")
				items.Add("Weekday #0", "Weekday #0")
				items.Add("#0 Quarter", "#0 Quarter")
		End Select
		Return items
	End Function

	''' <summary>
	''' The first serie is selected only when none is selected or the selected one is no longer in
	''' Series. Otherwise no list item is marked as selected here.
	''' </summary>
	Private Function GetSeriesList() As ListItems
		Dim items As New ListItems(False)
		For i As Integer = 0 To Series.Count - 1
			Dim currentSerie As ChartSeries.Serie = Series.Item(i)
			items.Add(currentSerie, currentSerie.Caption)
		Next
		If items.Count > 0 Then
			If m_SelectedSerie Is Nothing OrElse Series.IndexOf(m_SelectedSerie) = -1 Then
				items(0).Selected = True
				m_SelectedSerie = CType(items(0).Key, ChartSeries.Serie)
			End If
		End If
		Return items
	End Function

	''' <summary>
	''' In a style other than Normal, CategoryAxis is offered only while the selected serie has no
	''' category column, so such a serie takes at most one through this list. This check reads
	''' m_SelectedSerie, so it must be set whenever the style is not Normal.
	''' </summary>
	Private Function GetColumnTypeList() As ListItems
		Dim items As New ListItems(True)
		items.Add(ChartSeries.Serie.Columns.Type.Pool, ChartSeries.Serie.Columns.Type.Pool.ToString())
		If m_Style = Style.Normal OrElse m_SelectedSerie.ColumnsCategoryAxis.Count <= 0 Then
			items.Add(ChartSeries.Serie.Columns.Type.CategoryAxis, ChartSeries.Serie.Columns.Type.CategoryAxis.ToString())
		End If
		items.Add(ChartSeries.Serie.Columns.Type.ValueAxis, ChartSeries.Serie.Columns.Type.ValueAxis.ToString())
		items.Add(ChartSeries.Serie.Columns.Type.Data, ChartSeries.Serie.Columns.Type.Data.ToString())
		Return items
	End Function

	''' <summary>
	''' Each GetList call adds its columns to the same sorted list: category, then pool when asked
	''' for, then value axis, then data. The items are copied out in sorted order. With no selected
	''' serie the result is empty.
	''' </summary>
	Friend Function GetSelectedColumnsList(Optional WithPoolColumns As Boolean = True, Optional ColumnToSelect As ChartSeries.Serie.Columns.Column = Nothing) As ListItems
		Dim result As ListItems
		Dim items As New ListItems(False)
		If m_SelectedSerie Is Nothing Then
			result = items
		Else
			Dim sortedColumns As SortedList = m_SelectedSerie.ColumnsCategoryAxis.GetList(items, Nothing)
			If WithPoolColumns Then
				sortedColumns = m_SelectedSerie.m_ColumnsPool.GetList(items, sortedColumns)
			End If
			sortedColumns = m_SelectedSerie.ColumnsValueAxis.GetList(items, sortedColumns)
			sortedColumns = m_SelectedSerie.ColumnsData.GetList(items, sortedColumns)
			For i As Integer = 0 To sortedColumns.Count - 1
				items.Add(CType(sortedColumns.GetByIndex(i), ListItem))
			Next
			' ColumnToSelect is selected when present. When it is Nothing or missing, the first
			' item is selected, if any.
			If ColumnToSelect Is Nothing AndAlso items.Count > 0 Then
				items(0).Selected = True
			ElseIf items.KeyExists(ColumnToSelect) Then
				items.GetItem(ColumnToSelect).Selected = True
			ElseIf items.Count > 0 Then
				items(0).Selected = True
			End If
			result = items
		End If
		Return result
	End Function

	''' <summary>
	''' Rebuilds the available column list only for enabled series with no exception, not added by
	''' code, and when KeepTable is False. The condition "0 = 1" is never true, so the query is run
	''' for its columns rather than its rows.
	''' </summary>
	Private Sub SetAvailableColumns(Serie As ChartSeries.Serie, KeepTable As Boolean)
		If Serie IsNot Nothing AndAlso Serie.m_Enabled AndAlso Not Serie.m_ChartException AndAlso Not Serie.m_AddedByCode AndAlso Not KeepTable Then
			Serie.m_ColumnsAvailable.Clear()
			Dim resultTable As Table = Nothing
			Dim failed As Boolean = False
			Dim statement As String = GetStatement(Serie, False, "0 = 1", "", True)
			' An empty statement leaves the list cleared. A failed query falls back to the columns
			' of the serie's origin tables when there are any. Related columns are left out on
			' both paths.
			If statement <> "" Then
				Try
					resultTable = GetTable(statement)
				Catch ex As Exception
					failed = True
				End Try
			End If
			If resultTable IsNot Nothing Then
				For i As Integer = 0 To resultTable.Columns.Count - 1
					Dim column As Tools.Column = resultTable.Columns.Column(i)
					If Not column.IsRelated Then
						Serie.m_ColumnsAvailable.Add(column)
					End If
				Next
			ElseIf failed AndAlso Serie.m_OriginTables IsNot Nothing Then
				For i As Integer = 0 To Serie.m_OriginTables.GetUpperBound(0)
					resultTable = Serie.m_OriginTables(i)
					For j As Integer = 0 To resultTable.Columns.Count - 1
						Dim column As Tools.Column = resultTable.Columns.Column(j)
						If Not column.IsRelated Then
							Serie.m_ColumnsAvailable.Add(column)
						End If
					Next
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Rebuilds the column list with the current selection kept, pushes it into
	''' ListSelectedColumns2, and passes the selected column, or Nothing, to the overload that shows
	''' that column.
	''' </summary>
	Private Sub SetSerieColumn(EditItem As BusinessItem)
		Try
			Dim columns As ListItems = GetSelectedColumnsList(True, SelectedColumn)
			EditControlChangedInner(EditItem.Host, "ListSelectedColumns2", True, True, columns)
			Dim column As ChartSeries.Serie.Columns.Column = Nothing
			If columns.SelectedItem IsNot Nothing Then
				column = CType(columns.SelectedItem.Key, ChartSeries.Serie.Columns.Column)
			End If
			SetSerieColumn(EditItem, column)
		Catch ex As Exception
			m_Portal.Trace.BW2Trace(ex, Me)
		End Try
	End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

End Class

End Namespace
