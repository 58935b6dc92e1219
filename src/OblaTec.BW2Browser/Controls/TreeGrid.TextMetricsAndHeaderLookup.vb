' Supplies the grid's helper routines for resolving related list IDs, substituting event-control
' placeholders into SQL, measuring text, building per-cell format arrays, resetting the link and
' measure-header styles, and finding headers by coordinate, GUID or field name. The header lookups
' walk the grid's several header collections in a fixed order and return the first match, so a
' name or GUID present in more than one collection resolves to the earliest one searched. Each
' text measurement creates its own Graphics from Container and disposes it before returning.
' ReplaceSQL lets Container and its business item rewrite the statement before it scans for
' event-control tokens.
Option Strict On
Option Explicit On

Imports OblaTec.BW2Browser.Tools
Imports System.Globalization
Imports System.Math
Imports System.Drawing.Imaging
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports OblaTec.BW2Browser.Controls.Grid.TGRules
Imports OblaTec.BW2Browser.Controls.Grid.TGNodes
Imports OblaTec.BW2Browser.Controls.Grid

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IScrollable, IFilterable, OblaTec.BW2Browser.Infos.IUpdatableGridInfo

#Region "Public Rules And Columns"

    ''' <summary>
    ''' Turns a cell's comma-separated related value into IDs. It returns an empty array when the
    ''' row's DataLink is outside the table, and Nothing when the column isn't related. Without a
    ''' backslash in Translation, each item is parsed directly and unparseable items become 0, so
    ''' "12,abc,7" gives {12,0,7}. With a backslash, each item is resolved to a member ID and
    ''' translated, and items resolving to 0 are dropped, so the result can be shorter than the item
    ''' list.
    ''' </summary>
    Private Function GetListIDs(VisibleColumn As TGHeaders.TGHeader,
                                VisibleRow As TGHeaders.TGHeader) As Int64()
        Dim ListIDs(-1) As Int64
        Dim Index As Integer = VisibleRow.m_Node.DataLink

        If Index < 0 OrElse
            Index >= m_Table.RowCount Then Return ListIDs

        If Not m_Table.Columns.Column(VisibleColumn.m_FieldIndex).IsRelated Then Return Nothing

        Dim FieldIndex As Integer = m_Table.Columns.Column(VisibleColumn.m_FieldIndex).TranslatedFrom
        ' The raw value comes from the column this one is translated from. A Nothing value becomes
        ' "", and Split then yields one empty item, so the direct path returns {0} for an empty
        ' cell.
        Dim Values() As String = Split(If(CStr(m_Table.GetValue(Index, FieldIndex)), ""), ",")
        Dim I As Integer

        ' InStr returns 0 when the character is absent, so this branch handles translations
        ' without a backslash.
        If InStr(VisibleColumn.Translation, "\") <= 0 Then
            ReDim ListIDs(Values.GetUpperBound(0))

            For I = 0 To Values.GetUpperBound(0)
                If Not Int64.TryParse(Values(I), ListIDs(I)) Then ListIDs(I) = 0
            Next

            Return ListIDs
        End If

        Dim IDs As New ArrayList

        For I = 0 To Values.GetUpperBound(0)
            Dim Value As String = Values(I)

            ' The source column's data type decides how an item becomes a member ID: strings are
            ' looked up as GUIDs in the configuration, and integers and longs are parsed. Any
            ' other type adds nothing, so the result is empty for such columns.
            Select Case m_Table.Columns.Column(FieldIndex).DataType
                Case BW2Global.DataTypeEnum.tString
                    Dim GUID As String = Value
                    Dim MemberID As Int64 = m_Portal.ConfigurationInfo.GetIDFromGUID(GUID)

                    If MemberID <> 0 Then
                        Dim Tree As Cache.TranslationTree = m_Portal.Cache.GetTranslationTree(VisibleColumn.Translation)

                        IDs.Add(Tree.Translate(MemberID))
                    End If
                Case BW2Global.DataTypeEnum.tInteger,
                     BW2Global.DataTypeEnum.tLong
                    Dim MemberID As Int64

                    If Not Int64.TryParse(Value, MemberID) Then MemberID = 0

                    If MemberID <> 0 Then
                        Dim Tree As Cache.TranslationTree = m_Portal.Cache.GetTranslationTree(VisibleColumn.Translation)

                        IDs.Add(Tree.Translate(MemberID))
                    End If
            End Select
        Next

        ' With no collected IDs this becomes ReDim ListIDs(-1), an empty array rather than
        ' Nothing.
        ReDim ListIDs(IDs.Count - 1)

        IDs.CopyTo(ListIDs)

        Return ListIDs
    End Function

#End Region

    ''' <summary>
    ''' Container and then its business item rewrite the SQL first. Any exception from either is
    ''' swallowed, so the scan continues on whatever text resulted. Only [{eventcontrol.…}] tokens
    ''' are handled here; other tokens stay as they are.
    ''' </summary>
    Private Function ReplaceSQL(SQL As String,
                                Optional SQLConform As Boolean = True,
                                Optional FirstPlaceReplacements As IDictionary = Nothing) As String
        If Not Me.Container Is Nothing Then
            Try
                SQL = Container.ReplaceSQL(SQL)
                SQL = Container.BusinessItem.ReplaceSQL(SQL, SQLConform, FirstPlaceReplacements, False)
            Catch
            End Try
        End If

        Dim Res As String = SQL

        Try
            Dim Start As Integer = 1
            Dim POS As Integer = 1

            ' Start finds the next "[{" from POS, and POS finds the closing "}]" from Start. The
            ' loop ends when either is missing. Positions are taken from SQL while replacements go
            ' into Res, so replacing never shifts the scan.
            While Start > 0 AndAlso POS > 0
                Start = InStr(POS, SQL, "[{")

                If Start > 0 Then
                    POS = InStr(Start, SQL, "}]")

                    If POS > 0 Then
                        ' InStr positions are 1-based and Substring is 0-based, so Start + 1 skips
                        ' the brace. For "a[{x}]", Start = 2 and POS = 5, which gives Substring(3,
                        ' 1) = "x".
                        Dim Token As String = SQL.Substring(Start + 1, POS - Start - 2)

                        If Token.StartsWith("eventcontrol.", StringComparison.InvariantCultureIgnoreCase) Then
                            ' 13 is the length of "eventcontrol.", so FieldName is the lower-cased
                            ' part after the prefix.
                            Dim FieldName As String = Token.ToLower(CultureInfo.InvariantCulture).Substring(13)

                            If Not m_EventControls.Length = 0 Then
                                If FieldName = "selecteditemid" Then
                                    ' The fourth argument of Replace is the start position, so
                                    ' every exact occurrence of the token in Res is replaced, here
                                    ' with the first event control's selected ID.
                                    Res = Replace(Res, "[{" & Token & "}]", CStr(m_EventControls(0).SelectedItemID), 1)
                                ElseIf FieldName = "selecteditemids" Then
                                    ' There is one entry per event control. A TreeGrid contributes
                                    ' all its selected IDs comma-joined, or "0" when none are
                                    ' selected; other controls contribute SelectedItemID. A grid
                                    ' selecting {4,9} followed by a control with ID 3 gives "4,9,
                                    ' 3".
                                    Dim SelectedItemIDs(m_EventControls.GetUpperBound(0)) As String

                                    For I As Integer = 0 To m_EventControls.GetUpperBound(0)
                                        If TypeOf m_EventControls(I) Is TreeGrid Then
                                            Dim IDs() As Int64 = CType(m_EventControls(I), TreeGrid).GetSelectedIDs()

                                            If IDs.Length = 0 Then
                                                SelectedItemIDs(I) = "0"
                                            Else
                                                SelectedItemIDs(I) = TextConverter.Join(IDs, ",")
                                            End If
                                        Else
                                            SelectedItemIDs(I) = CStr(m_EventControls(I).SelectedItemID)
                                        End If
                                    Next

                                    Res = Replace(Res, "[{" & Token & "}]", Join(SelectedItemIDs, ", "), 1)
                                End If
                            Else
                                Console.WriteLine("No Event Control!!!")
                                ' Without event controls, any eventcontrol token, whatever its
                                ' field name, becomes "0" so the statement still has a value
                                ' there.
                                Res = Replace(Res, "[{" & Token & "}]", "0", 1)
                            End If
                        End If
                    End If
                End If
            End While
        Catch
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Builds a SQL Server CONVERT expression from the date formatted with a four-digit year and a
    ''' 24-hour clock.
    ''' </summary>
    Private Function GetDateTimeConversion(d As Date) As String
        Dim s As String = Format(d, "yyyy-MM-dd HH:mm:ss")

        Return "CONVERT(DATETIME, '" & s & "', 102)"
    End Function

    ''' <summary>
    ''' Measures cell text with the formatting that would draw it. With no row it uses the column's
    ''' "col" format. A row inside the table with matching rules uses formats built from those
    ''' rules. Otherwise it uses only the link format. Errors are traced and leave the result at 0.
    ''' </summary>
    Private Function GetTextWidth(VisibleColumn As TGHeaders.TGHeader,
                                  VisibleRow As TGHeaders.TGHeader,
                                  Text As String) As Integer
        If Text = "" Then Return 0

        Dim res As Integer = 0
        Dim g As Graphics = Container.CreateGraphics()
        ' A row header whose DataLink lies outside the table gets no rules and falls to the
        ' link-format branch.
        Dim hasRow As Boolean = (Not VisibleRow Is Nothing AndAlso
                                 VisibleRow.m_Node.DataLink >= 0 AndAlso
                                 VisibleRow.m_Node.DataLink < m_Table.RowCount)
        Dim AdditionalRules As New ArrayList

        If hasRow Then
            AdditionalRules = GetMatchingRules(VisibleRow.m_Node, "")
        End If

        Try
            If VisibleRow Is Nothing Then
                res = CInt(m_Formatting.GetWidth(g, Text, "col", VisibleColumn.m_Node, Nothing))
            ElseIf AdditionalRules.Count > 0 AndAlso hasRow Then
                Try
                    Dim AdditionalFormats() As DataRowFormat = GetAdditionalFormats(VisibleRow.m_Node,
                        VisibleColumn,
                        AdditionalRules)

                    res = CInt(m_Formatting.GetWidth(g, Text, AdditionalFormats, VisibleColumn.m_Node, VisibleRow.m_Node))
                Catch ex As Exception
                    TraceError(ex)
                Finally
                    ' The rules from GetMatchingRules are temporary and are disposed here once the
                    ' formats built from them have been used.
                    DisposeTemporaryRules(AdditionalRules)
                End Try
            Else
                res = CInt(m_Formatting.GetWidth(g, Text, New DataRowFormat() {m_FormatLink}, VisibleColumn.m_Node, VisibleRow.m_Node))
            End If
        Catch ex As Exception
            TraceError(ex)
        Finally
            If Not g Is Nothing Then
                g.Dispose()
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns the plain MeasureString width rounded by CInt. It returns 0 for empty text, when no
    ''' Graphics is available, or on any error.
    ''' </summary>
    Private Function GetTextWidth(Font As Font, Text As String) As Integer
        If Text = "" Then Return 0

        Dim res As Integer = 0
        Dim g As Graphics = Container.CreateGraphics()

        If g Is Nothing Then Return 0

        Try
            res = CInt(g.MeasureString(Text, Font).Width)
        Catch ex As Exception
            res = 0
        Finally
            g.Dispose()
            g = Nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Same as the width overload but for height, and here errors are traced before returning 0.
    ''' </summary>
    Private Function GetTextHeight(Font As Font,
                                   Text As String) As Integer
        If Text = "" Then Return 0

        Dim res As Integer = 0
        Dim g As Graphics = Container.CreateGraphics()

        Try
            res = CInt(g.MeasureString(Text, Font).Height)
        Catch ex As Exception
            TraceError(ex)
            res = 0
        Finally
            g.Dispose()
            g = Nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Middle is always set, Begin is added for the first visible column, and End is added for the
    ''' last one. With three columns, index 2 gives Middle Or End, and a single column gets all
    ''' three flags.
    ''' </summary>
    Private Function GetHorizontalPosition(ColumnIndex As Integer) As BorderFormat.BorderDrawPos
        Dim Pos As BorderFormat.BorderDrawPos = BorderFormat.BorderDrawPos.Middle

        If ColumnIndex = 0 Then Pos = Pos Or BorderFormat.BorderDrawPos.Begin
        If ColumnIndex = m_VisibleColumnsHeaders.Count - 1 Then Pos = Pos Or BorderFormat.BorderDrawPos.End

        Return Pos
    End Function

    ''' <summary>
    ''' Appends the link format first when the column is a link. It then appends each rule's style,
    ''' in rule order, when the rule has no target column, when no column is given, or when the rule
    ''' targets exactly this header object. SetRuleBorderSize is applied to a rule before its style
    ''' is added.
    ''' </summary>
    Private Sub AddAdditionalFormats(AdditionalFormats As ArrayList,
                                    ColumnHeader As TGHeaders.TGHeader,
                                    Rules As ArrayList)
        If Not ColumnHeader Is Nothing AndAlso ColumnHeader.m_Link Then
            AdditionalFormats.Add(m_FormatLink)
        End If

        If Not Rules Is Nothing AndAlso
            Rules.Count > 0 Then
            For I As Integer = 0 To Rules.Count - 1
                Dim Rule As TGRules.TGRule = CType(Rules(I), TGRules.TGRule)

                If Rule.ApplyColumn Is Nothing Then
                    Rule = SetRuleBorderSize(Rule)
                    AdditionalFormats.Add(Rule.m_Style)
                ElseIf ColumnHeader Is Nothing Then
                    Rule = SetRuleBorderSize(Rule)
                    AdditionalFormats.Add(Rule.m_Style)
                ElseIf ColumnHeader Is Rule.ApplyColumn Then
                    Rule = SetRuleBorderSize(Rule)
                    AdditionalFormats.Add(Rule.m_Style)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty array when nothing applies. The base column's link
    ''' format goes after the rule styles, so the link format can appear twice when both headers are
    ''' links.
    ''' </summary>
    Private Function GetAdditionalFormats(RowNode As TGNodes.Node,
                                          ColumnHeader As TGHeaders.TGHeader,
                                          Rules As ArrayList,
                                          Optional BaseColumnHeader As TGHeaders.TGHeader = Nothing) As DataRowFormat()
        Dim AdditionalFormats As New ArrayList
        Dim AdditionalFormat() As DataRowFormat = Nothing

        AddAdditionalFormats(AdditionalFormats, ColumnHeader, Rules)

        If Not BaseColumnHeader Is Nothing AndAlso BaseColumnHeader.m_Link Then
            AdditionalFormats.Add(m_FormatLink)
        End If

        If AdditionalFormats.Count > 0 Then
            ' ReDim Preserve on a Nothing array simply allocates it with the needed length.
            ReDim Preserve AdditionalFormat(AdditionalFormats.Count - 1)

            For i As Integer = 0 To AdditionalFormats.Count - 1
                AdditionalFormat(i) = CType(AdditionalFormats(i), DataRowFormat)
            Next
        Else
            AdditionalFormat = Nothing
        End If

        Return AdditionalFormat
    End Function

    ''' <summary>
    ''' Rebuilds the style set: it clears m_Formatting and recreates the link and measure-header
    ''' formats with Color.Empty colours. The link format also sets underline and marks it as
    ''' defined. m_FormatLink is disposed without a check, so it must already exist when this runs.
    ''' </summary>
    Private Sub SetDrawingStyle()
        m_Formatting.Clear()
        m_FormatLink.Dispose()
        m_FormatLink = New DataRowFormat(Me, "links")

        m_FormatLink.Cell.BackgroundFill.Color1 = Color.Empty
        m_FormatLink.Cell.Border.Fill.Color1 = Color.Empty
        m_FormatLink.Cell.Font.Fill.Color1 = Color.Empty
        m_FormatLink.Cell.Font.Underline = True
        m_FormatLink.Cell.Font.IsUnderlineDefined = True
        m_FormatLink.Header.BackgroundFill.Color1 = Color.Empty
        m_FormatLink.Header.Border.Fill.Color1 = Color.Empty
        m_FormatLink.Header.Font.Fill.Color1 = Color.Empty

        If Not m_FormatMeasureHeader Is Nothing Then m_FormatMeasureHeader.Dispose()
        m_FormatMeasureHeader = New DataRowFormat(Me, "measureheader")
        m_FormatMeasureHeader.Cell.BackgroundFill.Color1 = Color.Empty
        m_FormatMeasureHeader.Cell.Border.Fill.Color1 = Color.Empty
        m_FormatMeasureHeader.Cell.Font.Fill.Color1 = Color.Empty
        m_FormatMeasureHeader.Header.BackgroundFill.Color1 = Color.Empty
        m_FormatMeasureHeader.Header.Border.Fill.Color1 = Color.Empty
        m_FormatMeasureHeader.Header.Font.Fill.Color1 = Color.Empty

        Select Case m_Style
            Case StyleTypes.OLAP
                ' gc formats
                Dim GCMeasure As New DataRowFormat(Me, "GCMeasure")

                ' The cast requires m_BackBrush to be a SolidBrush in OLAP style; any other brush
                ' type throws here.
                GCMeasure.Header.BackgroundFill.Color1 = CType(m_BackBrush, SolidBrush).Color
                GCMeasure.Header.Border.Draw3D = False

                m_Formatting.Add(GCMeasure)

            Case Else
        End Select

        SetDimensions()
    End Sub

    ''' <summary>
    ''' Returns 0 for levels outside m_RowIndentions. In OutlookAndHierarchy each level takes the
    ''' previous level's indentation and level 0 gets 0. With {0,16,32}, level 2 gives 32 normally
    ''' and 16 in OutlookAndHierarchy.
    ''' </summary>
    Friend Function GetRowIndention(Level As Integer) As Integer
        If Level < 0 OrElse
            Level > m_RowIndentions.GetUpperBound(0) Then Return 0

        Dim R As Integer = m_RowIndentions(Level)

        If m_DrawingStyle = DrawingStyleTypes.OutlookAndHierarchy Then
            If Level - 1 >= 0 Then
                R = m_RowIndentions(Level - 1)
            Else
                R = 0
            End If
        End If

        Return R
    End Function

    ''' <summary>
    ''' True for the Outlook and OutlookAndHierarchy drawing styles, false for every other style.
    ''' </summary>
    Private Function IsOutlookStyle() As Boolean
        Select Case m_DrawingStyle
            Case DrawingStyleTypes.Outlook,
                    DrawingStyleTypes.OutlookAndHierarchy,
                    DrawingStyleTypes.OutlookAndHierarchy
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' An empty statement is false. Otherwise the trimmed SQL must start with "[{cube." in any
    ''' letter case.
    ''' </summary>
    Friend Function IsCubeStatement() As Boolean
        If m_SQL = "" OrElse
            Not m_SQL.Trim().StartsWith("[{cube.", StringComparison.InvariantCultureIgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Excludes the strips covered by visible scroll bars along the bottom and right edges. With a
    ''' bottom of 300 and a scroll bar 17 high, y values from 283 upward are rejected.
    ''' </summary>
    Private Function IsWithinDataRectangle(x As Integer, y As Integer) As Boolean
        Dim Res As Boolean = m_DataRect.Contains(x, y)

        If m_ScrollH.Visible Then
            If y >= m_DataRect.Bottom - m_ScrollH.Size.Height Then Res = False
        End If

        If m_ScrollV.Visible Then
            If x >= m_DataRect.Right - m_ScrollV.Size.Width Then Res = False
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match. The search runs through pool, column, column-GC, row-GC,
    ''' measures and then hidden headers, whatever the style.
    ''' </summary>
    Private Function FindHeader(Fieldname As String) As TGHeader
        For I As Integer = 0 To m_PoolHeaders.Count - 1
            If m_PoolHeaders(I).FieldName = Fieldname Then Return m_PoolHeaders(I)
        Next

        For I As Integer = 0 To m_ColumnHeaders.Count - 1
            If m_ColumnHeaders(I).FieldName = Fieldname Then Return m_ColumnHeaders(I)
        Next

        For I As Integer = 0 To m_ColGCHeaders.Count - 1
            If m_ColGCHeaders(I).FieldName = Fieldname Then Return m_ColGCHeaders(I)
        Next

        For I As Integer = 0 To m_RowGCHeaders.Count - 1
            If m_RowGCHeaders(I).FieldName = Fieldname Then Return m_RowGCHeaders(I)
        Next

        For I As Integer = 0 To m_MeasuresHeaders.Count - 1
            If m_MeasuresHeaders(I).FieldName = Fieldname Then Return m_MeasuresHeaders(I)
        Next

        For I As Integer = 0 To m_HiddenHeaders.Count - 1
            If m_HiddenHeaders(I).FieldName = Fieldname Then Return m_HiddenHeaders(I)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Regions are tested in priority order. A hit inside the pool or row-GC area returns that
    ''' source even when no header lies under the point, leaving Header as Nothing. While moving in
    ''' OLAP style over the data area, the last measures header is the target, or Nothing when there
    ''' are none. Points outside every region give none.
    ''' </summary>
    Private Function GetHeaderStructAtCoord(x As Integer, y As Integer) As MoveHeaderStruct
        Dim H As TGHeader = Nothing

        If m_ShowPool AndAlso
                m_PoolRect.Contains(x, y) Then
            H = GetHeaderAtCoord(m_PoolHeaders, x, y)

            Return New MoveHeaderStruct(HeaderSources.Pool, H)
        ElseIf m_ShowRowGC OrElse
                m_Style = StyleTypes.OLAP Then
            If m_RowGCRect.Contains(x, y) Then
                H = GetHeaderAtCoord(m_RowGCHeaders, x, y)

                Return New MoveHeaderStruct(HeaderSources.RowGC, H)
            End If
        End If

        If m_Style = StyleTypes.OLAP AndAlso
                m_ColGCRect.Contains(x, y) Then
            H = GetHeaderAtCoord(m_ColGCHeaders, x, y)

            Return New MoveHeaderStruct(HeaderSources.ColGC, H)
        ElseIf m_Style = StyleTypes.OLAP AndAlso
                m_MeasuresGCRect.Contains(x, y) Then
            H = GetHeaderAtCoord(m_MeasuresHeaders, x, y)

            Return New MoveHeaderStruct(HeaderSources.Measures, H)
        ElseIf m_ShowHeaders AndAlso
                m_HeadersRect.Contains(x, y) Then
            H = GetHeaderAtCoord(m_VisibleColumnsHeaders, x, y)

            Return New MoveHeaderStruct(HeaderSources.Columns, H)
        ElseIf m_Style = StyleTypes.OLAP AndAlso
                m_TreeColRect.Contains(x, y) Then
            H = GetHeaderAtCoord(m_VisibleRowsHeaders, x, y)

            Return New MoveHeaderStruct(HeaderSources.Rows, H)
        ElseIf m_Style = StyleTypes.OLAP AndAlso
                m_Moving AndAlso
                m_DataRect.Contains(x, y) Then
            If m_MeasuresHeaders Is Nothing OrElse
                    m_MeasuresHeaders.Count <= 0 Then
                Return New MoveHeaderStruct(HeaderSources.Measures, Nothing)
            Else
                Return New MoveHeaderStruct(HeaderSources.Measures, m_MeasuresHeaders(m_MeasuresHeaders.Count - 1))
            End If
        Else
            Return New MoveHeaderStruct(HeaderSources.none, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Returns the first header whose rectangle contains the point, or Nothing when none does.
    ''' </summary>
    Private Function GetHeaderAtCoord(Headers As TGHeaders, x As Integer, y As Integer) As TGHeaders.TGHeader
        For I As Integer = 0 To Headers.Count - 1
            If Headers(I).m_Rect.Contains(x, y) Then
                Return Headers(I)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Classifies a header by which collection object owns it. In OLAP, columns come from
    ''' m_VisibleColumnsHeaders; otherwise they come from m_ColumnHeaders. A header found only among
    ''' the hidden headers matches no branch and returns none with Header Nothing.
    ''' </summary>
    Private Function GetHeaderStructByGUID(GUID As String) As MoveHeaderStruct
        Dim AHeader As TGHeader = GetHeaderByGUID(GUID)
        Dim MHS As MoveHeaderStruct

        MHS.Source = HeaderSources.none
        MHS.Header = Nothing

        If AHeader Is Nothing Then Return MHS

        If AHeader.m_Headers Is m_PoolHeaders Then
            MHS.Source = HeaderSources.Pool
            MHS.Header = AHeader
        ElseIf AHeader.m_Headers Is m_RowGCHeaders Then
            MHS.Source = HeaderSources.RowGC
            MHS.Header = AHeader
        ElseIf m_Style = StyleTypes.OLAP AndAlso
            AHeader.m_Headers Is m_ColGCHeaders Then
            MHS.Source = HeaderSources.ColGC
            MHS.Header = AHeader
        ElseIf m_Style = StyleTypes.OLAP AndAlso
                AHeader.m_Headers Is m_MeasuresHeaders Then
            MHS.Source = HeaderSources.Measures
            MHS.Header = AHeader
        ElseIf m_Style <> StyleTypes.OLAP AndAlso
                AHeader.m_Headers Is m_ColumnHeaders Then
            MHS.Source = HeaderSources.Columns
            MHS.Header = AHeader
        ElseIf m_Style = StyleTypes.OLAP AndAlso
                AHeader.m_Headers Is m_VisibleColumnsHeaders Then
            MHS.Source = HeaderSources.Columns
            MHS.Header = AHeader
        ElseIf m_Style = StyleTypes.OLAP AndAlso
                AHeader.m_Headers Is m_VisibleRowsHeaders Then
            MHS.Source = HeaderSources.Rows
            MHS.Header = AHeader
        End If

        Return MHS
    End Function

    ''' <summary>
    ''' Searches pool, row-GC and hidden headers first. In OLAP it then searches column-GC,
    ''' measures, visible column and visible row headers; in other styles only the column headers.
    ''' </summary>
    Friend Function GetHeaderByGUID(GUID As String) As TGHeader
        Dim FoundHeader As TGHeaders.TGHeader = GetHeaderByGUID(m_PoolHeaders, GUID)

        If FoundHeader Is Nothing Then
            FoundHeader = GetHeaderByGUID(m_RowGCHeaders, GUID)

            If FoundHeader Is Nothing Then
                FoundHeader = GetHeaderByGUID(m_HiddenHeaders, GUID)

                If FoundHeader Is Nothing Then
                    If m_Style = StyleTypes.OLAP Then
                        FoundHeader = GetHeaderByGUID(m_ColGCHeaders, GUID)

                        If FoundHeader Is Nothing Then
                            FoundHeader = GetHeaderByGUID(m_MeasuresHeaders, GUID)

                            If FoundHeader Is Nothing Then
                                FoundHeader = GetHeaderByGUID(m_VisibleColumnsHeaders, GUID)

                                If FoundHeader Is Nothing Then
                                    FoundHeader = GetHeaderByGUID(m_VisibleRowsHeaders, GUID)
                                End If
                            End If
                        End If
                    Else
                        FoundHeader = GetHeaderByGUID(m_ColumnHeaders, GUID)
                    End If
                End If
            End If
        End If

        Return FoundHeader
    End Function

    ''' <summary>
    ''' Case-insensitive using invariant lower-casing. A Nothing name is treated as "", so it can
    ''' match a header whose FieldName is Nothing or empty. In OLAP, unlike the GUID lookup, the
    ''' visible column and row collections aren't searched.
    ''' </summary>
    Private Function GetHeaderByName(ColumnName As String) As TGHeader
        ColumnName = If(ColumnName, "")
        ColumnName = ColumnName.ToLower(CultureInfo.InvariantCulture)

        For I As Integer = 0 To m_PoolHeaders.Count - 1
            If ((If(m_PoolHeaders(I).FieldName, "")).ToLower(CultureInfo.InvariantCulture) = ColumnName) Then Return m_PoolHeaders(I)
        Next

        For I As Integer = 0 To m_RowGCHeaders.Count - 1
            If ((If(m_RowGCHeaders(I).FieldName, "")).ToLower(CultureInfo.InvariantCulture) = ColumnName) Then Return m_RowGCHeaders(I)
        Next

        For I As Integer = 0 To m_HiddenHeaders.Count - 1
            If ((If(m_HiddenHeaders(I).FieldName, "")).ToLower(CultureInfo.InvariantCulture) = ColumnName) Then Return m_HiddenHeaders(I)
        Next

        If m_Style = StyleTypes.OLAP Then
            For I As Integer = 0 To m_ColGCHeaders.Count - 1
                If ((If(m_ColGCHeaders(I).FieldName, "")).ToLower(CultureInfo.InvariantCulture) = ColumnName) Then Return m_ColGCHeaders(I)
            Next

            For I As Integer = 0 To m_MeasuresHeaders.Count - 1
                If ((If(m_MeasuresHeaders(I).FieldName, "")).ToLower(CultureInfo.InvariantCulture) = ColumnName) Then Return m_MeasuresHeaders(I)
            Next
        Else
            For I As Integer = 0 To m_ColumnHeaders.Count - 1
                If ((If(m_ColumnHeaders(I).FieldName, "")).ToLower(CultureInfo.InvariantCulture) = ColumnName) Then Return m_ColumnHeaders(I)
            Next
        End If

        Return Nothing
    End Function

End Class
End Namespace
