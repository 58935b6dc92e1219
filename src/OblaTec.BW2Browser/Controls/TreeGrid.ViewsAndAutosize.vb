' Covers four jobs of the grid: per-column value filtering, saving and loading OLAP views as XML,
' sizing columns to their content, and restoring the current row after a reload. FilterColumn
' writes a dialog's result into a header's column filter, and GetCubeRestriction joins every
' header filter into one AND-ed string; ValidateCube saves settings and reopens the cube only when
' a refresh has been flagged. Loading an OLAP view moves every header back to the pool, then moves
' the saved columns into their areas and restores the chart. Row restoration runs through
' SelectCurrentRow(CurrentIDs), which picks a row from a chain of fallbacks and hands it to the
' index overload; both overloads keep m_Active False while they work.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IScrollable, IFilterable
    Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo

    ''' <summary>
    ''' Builds the selection dialog for the currently selected header's column filter, shows it, and
    ''' writes the result back into that filter. With an empty BrowseGUID the filter values are
    ''' copied into a two-column Key/Caption table for a built-in dialog, with selected values
    ''' pre-selected as rows; otherwise only the IDs of the selected values are gathered as the
    ''' browse's starting selection.
    ''' </summary>
    Private Sub FilterColumn(ByVal ColumnName As String)
        Dim Browse As String = m_SelectedHeader.Header.m_ColumnsFilter.BrowseGUID
        Dim Table As Table = New Table
        If Browse = "" Then
            Table.Columns.Add("Key", BW2Global.DataTypeEnum.tString)
            Table.Columns.Add("Caption", BW2Global.DataTypeEnum.tString)
        End If

        Dim Selection As ArrayList = New ArrayList
        Dim Values As ColumnFilter.ColumnValue() = m_SelectedHeader.Header.m_ColumnsFilter.GetValues()
        For L As Integer = 0 To Values.GetUpperBound(0)
            If Browse = "" Then
                Table.Rows.Add(1)
                Table.SetValue(Table.RowCount - 1, "Key", Values(L).ID)
                Table.SetValue(Table.RowCount - 1, "Caption", Values(L).Caption)
            End If
            If Values(L).IsSelected Then
                Selection.Add(Values(L).ID)
                If (Browse = "") Then Table.Rows.Selected(Table.RowCount - 1) = True
            End If
        Next L
        ' When no value is selected this declares an array with upper bound -1, which is an empty
        ' array, so CopyTo still succeeds.
        Dim InitialSelection(Selection.Count - 1) As Long
        Selection.CopyTo(InitialSelection)

        ' BrowserResult starts as OK and SelectedIDs stays Nothing unless a dialog fills it; the
        ' Select Case at the end acts only on OK.
        Dim BrowserResult As OblaTec.BW2Browser.Forms.MessageBoxButton = MessageBoxButton.OK
        Dim SelectedIDs() As Long

        If Browse = "" Then
            Dim ColumnFilterBrowser As OblaTec.BW2Browser.Controls.Grid.Filters.ColumnFilterBrowser = Nothing
            Try
                ' The built-in dialog is created from a fixed GUID; if creation or the cast
                ' throws, the error is traced and the dialog stays Nothing, which turns the result
                ' into Cancel below.
                ColumnFilterBrowser = CType(Container.BusinessItem.CreateItem("2b217578-c46a-46d1-80a9-442c599905c7", False), OblaTec.BW2Browser.Controls.Grid.Filters.ColumnFilterBrowser)
            Catch ex As System.Exception
                ' The inner Try swallows any error raised while tracing or closing, so a failed
                ' dialog creation never escapes this method.
                Try
                    TraceError(ex)
                    If ColumnFilterBrowser IsNot Nothing Then
                        ColumnFilterBrowser.Close()
                        ColumnFilterBrowser = Nothing
                    End If
                Catch
                End Try
            End Try
            If ColumnFilterBrowser Is Nothing Then
                BrowserResult = MessageBoxButton.Cancel
            Else
                ColumnFilterBrowser.Title = ColumnName
                ColumnFilterBrowser.Table = Table
                ColumnFilterBrowser.ShowDialog()
                ' The IDs come from the Key column, which was filled with each ColumnValue's ID,
                ' so they match the IDs that SelectValue expects.
                SelectedIDs = ColumnFilterBrowser.GetSelectedIDs("Key")
                BrowserResult = ColumnFilterBrowser.GetButtonResult()
            End If
        Else
            Dim Restriction As String = m_SelectedHeader.Header.m_ColumnsFilter.BrowseRestriction
            ' The external browse receives the header's own restriction and the currently selected
            ' IDs as its initial selection.
            SelectedIDs = Container.BusinessItem.BrowseMultiSelect(Browse, Restriction, "", BrowserResult, InitialSelection)
        End If

        Select Case BrowserResult
            Case MessageBoxButton.OK
                ' SelectValues gets True only when the dialog returned an empty, non-Nothing
                ' array; otherwise it gets False and each returned ID is then selected. Example:
                ' IDs {5, 9} give SelectValues(False), then SelectValue(5, True) and
                ' SelectValue(9, True); an empty array gives SelectValues(True) and no loop.
                m_SelectedHeader.Header.m_ColumnsFilter.SelectValues(SelectedIDs IsNot Nothing AndAlso SelectedIDs.Length = 0)
                If SelectedIDs IsNot Nothing Then
                    For L As Integer = 0 To SelectedIDs.GetUpperBound(0)
                        m_SelectedHeader.Header.m_ColumnsFilter.SelectValue(SelectedIDs(L), True)
                    Next L
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Combines the restrictions of all filtered headers, row headers first and column headers
    ''' second, into one string joined with " AND ". Example: row filters "A" and "B" plus column
    ''' filter "C" give "A AND B AND C". Headers without a filter or with an empty restriction are
    ''' skipped, so the result is an empty string when nothing is filtered.
    ''' </summary>
    Private Function GetCubeRestriction() As String
        Dim Grids As TGHeaders() = New TGHeaders() {m_RowGCHeaders, m_ColGCHeaders}
        Dim Restriction As String = ""
        For L As Integer = 0 To Grids.GetUpperBound(0)
            Dim Header As String = ""
            For M As Integer = 0 To Grids(L).Count - 1
                Dim H As TGHeaders.TGHeader = Grids(L)(M)
                If H.m_ColumnsFilter IsNot Nothing Then
                    Dim Current As String = H.m_ColumnsFilter.GetRestriction()
                    If Current <> "" Then
                        If Header = "" Then
                            Header = Current
                        Else
                            Header = Header & " AND " + Current
                        End If
                    End If
                End If
            Next M
            If Header <> "" Then
                If Restriction = "" Then
                    Restriction = Header
                Else
                    Restriction = Restriction & " AND " + Header
                End If
            End If
        Next L
        Return Restriction
    End Function

    ''' <summary>
    ''' Rebuilds the cube only when m_RefreshCube is set. The flag is cleared first, so a failure
    ''' during the rebuild is logged once and not retried on every later call. User settings are
    ''' saved before closing so they survive the reopen, and the refresh notice is shown only when
    ''' the cube's last refresh was made by a different user than the portal's current user.
    ''' </summary>
    Private Sub ValidateCube()
        If m_RefreshCube Then
            Try
                m_RefreshCube = False
                SaveUserSettings()
                CloseCube()
                OpenCube()
                UpdateCubeLastRefreshMenuItem()
                If CLng(m_CubeBI.Properties.Item("Cube_LastRefresh_User_ID").Value) <> m_Portal.User.ID Then
                    Container.BusinessItem.ShowInformation(Of OblaTec.BW2Browser.IInteractive)("CubeRefreshed", "Prime", False, Nothing)
                End If
            Catch ex As System.Exception
                m_Portal.Trace.Log(ex, Me)
            End Try
        End If
    End Sub

#Region "Views"

    ''' <summary>
    ''' Called before a view is read or written, so every element the view code touches is asserted
    ''' under its parent first; Rows, Columns and Measures sit at top level, which is why their
    ''' parent is an empty string.
    ''' </summary>
    Private Sub AssertViewElementsExists(ByVal XMLDOM As XMLFile)
        XMLDOM.AssertElementExists("Rows", "")
        XMLDOM.AssertElementExists("Columns", "")
        XMLDOM.AssertElementExists("Measures", "")
        XMLDOM.AssertElementExists("IsChartView", "Optimizations")
        XMLDOM.AssertElementExists("SelectedFilter", "Optimizations")
        XMLDOM.AssertElementExists("RendererType", "ChartSettings")
        XMLDOM.AssertElementExists("ColorCount", "ChartSettings")
        XMLDOM.AssertElementExists("ColorType", "ChartSettings")
        XMLDOM.AssertElementExists("LegendVisible", "ChartSettings")
    End Sub

    ''' <summary>
    ''' Acts only in OLAP style. All row, column and measure headers are first moved back to the
    ''' pool, so the saved view rebuilds each area from empty and a header ends up only where the
    ''' view puts it.
    ''' </summary>
    Private Sub Views_OnLoadView(ByVal XMLDOM As XMLFile) Handles m_Views.OnLoadView

        If m_Style = StyleTypes.OLAP Then

            ' The headers are copied into a separate list before moving, so the index-based loop
            ' does not walk the live collection while headers are being moved out of it.
            Dim Headers As ArrayList = New ArrayList
            For L As Integer = 0 To m_RowGCHeaders.Count - 1
                Headers.Add(m_RowGCHeaders(L))
            Next L
            For L As Integer = 0 To Headers.Count - 1
                Dim H As MoveHeaderStruct
                H.Source = HeaderSources.RowGC
                H.Header = Headers(L)
                HeaderToPool(H, False)
            Next L

            Headers = New ArrayList
            For L As Integer = 0 To m_ColGCHeaders.Count - 1
                Headers.Add(m_ColGCHeaders(L))
            Next L
            For L As Integer = 0 To Headers.Count - 1
                Dim H As MoveHeaderStruct
                H.Source = HeaderSources.ColGC
                H.Header = Headers(L)
                HeaderToPool(H, False)
            Next L

            Headers = New ArrayList
            For L As Integer = 0 To m_MeasuresHeaders.Count - 1
                Headers.Add(m_MeasuresHeaders(L))
            Next L
            For L As Integer = 0 To Headers.Count - 1
                Dim H As MoveHeaderStruct
                H.Source = HeaderSources.MEASURES
                H.Header = Headers(L)
                HeaderToPool(H, False)
            Next L

            ' The saved columns are moved back area by area, in the order their elements appear in
            ' the XML.
            AssertViewElementsExists(XMLDOM)

            ViewLoadColumns(XMLDOM, "Rows", "", HeaderSources.RowGC)
            ViewLoadColumns(XMLDOM, "Columns", "", HeaderSources.ColGC)
            ViewLoadColumns(XMLDOM, "Measures", "", HeaderSources.MEASURES)

            ' A chart view enables the GridView item and disables ChartView, then configures the
            ' chart before its settings are read, because ViewLoadChart does nothing unless the
            ' grid is already in chart mode. A grid view that finds the chart active swaps the
            ' menu states and disposes the chart.
            If XMLDOM.GetBoolean("IsChartView", "Optimizations") Then
                If MenuItem.KeyExists("GridView") Then MenuItem.Item("GridView").Enabled = True
                If MenuItem.KeyExists("ChartView") Then MenuItem.Item("ChartView").Enabled = False
                ChartConfigure()
                ViewLoadChart(XMLDOM)
                ChartConfigureTB()
            Else
                If IsInChartMode() Then
                    If MenuItem.KeyExists("GridView") Then MenuItem.Item("GridView").Enabled = False
                    If MenuItem.KeyExists("ChartView") Then MenuItem.Item("ChartView").Enabled = True
                    ChartDispose()
                End If
            End If

            ' Called last in both branches, so the data is refreshed for the new header layout and
            ' display mode.
            InvalidateData()
        End If
    End Sub

    ''' <summary>
    ''' Unlike loading, saving is not limited to OLAP style; the chart settings are written only
    ''' when chart mode is active.
    ''' </summary>
    Private Sub Views_OnSaveView(ByVal XMLDOM As XMLFile) Handles m_Views.OnSaveView
        AssertViewElementsExists(XMLDOM)

        ViewSaveColumns(XMLDOM, "Rows", "", m_RowGCHeaders)
        ViewSaveColumns(XMLDOM, "Columns", "", m_ColGCHeaders)
        ViewSaveColumns(XMLDOM, "Measures", "", m_MeasuresHeaders)
        XMLDOM.SetValue("IsChartView", "Optimizations", IsInChartMode())
        ViewSaveChart(XMLDOM)
    End Sub

    ''' <summary>
    ''' Moves each column listed under the given element into the Source area and restores its
    ''' filter. The second attribute of each element holds the column name that MoveColumn looks up;
    ''' a name that no longer matches a column gives Nothing, and that entry is skipped.
    ''' </summary>
    Private Sub ViewLoadColumns(ByVal XMLDOM As XMLFile, ByVal Name As String, ByVal Parent As String, ByVal Source As HeaderSources)
        Dim Nodes As Xml.XmlNodeList = XMLDOM(Name, Parent).ChildNodes
        For L As Integer = 0 To Nodes.Count - 1
            If TypeOf Nodes(L) Is Xml.XmlElement Then
                Dim Element As Xml.XmlElement = CType(Nodes(L), Xml.XmlElement)
                Dim Key As String = Element.Attributes(0).InnerText
                Dim ColumnName As String = Element.Attributes(1).InnerText
                Dim Header As OblaTec.BW2Browser.Controls.Grid.TGHeaders.TGHeader = MoveColumn(ColumnName, Source, False)

                If Header IsNot Nothing AndAlso Header.m_ColumnsFilter IsNot Nothing Then
                        Dim ShowEmptyValues As Boolean = XMLDOM.GetBoolean(XMLDOM.GetElement("ShowEmptyValues", Element))
                        Header.m_ColumnsFilter.ShowEmptyValues = ShowEmptyValues

                        Dim ColumnData As Xml.XmlNode = XMLDOM("ColumnData", Element)
                        ' Two stored layouts are read. Without attributes on ColumnData, each
                        ' child only sets its own value. With attributes, the first one is a
                        ' show-all flag: True resets through SelectValues(False) and then applies
                        ' each child, while False calls SelectValues(True) and ignores the
                        ' children.
                        If ColumnData.Attributes.Count <= 0 Then
                            For M As Integer = 0 To ColumnData.ChildNodes.Count - 1
                                If TypeOf ColumnData.ChildNodes(M) Is Xml.XmlElement Then
                                    Dim E As Xml.XmlElement = CType(ColumnData.ChildNodes(M), Xml.XmlElement)
                                    ' The ID is converted implicitly from the first attribute's
                                    ' text; text that is not numeric throws here and aborts the
                                    ' rest of the load.
                                    Dim ID As Long = E.Attributes(0).InnerText
                                    Dim IsSet As Boolean = XMLDOM.GetBoolean(XMLDOM.GetElement("IsSet", E))
                                    Header.m_ColumnsFilter.SelectValue(ID, IsSet)
                                End If
                            Next M
                            ' Case "ColumnData" With support for Show/Hide All
                        ElseIf ColumnData.Attributes.Count > 0 Then
                            Dim ShowAll As Boolean = True
                            ' The attribute text is converted implicitly to Boolean, so only text
                            ' that converts, such as "True" or "False", is accepted.
                            If ColumnData.Attributes.Count > 0 Then ShowAll = ColumnData.Attributes(0).InnerText
                            If ShowAll Then
                                Header.m_ColumnsFilter.SelectValues(False)
                                For M As Integer = 0 To ColumnData.ChildNodes.Count - 1
                                    If TypeOf ColumnData.ChildNodes(M) Is Xml.XmlElement Then
                                        Dim E As Xml.XmlElement = CType(ColumnData.ChildNodes(M), Xml.XmlElement)
                                        Dim ID As Long = E.Attributes(0).InnerText
                                        Dim IsSet As Boolean = XMLDOM.GetBoolean(XMLDOM.GetElement("IsSet", E))
                                        Header.m_ColumnsFilter.SelectValue(ID, IsSet)
                                    End If
                                Next M
                            Else
                                Header.m_ColumnsFilter.SelectValues(True)
                            End If
                        End If
                End If
            End If
        Next L
    End Sub

    ''' <summary>
    ''' Reads the renderer, palette, color count and legend visibility into the first series only.
    ''' Outside chart mode the stored settings are ignored.
    ''' </summary>
    Private Sub ViewLoadChart(ByVal XMLDOM As XMLFile)
        If IsInChartMode() Then
            Dim Serie As ChartSeries.Serie = m_Chart.Series.Item(0)
            Serie.RenderHint.SetRenderer(XMLDOM.GetInteger("RendererType", "ChartSettings"))
            Dim Count As Integer = XMLDOM.GetInteger("ColorCount", "ChartSettings")
            Serie.m_Colors.SetColors(XMLDOM.GetInteger("ColorType", "ChartSettings"), Count)
            Serie.m_Legend.m_Visible = XMLDOM.GetBoolean("LegendVisible", "ChartSettings")
        End If
    End Sub

    ''' <summary>
    ''' Outside chart mode nothing is written, so the ChartSettings elements keep the values they
    ''' already hold in the XML.
    ''' </summary>
    Private Sub ViewSaveChart(ByVal XMLDOM As XMLFile)
        If IsInChartMode() Then
            Dim Serie As ChartSeries.Serie = m_Chart.Series.Item(0)
            XMLDOM.SetValue("RendererType", "ChartSettings", CInt(Serie.RenderHint.Renderer.m_Type))
            XMLDOM.SetValue("ColorCount", "ChartSettings", Serie.m_Colors.Count)
            XMLDOM.SetValue("ColorType", "ChartSettings", CInt(Serie.m_Colors.Palette))
            XMLDOM.SetValue("LegendVisible", "ChartSettings", Serie.m_Legend.m_Visible)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sets each column's width from its measured data and caption, then re-arranges the columns.
    ''' Without Columns, every column header is sized; OLAP style returns at once and nothing is
    ''' changed.
    ''' </summary>
    Public Sub AutosizeColumnsToOptimalWidth(ByVal Optional Columns As OblaTec.BW2Browser.Controls.TreeGridColumn() = Nothing)

        If m_Style = StyleTypes.OLAP Then
            Exit Sub
        End If

        Dim G As Graphics = Nothing
        Try
            ' One Graphics object from the container is used for all text measurement and is
            ' disposed in Finally, even when measuring throws.
            G = Me.Container.CreateGraphics()

            Dim Calculations As Hashtable = New Hashtable()
            Dim DefaultWidth As Integer = TGHeaders.TGHeader.m_DefaultMinimumWidth
            ' Data and caption widths are capped at 30% of the primary screen's working area; for
            ' a 1920-pixel-wide area the cap is 576.
            Dim MaxWidth As Integer = CInt(Screen.PrimaryScreen.WorkingArea.Width * 0.3)

            Dim MaxColumns As Integer = m_ColumnHeaders.Count - 1
            If Not Columns Is Nothing Then
                MaxColumns = Columns.GetUpperBound(0)
            End If
            For K As Integer = 0 To MaxColumns

                Dim Header As TGHeaders.TGHeader = Nothing
                If Not Columns Is Nothing Then
                    Header = Columns(K).Header
                Else
                    Header = m_ColumnHeaders(K)
                End If
                ' Width tracks the widest cell, Total the sum of measured cells, and Middle ends
                ' up as their average; all start from the default minimum width.
                Dim Width As Integer = DefaultWidth
                Dim Middle As Integer = DefaultWidth
                Dim Total As Integer = 0

                ' Only columns without picture behaviour are measured from their data; picture
                ' columns keep the default width, except in OutlookBigIcons style below.
                If Header.m_PictureBehaviour = PictureBehaviour.none Then
                    Dim Count As Integer = 0
                    For Y As Integer = 0 To m_RowNodes.Count - 1
                        Dim Node As OblaTec.BW2Browser.Controls.Grid.TGNodes.Node = m_RowNodes.Item(Y)
                        Dim AllowOutlookStyleIndention As Boolean = True
                        Dim IsRootOutlookTopic As Boolean = False
                        ' In the Outlook styles, level-1 nodes are topic rows and are not
                        ' measured; Outlook and OutlookBigIcons also leave indentation out of the
                        ' width.
                        Select Case m_DrawingStyle
                            Case TreeGrid.DrawingStyleTypes.OutlookBigIcons, TreeGrid.DrawingStyleTypes.Outlook
                                AllowOutlookStyleIndention = False
                                If Node.Level = 1 Then
                                    IsRootOutlookTopic = True
                                End If
                            Case TreeGrid.DrawingStyleTypes.OutlookAndHierarchy
                                If Node.Level = 1 Then
                                    IsRootOutlookTopic = True
                                End If
                        End Select
                        If Not IsRootOutlookTopic Then
                            ' Outside hierarchical style, nodes with a key are skipped and only
                            ' nodes with an empty key are measured; in hierarchical style every
                            ' node is measured. DataLink must point into the table.
                            If Node.Key = "" OrElse m_Style = StyleTypes.Hierarchical Then
                                Dim Index As Integer = Node.DataLink
                                If Index >= 0 AndAlso Index < m_Table.RowCount Then
                                    Dim Value As Object = m_Table.GetValue(Index, Header.m_FieldIndex)
                                    ' For calculated columns in hierarchical style, parent nodes
                                    ' show their node-local value, or a blank when
                                    ' m_CalculateEmpty is set, and rows whose parent-type column
                                    ' holds 2 are blanked, so the measured text matches what is
                                    ' drawn.
                                    If m_Style = StyleTypes.Hierarchical AndAlso Header.ToCalculate Then
                                        If Node.ChildCount > 0 Then
                                            If Header.m_CalculateEmpty Then
                                                Value = ""
                                            Else
                                                Value = Node.LocalValue(Header.m_FieldIndex)
                                            End If
                                        End If
                                        ' Indexing Columns by name is used as a true/false test
                                        ' for whether the column exists.
                                        If m_Table.Columns(m_HierarchicalIsParentColumn) Then
                                            If Index >= 0 AndAlso Index < m_Table.RowCount Then
                                                Dim HierarchicalType As Integer = m_Table.GetValue(Index, m_HierarchicalIsParentColumn)
                                                If HierarchicalType = 2 Then
                                                    Value = "" 'double line
                                                End If
                                            End If
                                        End If
                                    End If
                                    Dim Text As String = GetFormattedText(Value, Header.ValueFormat(False), -1, False)
                                    Dim Rules As ArrayList = GetMatchingRules(Node, "")
                                    Dim Formats As OblaTec.BW2Browser.Controls.Grid.Formatting.DataRowFormat() = GetAdditionalFormats(Node, Header, Rules, Nothing)
                                    ' The measured text gets 2 pixels of padding. Matching rules
                                    ' and additional formats are applied so that bold or larger
                                    ' fonts are measured as drawn.
                                    Dim Current As Integer = CInt(m_Formatting.GetWidth(G, Text, Formats, Header.m_Node, Node)) + 2
                                    Dim BMP As Bitmap = GetPrefixPicture(Header, Index)
                                    Dim PostfixText As String = GetPostfixText(Header, Index)
                                    ' With both a prefix picture and postfix text, OutlookBigIcons
                                    ' adds the larger of the big-icon size and the postfix width;
                                    ' other styles add picture width, a 5-pixel gap and the
                                    ' postfix width. Example: a 16-pixel picture and a 40-pixel
                                    ' postfix add 61.
                                    If Not BMP Is Nothing AndAlso PostfixText <> "" Then
                                        Dim PostFormats As OblaTec.BW2Browser.Controls.Grid.Formatting.DataRowFormat() = GetAdditionalFormats(Node, Header.PostfixColumn, Rules, Header)
                                        Dim PostfixCurrent As Integer = m_Formatting.GetWidth(G, PostfixText, PostFormats, Header.m_Node, Node)
                                        If m_DrawingStyle = DrawingStyleTypes.OutlookBigIcons Then
                                            Current = Current + Math.Max(m_OutlookStyleBIG_PicSize, PostfixCurrent)
                                        Else
                                            Current = Current + BMP.Width + 5 + PostfixCurrent
                                        End If
                                    ElseIf Not BMP Is Nothing Then
                                        If m_DrawingStyle = DrawingStyleTypes.OutlookBigIcons Then
                                            Current = Current + m_OutlookStyleBIG_PicSize
                                        Else
                                            Current = Current + BMP.Width + 5
                                        End If
                                    ElseIf PostfixText <> "" Then
                                        Dim PostFormats As OblaTec.BW2Browser.Controls.Grid.Formatting.DataRowFormat() = GetAdditionalFormats(Node, Header.PostfixColumn, Rules, Header)
                                        Current = Current + CInt(m_Formatting.GetWidth(G, PostfixText, PostFormats, Header.m_Node, Node))
                                    End If
                                    If Header.m_Indent Then
                                        If AllowOutlookStyleIndention Then
                                            Current = Current + GetRowIndention(Node.Level)
                                        End If
                                    End If
                                    ' Each cell counts as at least the default width, so short
                                    ' cells cannot pull the average below it.
                                    If Current < DefaultWidth Then Current = DefaultWidth
                                    Total = Total + Current
                                    Width = Math.Max(Width, Current)
                                End If
                            End If
                        End If
                    Next Y
                    If Width > MaxWidth Then Width = MaxWidth
                    ' The average divides by all row nodes, including skipped topic and keyed
                    ' nodes, so skipped nodes lower it. Example: Total 300 over 4 nodes gives 75.
                    Middle = Total / m_RowNodes.Count
                ElseIf m_DrawingStyle = DrawingStyleTypes.OutlookBigIcons Then
                    Width = m_OutlookStyleBIG_PicSize
                    If Width > MaxWidth Then
                        Width = MaxWidth
                        Middle = MaxWidth
                    End If
                End If
                ' The caption is measured in the header font with 3 pixels of padding; a header
                ' showing a picture uses the default width plus 3 instead.
                Dim TitleWidth As Integer = DefaultWidth + 3
                If Header.m_PictureKey = "" Then
                    Dim Size As System.Drawing.SizeF = G.MeasureString(Header.Caption, m_Formatting.DefaultFormat.Header.Font.m_Font)
                    TitleWidth = CInt(Size.Width) + 3
                End If
                If TitleWidth > MaxWidth Then TitleWidth = MaxWidth
                Dim Calculation As AutosizeInfos
                Calculation.MaxDataWidth = Width
                Calculation.DataMiddleValue = Middle
                Calculation.HeaderWidth = TitleWidth
                ' The table is keyed by header, so a header passed twice in Columns makes
                ' Hashtable.Add throw.
                Calculations.Add(Header, Calculation)
            Next K

            ' Widens a column toward its caption only when the data is not far narrower, then
            ' limits it to four times the average. Example: data 40 and caption 100 give 100,
            ' since 3*40+4=124 reaches 100; data 30 and caption 100 give 90. If 90 exceeds 4 times
            ' an average of 20, the result is 30, because the maximum data width of 30 lies
            ' between the average and the caption width.
            Dim E As IEnumerator = Calculations.Keys.GetEnumerator
            Do While (E.MoveNext())
                Dim Header As TGHeaders.TGHeader = E.Current
                Dim Info As AutosizeInfos = Calculations(E.Current)
                Dim CurrentWidth As Integer = Info.MaxDataWidth
                If CurrentWidth < Info.HeaderWidth Then
                    If (3 * CurrentWidth + 4) >= Info.HeaderWidth Then
                        CurrentWidth = Info.HeaderWidth
                    Else
                        CurrentWidth = 3 * CurrentWidth
                    End If
                End If
                If CurrentWidth > 4 * Info.DataMiddleValue Then
                    If Info.MaxDataWidth > Info.DataMiddleValue AndAlso Info.MaxDataWidth < Info.HeaderWidth Then
                        CurrentWidth = Info.MaxDataWidth
                    Else
                        CurrentWidth = Info.DataMiddleValue
                    End If
                End If
                Header.SetWidth(CurrentWidth)
            Loop

            ' The columns are laid out again once, after every width has been set.
            ArrangeColumns()

        Finally
            If G IsNot Nothing Then
                G.Dispose()
                G = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Collects the IDs used to restore the row after a reload. The new-item ID and the last
    ''' selected ID are one-shot: each is reset once read, and taking a new ID also clears the
    ''' remembered selection. The current row's ID is read only outside OLAP style when the ID
    ''' column exists; members left unassigned keep their defaults, which SelectCurrentRow treats as
    ''' no ID when zero.
    ''' </summary>
    Private Function GetCurrentIDs() As CurrentIDs
        Dim Return_ As CurrentIDs
        If m_NewItemID <> -1 Then
            Return_.m_NewID = m_NewItemID
            m_NewItemID = -1
            m_RememberedSelectedIDs.Clear()
        End If
        If m_LastSelectedItemID <> 0 Then
            Return_.m_LastSelectedID = m_LastSelectedItemID
            m_LastSelectedItemID = 0
        End If
        If m_Style <> StyleTypes.OLAP AndAlso m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount AndAlso m_Table.Columns(IDColumn) Then
            Return_.m_CurrentID = m_Table.GetValue(m_Table.CurrentRowIndex, IDColumn)
        End If
        Return Return_
    End Function

    ''' <summary>
    ''' Only hierarchical style can refuse a row. An explicit selectable column decides when
    ''' present; otherwise Outlook styles allow only rows with a BW2Level above 1, so topic rows
    ''' cannot be selected. Out-of-range indexes such as -1, other styles and any error all return
    ''' True.
    ''' </summary>
    Public Function IsRowSelectable(ByVal RowIndex As Integer) As Boolean
        Try
            If m_Style = StyleTypes.Hierarchical AndAlso RowIndex >= 0 AndAlso RowIndex < m_Table.RowCount Then
                If m_HierarchicalRowSelectableColumn <> "" AndAlso m_Table.Columns(m_HierarchicalRowSelectableColumn) Then
                    Return CBool(m_Table.GetValue(RowIndex, m_HierarchicalRowSelectableColumn))
                Else
                    If IsOutlookStyle() Then
                        If CInt(m_Table.GetValue(RowIndex, "BW2Level")) > 1 Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If
                End If
            Else
                Return True
            End If
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Node index 0 and below are not mapped to a data row, so they keep the table's current row.
    ''' The row is reselected only when it changes or ForceUpdate is set; if the selection then lies
    ''' outside the visible area, the scrollbar is moved by ScrollAdder before layout and repaint.
    ''' UpdateCellRow always runs.
    ''' </summary>
    Private Sub UpdateCurrentRow(ByVal RowNodeIndex As Integer, ByVal Optional ShiftPressed As Boolean = False, ByVal Optional ControlPressed As Boolean = False, ByVal Optional ScrollAdder As Integer = 0, ByVal Optional ForceUpdate As Boolean = False)
        Dim CurrentRowIndex As Integer = m_Table.CurrentRowIndex
        If RowNodeIndex > 0 Then CurrentRowIndex = m_RowNodes.Item(RowNodeIndex).DataLink
        If ForceUpdate OrElse CurrentRowIndex <> m_Table.CurrentRowIndex Then
            SelectCurrentRow(CurrentRowIndex, ShiftPressed, ControlPressed)
            If Not SelectionVisible() AndAlso m_ScrollV.Visible Then
                m_ScrollV.Value = m_ScrollV.Value + ScrollAdder
                CheckScrollVertical()
            End If
            OnResize(Me.Position, Me.Size)
            InvalidateDisplay()
        End If
        UpdateCellRow()
    End Sub

    ''' <summary>
    ''' Restores the current row from the IDs, trying in order: the first of the last selected IDs
    ''' (which also clears the table selection), the new ID, the last selected ID, the current ID, a
    ''' row that is not performed, and finally m_NextID. m_Active stays False throughout and is set
    ''' back to True in Finally, not to its earlier value.
    ''' </summary>
    Private Sub SelectCurrentRow(ByVal IDs As CurrentIDs)
        Try
            m_Active = False
            CleanUpRememberedIDs()
            Try
                If m_Table.RowCount <= 0 Then
                    m_Table.CurrentRowIndex = -1
                ElseIf m_Table.Columns(IDColumn) Then
                    Dim Index As Integer = -1
                    If IDs.m_LastSelectedIDs IsNot Nothing AndAlso IDs.m_LastSelectedIDs.Length >= 1 Then
                        Index = m_Table.GetRowIndex(IDs.m_LastSelectedIDs(0), IDColumn)
                        m_Table.Rows.ClearSelection()
                    End If
                    If Index < 0 AndAlso IDs.m_NewID <> 0 Then Index = m_Table.GetRowIndex(IDs.m_NewID, IDColumn)
                    If Index < 0 AndAlso IDs.m_LastSelectedID <> 0 Then Index = m_Table.GetRowIndex(IDs.m_LastSelectedID, IDColumn)
                    If IDs.m_CurrentID <> 0 AndAlso Index < 0 Then Index = m_Table.GetRowIndex(IDs.m_CurrentID, IDColumn)
                    If Index < 0 OrElse Index >= m_Table.RowCount Then
                        Dim M As Boolean = True
                        Dim J As Integer = GetNotPerformedRowIndex()
                        If J <> -1 Then
                            M = False
                            Index = J
                        End If
                        If M Then Index = m_Table.GetRowIndex(m_NextID, IDColumn)
                    ElseIf m_Table.CurrentRowIndex < 0 Then
                        If m_RememberedCurrentRow >= 0 AndAlso m_RememberedCurrentRow < m_Table.RowCount Then
                            m_Table.CurrentRowIndex = m_RememberedCurrentRow
                        End If
                    End If
                    ' A found row that may not be selected becomes -1, so no row is selected.
                    If Not IsRowSelectable(Index) Then Index = -1
                    If Index >= 0 AndAlso Index < m_Table.RowCount Then
                        SelectCurrentRow(Index)
                    Else
                        m_Table.CurrentRowIndex = -1
                    End If
                    ' When nothing was found and m_SelectLastRow is set, the data row of the last
                    ' node is selected instead.
                    If m_Table.CurrentRowIndex < 0 OrElse m_Table.CurrentRowIndex >= m_Table.RowCount Then
                        If m_SelectLastRow Then
                            Dim LastNodeIndex As Integer = GetLastNodeIndex(m_RowNodes)
                            If LastNodeIndex >= 0 AndAlso LastNodeIndex < m_RowNodes.Count Then
                                Dim LastRowIndex As Integer = m_RowNodes.Item(LastNodeIndex).DataLink
                                If LastRowIndex >= 0 AndAlso LastRowIndex < m_Table.RowCount Then
                                    SelectCurrentRow(LastRowIndex)
                                End If
                            End If
                        End If
                    End If
                    ' With more than one remembered ID, every one that still exists and may be
                    ' selected is added to the selection next to the current row.
                    If IDs.m_LastSelectedIDs IsNot Nothing AndAlso IDs.m_LastSelectedIDs.Length > 1 Then
                        For J As Integer = 0 To IDs.m_LastSelectedIDs.GetUpperBound(0)
                            Dim N As Integer = m_Table.GetRowIndex(IDs.m_LastSelectedIDs(J), IDColumn)
                            If N >= 0 AndAlso IsRowSelectable(N) Then
                                m_Table.Rows.Selected(N) = True
                            End If
                        Next J
                    End If
                End If
            Catch ex As System.Exception
                ' Any error while restoring leaves the table without a current row, and the
                ' fallback below picks one.
                m_Table.CurrentRowIndex = -1
            End Try
            ' m_NextID applies to one restore only and is reset here.
            m_NextID = 0
            If m_Table.CurrentRowIndex < 0 OrElse m_Table.CurrentRowIndex >= m_Table.RowCount Then
                ' With a non-empty tree, the first node's data row is selected, or data row 0 when
                ' GetFirstNodeIndex returns 0 or less; an empty tree resets the selected item ID
                ' to 0.
                If m_RowNodes.Item(0).ChildCount > 0 Then
                    Dim J As Integer = GetFirstNodeIndex(False, True)
                    If J > 0 Then
                        SelectCurrentRow(m_RowNodes.Item(J).DataLink)
                    Else
                        SelectCurrentRow(0)
                    End If
                Else
                    SetSelectedItemID(0)
                End If
            End If
            ' The node index is synced to the chosen row before the remembered IDs are selected
            ' again.
            SetCurrentNodeIndex()
            SelectRememberedIDs()
        Finally
            m_Active = True
        End Try
    End Sub

    ''' <summary>
    ''' Raise <c>SelectionChanged</c> event and do not call <c>SelectItem</c> if SelectItem is False or if has Shift or Control Key pressed
    ''' </summary>
    Private Sub SelectCurrentRow(ByVal Index As Integer, ByVal Optional ShiftPressed As Boolean = False, ByVal Optional ControlPressed As Boolean = False, ByVal Optional RightClick As Boolean = False, ByVal Optional SelectItem As Boolean = True)
        ' The previous flag values are captured so that nested calls, such as those from
        ' SelectCurrentRow(CurrentIDs), leave m_Active False until the outermost caller restores
        ' it.
        Dim WasActive As Boolean = m_Active
        Dim WasDontRaise As Boolean = m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged
        Try
            m_Active = False
            ' The current-index change below must not raise the query-menu event. Both flags are
            ' restored to their previous values in Finally.
            m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged = True
            ' In single-select mode only the old current row is deselected when it is valid;
            ' otherwise the whole selection is cleared.
            If MultiSelect Then
                BeforeSelectCurrentRow(ShiftPressed, ControlPressed, Index, RightClick)
            Else
                If m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount Then
                    m_Table.Rows.Selected(m_Table.CurrentRowIndex) = False
                Else
                    m_Table.Rows.ClearSelection()
                End If
            End If
            ' Index may be -1 or out of range; the current index is still set, but a row is marked
            ' selected only when Index is within the table.
            m_Table.CurrentRowIndex = Index
            SetCurrentNodeIndex()
            If MultiSelect Then
                AfterSelectCurrentRow(ShiftPressed, ControlPressed, RightClick)
            Else
                If Index >= 0 AndAlso Index < m_Table.RowCount Then
                    m_Table.Rows.Selected(Index) = True
                End If
            End If
            If SelectItem AndAlso (Not MultiSelect OrElse (Not ShiftPressed AndAlso Not ControlPressed)) Then Me.SelectItem(m_Table.CurrentRowIndex) Else RaiseSelectionChangedEvent()
            RefreshSelectionMenuItemEnabled()
        Finally
            m_Active = WasActive
            m_DontRaiseQueryMenuItemEventOnCurrentIndexChanged = WasDontRaise
        End Try
    End Sub

End Class
End Namespace
