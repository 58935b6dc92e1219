Imports OblaTec.BW2Browser.Tools
Namespace Controls.Design
''' <summary>
''' Design-time settings of a chart: style, series query parts, column and series appearance, axis,
''' time scale, title and toolbar options.
''' </summary>
Public Class EditChartItem
    Inherits EditControlItem

    ''' <summary>
    ''' Registers every chart setting in Properties in one pass. The third argument of Add is True
    ''' for most entries but False for the four format strings: ChartColumnValueFormat,
    ''' ChartColumnTransFormat, TimeScaleAxisValueFormat and TimeScaleLegendValueFormat. Keep that
    ''' argument as it is when copying a line. The last two arguments are ctNormal and 0 throughout.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        ' Style holds one of the integer keys from GetStyleList, 0 or 1.
        Properties.Add("Style", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' The entry is reached here through the collection's default indexer rather than through
        ' Item as elsewhere. Style is declared tNone even though its list keys are the integers 0
        ' and 1.
        Properties("Style").ListItems = GetStyleList()
        ' None of the li-prefixed entries gets a ListItems in this method. That covers
        ' liChartSeries, liChartRenderer, liChartInscr, liChartColorPalette, liChartTitleFontStyle
        ' and liChartTitleFontFamily. All of them are tNone except the font family, which is
        ' tString.
        Properties.Add("liChartSeries", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        ' Eigenschaften vom Typ Chart.Series

        'Query to retrieve Series
        Properties.Add("ChartSQLSelect", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' The query is split into five separate string settings, Select through OrderBy. OnLayout
        ' looks controls up by the ChartSerie names, not by these ChartSQL property names, so
        ' renaming these entries does not change which controls it marks.
        Properties.Add("ChartSQLWhere", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartSQLGroupBy", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartSQLHaving", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartSQLOrderBy", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        ' ChartColumnType is tNone and has no list attached here, unlike Style and ChartAxisType.
        Properties.Add("ChartColumnType", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartColumnCaptionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' This is one of the four entries created with False as the third argument; its neighbours
        ' pass True.
        Properties.Add("ChartColumnValueFormat", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, False, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartColumnTransFormat", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, False, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartColumnRelatedColumns", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartSerieCaptionKey", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartEnabled", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        Properties.Add("liChartRenderer", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("liChartInscr", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Line width is a plain integer; no range or list limits it here.
        Properties.Add("ChartLineWidth", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartSerieLegendVisible", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        Properties.Add("liChartColorPalette", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Transparency is a plain integer with no list or range set here, so any integer the
        ' editor accepts is stored.
        Properties.Add("ChartTransparencyValue", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        ' Eigenschaften vom Typ ChartAxes.Axis

        Properties.Add("ChartAxisVisible", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartAxisMajorGridlines", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartAxisAutomatic", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartAxisAutoFrom0", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Max and Min are independent decimals; nothing here requires Min to be below Max.
        Properties.Add("ChartAxisMax", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartAxisMin", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Declared tNone, yet its list supplies integer keys between 2 and 6.
        Properties.Add("ChartAxisType", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' Each list is attached right after its Add, since Properties.Item needs the entry to
        ' exist first.
        Properties.Item("ChartAxisType").ListItems = GetAxisTypeList()

        ' Eigenschaften vom Typ Chart.TimeScale

        Properties.Add("TimeScaleAxisValueFormat", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, False, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' The date list was built with ListItems(False) and has string keys, so the property
        ' stores format text such as "Short Date" rather than a number.
        Properties.Item("TimeScaleAxisValueFormat").ListItems = GetDateFormatList()

        ' The legend query is a string setting, but its control is not among the five that
        ' OnLayout marks as SQL.
        Properties.Add("TimeScaleLegendSQL", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("TimeScaleLegendValueFormat", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, False, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' The legend format uses the short Short/Medium/Long list, not the date list used by the
        ' axis format.
        Properties.Item("TimeScaleLegendValueFormat").ListItems = GetTransFormatList()

        Properties.Add("ChartTitle", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        ' The font size is an integer with no bounds set here.
        Properties.Add("ChartTitleFontSize", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("liChartTitleFontStyle", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("liChartTitleFontFamily", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

        ' Eight boolean toolbar settings follow: one for visibility and seven that hide or show
        ' individual pages, sub-containers or filters.
        Properties.Add("ChartTBVisible", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBHidePageSeries", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBHidePageAxis", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBHidePageCommon", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBHideSubContainerLegend", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBHideSubContainerColorPalette", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBHideSubContainerRenderer", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("ChartTBShowFilters", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

    End Sub

    ''' <summary>
    ''' Marks the series query fields as SQL for the editor after the base layout has run. Each name
    ''' is checked first, so a layout without one of these controls is skipped rather than looked up
    ''' by a missing key.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        ' The checks below run only after the base layout returns.
        MyBase.OnLayout()
        ' The five blocks are independent, so any subset of the controls may be present.
        ' ContainsSQL is only ever set to True here and is never cleared.
        If Host.ControlNames.ContainsKey("ChartSerieSelect") Then
            Host.Control("ChartSerieSelect").ContainsSQL = True
        End If
        If Host.ControlNames.ContainsKey("ChartSerieWhere") Then
            Host.Control("ChartSerieWhere").ContainsSQL = True
        End If
        If Host.ControlNames.ContainsKey("ChartSerieGroupBy") Then
            Host.Control("ChartSerieGroupBy").ContainsSQL = True
        End If
        If Host.ControlNames.ContainsKey("ChartSerieHaving") Then
            Host.Control("ChartSerieHaving").ContainsSQL = True
        End If
        If Host.ControlNames.ContainsKey("ChartSerieOrderBy") Then
            Host.Control("ChartSerieOrderBy").ContainsSQL = True
        End If

    End Sub

    ''' <summary>
    ''' Each call builds a new list, so the property that receives it gets its own instance. In this
    ''' file, the lists with string keys use ListItems(False) and the lists with integer keys use
    ''' ListItems(True).
    ''' </summary>
    Private Function GetTransFormatList() As Tools.ListItems
        Dim entries As New ListItems(False)

        ' Key and display text are identical, so the stored value is exactly the text the user
        ' picks.
        entries.Add("Short", "Short")
        ' Medium sits between Short and Long; the display order is simply the order of these Add
        ' calls.
        entries.Add("Medium", "Medium")
        entries.Add("Long", "Long")
        Return entries
    End Function

    ''' <summary>
    ''' Each call builds a new list of ten entries: the blank one, two custom patterns and seven
    ''' named formats. Only TimeScaleAxisValueFormat receives it.
    ''' </summary>
    Private Function GetDateFormatList() As Tools.ListItems
        Dim entries As New ListItems(False)

        ' The empty first entry keeps a blank choice in the list.
        entries.Add("", "")
        ' Custom patterns sit next to the named formats; each is stored as the same text it shows.
        entries.Add("ddd dd.MM.yyyy", "ddd dd.MM.yyyy")
        ' Choosing this entry stores the full pattern, including the time part, as the property's
        ' string value.
        entries.Add("ddd dd.MM.yyyy HH:mm", "ddd dd.MM.yyyy HH:mm")
        ' From here on the entries are named formats rather than patterns; they are stored by name
        ' exactly as shown.
        entries.Add("Short Date", "Short Date")
        entries.Add("Medium Date", "Medium Date")
        entries.Add("Long Date", "Long Date")
        entries.Add("General Date", "General Date")
        entries.Add("Short Time", "Short Time")
        entries.Add("Medium Time", "Medium Time")
        entries.Add("Long Time", "Long Time")
        Return entries
    End Function

    ''' <summary>
    ''' For example, selecting the TimeScale entry stores 1, whatever number Chart.Style.TimeScale
    ''' has. Renaming an enum member changes only the label shown.
    ''' </summary>
    Private Function GetStyleList() As Tools.ListItems
        Dim entries As New ListItems(True)
        ' The keys are literals and do not follow the enum's numeric values; only the display
        ' names come from Chart.Style.
        entries.Add(0, Chart.Style.Normal.ToString)
        entries.Add(1, Chart.Style.TimeScale.ToString)
        Return entries
    End Function

    ''' <summary>
    ''' Selecting WorkWeek stores 6 and selecting Month stores 4. No entry has key 0 or 1, so a
    ''' stored 0 matches none of these choices. The labels come from ToString on the enum members,
    ''' so renaming a member alters the text but not the stored key.
    ''' </summary>
    Private Function GetAxisTypeList() As Tools.ListItems
        Dim entries As New ListItems(True)
        ' Keys do not follow display order: the list shows Day, Week, WorkWeek, Month, Year with
        ' keys 2, 3, 6, 4, 5. Moving a line changes only the order shown, while changing a key
        ' changes the stored value.
        entries.Add(2, ChartAxes.Axis.X.Type.Day.ToString)
        entries.Add(3, ChartAxes.Axis.X.Type.Week.ToString)
        entries.Add(6, ChartAxes.Axis.X.Type.WorkWeek.ToString)
        entries.Add(4, ChartAxes.Axis.X.Type.Month.ToString)
        entries.Add(5, ChartAxes.Axis.X.Type.Year.ToString)
        Return entries
    End Function

End Class
End Namespace
