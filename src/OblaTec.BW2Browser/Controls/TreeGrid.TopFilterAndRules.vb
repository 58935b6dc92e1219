' Keeps the TreeGrid's filter and rule settings in step with the format editor and works out which
' formatting rules apply to a row. The top-N list is built from a comma-separated string, with a
' registry entry and then a fixed list as fallbacks, and a default entry is selected in it; a
' change of its selection can clear the local search text and always invalidates the data. Global
' rules come from the portal's GridItemRules cache. ConvertToGridRule and
' ParseGlobalRuleExpression turn them into TGRule objects, which are tested against a table row
' and merged with the grid's own m_Rules into one sorted ArrayList by GetMatchingRules. The rules
' list box keeps m_Rules in step with its items when items are added or removed.
' SetFormatFilterControl raises m_FillFormatFilter while it writes to the edit item, and
' AfterRemoveItem does nothing while m_FillFormatRule is set.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid.TGRules
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid.TGRows
Imports OblaTec.BW2Browser.Controls.Grid.TGNodes
Imports OblaTec.BW2Browser.BusinessRules
Imports OblaTec.BW2Browser.General
Imports OblaTec.BW2Browser.Portal.Configuration
Imports OblaTec.BW2Browser.Data
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.BusinessRules.Variables
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.Portal.Statistics
Imports OblaTec.BW2Browser.Util
Imports OblaTec.BW2Global

Namespace Controls


Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements Forms.IScrollable, OblaTec.BW2Browser.Infos.IUpdatableGridInfo, IFilterable


#Region "Grid Format"

#Region "Filters"

    ''' <summary>
    ''' Loads FilterControl's settings into the editor's EditItem and enables the matching inputs,
    ''' or blanks every filter property and disables the inputs when FilterControl is Nothing.
    ''' m_FormatFilter remembers the control being edited. m_FillFormatFilter is True only while the
    ''' values are being written. Passing FillColumnListItems False keeps the FilterType choices
    ''' that are already on the property.
    ''' </summary>
    Private Sub SetFormatFilterControl(ByVal FilterControl As FilterControl, ByVal EditItem As BusinessItem, Optional ByVal FillColumnListItems As Boolean = True)
        m_FormatFilter = FilterControl
        m_FillFormatFilter = True
        With EditItem.Properties
            If FilterControl Is Nothing Then

                ' Only the FilterType and FilterDatatype inputs, and the FilterDatatype property,
                ' are checked with ContainsKey or Exists before use. Every other key is read
                ' straight away, so the host and the item must provide them.
                .Item("FilterPosition.X").Value = Nothing
                EditItem.Host("InputFilterPositionX").Enabled = False
                .Item("FilterPosition.Y").Value = Nothing
                EditItem.Host("InputFilterPositionY").Enabled = False
                .Item("FilterWidth").Value = Nothing
                EditItem.Host("InputFilterWidth").Enabled = False
                .Item("FilterCaptionWidth").Value = Nothing
                EditItem.Host("InputFilterCaptionWidth").Enabled = False
                .Item("FilterBrowseID").Value = Nothing

                .Item("FilterType").Value = Nothing
                If EditItem.Host.ControlNames.ContainsKey("InputFilterType") Then EditItem.Host("InputFilterType").Enabled = False

                If .Exists("FilterDatatype") Then .Item("FilterDatatype").Value = Nothing
                If EditItem.Host.ControlNames.ContainsKey("InputFilterDatatype") Then EditItem.Host("InputFilterDatatype").Enabled = False

                .Item("FilterStatement").Value = Nothing
                EditItem.Host("InputFilterStatement").Enabled = False

                .Item("FilterCaptionKey").Value = Nothing
                EditItem.Host("CaptionControlFilter").Enabled = False
            Else
                ' Left and Width are worked out by the filter control from the grid's current
                ' Size.Width, so the values shown depend on the grid's width at the time of the
                ' call, while the top is read directly from m_Top.
                .Item("FilterPosition.X").Value = FilterControl.Left(Size.Width)
                EditItem.Host("InputFilterPositionX").Enabled = True
                .Item("FilterPosition.Y").Value = FilterControl.m_Top
                EditItem.Host("InputFilterPositionY").Enabled = True
                .Item("FilterWidth").Value = FilterControl.Width(Size.Width)
                EditItem.Host("InputFilterWidth").Enabled = True
                .Item("FilterCaptionWidth").Value = FilterControl.Control.CaptionWidth
                EditItem.Host("InputFilterCaptionWidth").Enabled = True

                If FillColumnListItems = True Then
                    ' These keys are the same strings the Select Case below writes into
                    ' FilterType, so the two places must change together.
                    Dim lngItems As New ListItems(False)
                    lngItems.Add("sqlstatement", "SQLStatement")
                    lngItems.Add("switch true", "Switch True")
                    lngItems.Add("switch false", "Switch False")
                    .Item("FilterType").ListItems = lngItems
                End If

                ' Each filter type is mapped to its list key; a type with no matching key leaves
                ' FilterType empty.
                Select Case FilterControl.Type
                    Case FilterControl.FilterType.SQLStatement
                        .Item("FilterType").Value = "sqlstatement"
                    Case FilterControl.FilterType.SwitchTrue
                        .Item("FilterType").Value = "switch true"
                    Case FilterControl.FilterType.SwitchFalse
                        .Item("FilterType").Value = "switch false"
                    Case Else
                        .Item("FilterType").Value = Nothing
                End Select
                If EditItem.Host.ControlNames.ContainsKey("InputFilterType") Then EditItem.Host("InputFilterType").Enabled = True

                If .Exists("FilterDatatype") Then
                    ' Switch filters carry no datatype, so the property is set to Empty and its
                    ' input is disabled; every other filter type shows and allows editing of its
                    ' own Datatype.
                    If FilterControl.Type = FilterControl.FilterType.SwitchFalse OrElse
                        FilterControl.Type = FilterControl.FilterType.SwitchTrue Then

                        .Item("FilterDatatype").Value = FilterControl.FilterDatatypes.Empty
                    Else
                        .Item("FilterDatatype").Value = FilterControl.Datatype
                    End If
                End If
                If EditItem.Host.ControlNames.ContainsKey("InputFilterDatatype") Then
                    If FilterControl.Type = FilterControl.FilterType.SwitchFalse OrElse
                        FilterControl.Type = FilterControl.FilterType.SwitchTrue Then

                        EditItem.Host("InputFilterDatatype").Enabled = False
                    Else
                        EditItem.Host("InputFilterDatatype").Enabled = True
                    End If
                End If

                .Item("FilterStatement").Value = FilterControl.Statement
                EditItem.Host("InputFilterStatement").Enabled = True

                ' A blank or whitespace caption key is first regenerated by SetCaption, so the
                ' editor shows the generated key rather than an empty one.
                If FilterControl.CaptionKey.Trim = "" Then FilterControl.SetCaption()
                .Item("FilterCaptionKey").Value = FilterControl.CaptionKey
                EditItem.Host("CaptionControlFilter").Enabled = True
            End If
        End With
        ' The flag is cleared only on normal completion; an exception thrown above would leave it
        ' set.
        m_FillFormatFilter = False
    End Sub

#End Region

#Region "Control Top List filtering"

    ''' <summary>
    ''' True only when the top bar is enabled, the list exists, an item is selected and that item's
    ''' key is numeric. In every other case execution falls through, and the function returns its
    ''' default value of False.
    ''' </summary>
    Private Function HasTopFiltered() As Boolean
        If ShowTBTopEnabled AndAlso
            m_FilterTop_List IsNot Nothing AndAlso
            m_FilterTop_List.SelectedItem IsNot Nothing AndAlso
            IsNumeric(m_FilterTop_List.SelectedItem.Key) Then

            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the top-N choices from comma-separated text. For example, "50, x, 100" gives items
    ''' keyed 50 and 100, and the non-numeric "x" is dropped. Empty text falls back to a registry
    ''' entry and then to the fixed list. Because the new list is assigned to the field that the
    ''' SelectionChange handler is bound to, the handler follows the new list.
    ''' </summary>
    Friend Sub SetFilterTopListItems(ByVal List As String)

        ' value should be : 25, 50, 75, 100 ...
        List = TrimString(List)
        If List = "" Then
            List = m_Portal.RegistryEntry("3fb5bf75-e1d0-4d42-a8b7-65df797a1445")
            ' Default of Filter Top values if no value was found in the Registry
            If List = "" Then List = "20, 50, 100, 500, 1000, 5000, 10000, 20000, 50000, 100000"
        End If

        ' The null-conditional call makes the first call, when there is no list yet, a no-op.
        m_FilterTop_List?.Clear()

        Dim lngItems() As String = Split(List, ",")
        Dim lngListItems As New ListItems(False)
        Dim i As Integer
        For i = 0 To lngItems.GetUpperBound(0)
            Dim lngItem As String = TrimString(lngItems(i))
            ' The key is the CInt of the text and the caption is the trimmed text itself. "12.5"
            ' is numeric, so its key rounds to 12 while its caption stays "12.5". Numeric text
            ' outside the Integer range makes CInt throw out of this method.
            If IsNumeric(lngItem) Then lngListItems.Add(CInt(lngItem), lngItem)
        Next
        m_FilterTop_List = lngListItems

        SelectDefaultTopFilter()

    End Sub

    ''' <summary>
    ''' When a numeric top is selected and local filtering is on, the local filter text and the
    ''' SearchText menu input are cleared, so the reload runs without a local text filter. The data
    ''' is invalidated whether or not that happens.
    ''' </summary>
    Private Sub FilterTopList_SelectionChanged() Handles m_FilterTop_List.SelectionChange

        If HasTopFiltered() AndAlso UseLocalFilter() Then
            m_FilterLocal = ""
            If MenuItem.KeyExists("SearchText") Then DirectCast(MenuItem("SearchText"), InputMenuItem).Text = ""
        End If
        InvalidateData()

    End Sub

#End Region

#Region "Fill objects"

    ''' <summary>
    ''' Selects the entry keyed by Top. A missing key, or any exception such as a list that was
    ''' never built, falls back to the default selection, and the exception is logged first.
    ''' SelectDefaultTopFilter guards against a missing list itself.
    ''' </summary>
    Private Sub SelectTopFilter(ByVal Top As Integer)
        Try
            If m_FilterTop_List.KeyExists(Top) Then
                m_FilterTop_List.GetItem(Top).Selected = True
            Else
                SelectDefaultTopFilter()
            End If
        Catch ex As Exception
            m_Portal.Trace.Log(ex, Me)
            SelectDefaultTopFilter()
        End Try
    End Sub

    ''' <summary>
    ''' The default is the registry decimal converted with CInt. If no item has that key, the last
    ''' item is selected, which in the fixed fallback list is 100000. An empty or missing list
    ''' leaves nothing selected.
    ''' </summary>
    Private Sub SelectDefaultTopFilter()
        ' SELECT DEFAULT FILTERTOP
        If m_FilterTop_List IsNot Nothing AndAlso
            m_FilterTop_List.Count > 0 Then
            Dim lngFilterTopDefault As Integer = CInt(m_Portal.RegistryEntryDecimal("1fe1d162-d795-44a7-86dc-9df61e023ea5"))
            If m_FilterTop_List.KeyExists(lngFilterTopDefault) Then
                m_FilterTop_List.GetItem(lngFilterTopDefault).Selected = True
            Else
                m_FilterTop_List(m_FilterTop_List.Count - 1).Selected = True
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Other functions"

    ''' <summary>
    ''' Passes through the SQL of the filters currently selected in the filter bar.
    ''' </summary>
    Public ReadOnly Property GetSelectedFilterSQL() As String
        Get
            Return m_TB_FilterBar.SelectedFiltersSQL
        End Get
    End Property

    ''' <summary>
    ''' Maps the IFilterable.IDColumn contract onto the grid's own IDColumn member.
    ''' </summary>
    Private Function IDColumn1() As String Implements IFilterable.IDColumn
        Return IDColumn
    End Function


    ''' <summary>
    ''' Returns FilterKey lowercased with the invariant culture, or the grid's IDColumn unchanged
    ''' when FilterKey is empty. For example, FilterKey "Cust_ID" gives "cust_id".
    ''' </summary>
    Public Function FilterKeys() As String Implements IFilterable.FilterKeys
        ' THIS FUNCTION IS KEPT FOR AUTOMATIC FILTER VALUE DEFINTION
        ' SO RETURN EMPTY STRINGS !
        Dim lngDefaultFilterKey As String

        Dim lngIDColumn As String = ""
        ' MYGRID_ID
        lngIDColumn = Me.IDColumn()

        If FilterKey <> "" Then
            lngDefaultFilterKey = FilterKey.ToLower(Globalization.CultureInfo.InvariantCulture)
        Else
            lngDefaultFilterKey = lngIDColumn
        End If

        Return lngDefaultFilterKey
    End Function
    Public Function FilterWizardConfigurationKey() As String Implements IFilterable.FilterWizardConfigurationKey
        Return AdvancedFilterKey
    End Function
    ''' <summary>
    ''' Decides whether a filter key applies to this grid, and returns the default False when no
    ''' branch sets a result.
    ''' </summary>
    Public Function IsMatching(ByVal Key As String) As Boolean Implements IFilterable.IsMatching

        Dim lngOnFilterMatching As New OnFilterMatching
        lngOnFilterMatching.Key = Key
        ' The container is asked first, so a handler that sets Handled overrides every local rule,
        ' including the one for an empty key.
        Me.Container.RaiseControlEvent(Me, lngOnFilterMatching)
        ' Without a handler, an empty key matches. Otherwise the key must exist in one of six
        ' header collections, checked in a fixed order, and the first collection holding it
        ' decides. There the key matches if it does not contain "_ID" (ignoring case), or if it
        ' splits into more than two parts on "_". For example, "NAME" matches, "CUST_ID" (two
        ' parts) does not, and "REGION_CUST_ID" (three parts) does.
        If lngOnFilterMatching.Handled Then
            IsMatching = lngOnFilterMatching.IsMatching
        ElseIf Key = "" Then
            ' EVERTYHING MATCHES IF NO FILTER KEY IS DEFINED !
            IsMatching = True
        ElseIf m_ColumnHeaders.Exists(Key) Then
            ' COLUMNHEADER EXISTS
            If Key.IndexOf("_ID", StringComparison.InvariantCultureIgnoreCase) < 0 OrElse
                Split(Key, "_").Length > 2 Then
                ' IF SIMPLE GRID OR NO "_ID" IS THE HEADER'S KEY
                IsMatching = True
            End If
        ElseIf m_RowGCHeaders.Exists(Key) Then
            ' COLUMNHEADER EXISTS
            If Key.IndexOf("_ID", StringComparison.InvariantCultureIgnoreCase) < 0 OrElse
                Split(Key, "_").Length > 2 Then
                ' IF SIMPLE GRID OR NO "_ID" IS THE HEADER'S KEY
                IsMatching = True
            End If
        ElseIf m_PoolHeaders.Exists(Key) Then
            ' COLUMNHEADER EXISTS
            If Key.IndexOf("_ID", StringComparison.InvariantCultureIgnoreCase) < 0 OrElse
                Split(Key, "_").Length > 2 Then
                ' IF SIMPLE GRID OR NO "_ID" IS THE HEADER'S KEY
                IsMatching = True
            End If
        ElseIf m_HiddenHeaders.Exists(Key) Then
            ' COLUMNHEADER EXISTS
            If Key.IndexOf("_ID", StringComparison.InvariantCultureIgnoreCase) < 0 OrElse
                Split(Key, "_").Length > 2 Then
                ' IF SIMPLE GRID OR NO "_ID" IS THE HEADER'S KEY
                IsMatching = True
            End If
        ElseIf m_ColGCHeaders.Exists(Key) Then
            ' COLUMNHEADER EXISTS
            If Key.IndexOf("_ID", StringComparison.InvariantCultureIgnoreCase) < 0 OrElse
                Split(Key, "_").Length > 2 Then
                ' IF SIMPLE GRID OR NO "_ID" IS THE HEADER'S KEY
                IsMatching = True
            End If
        ElseIf m_MeasuresHeaders.Exists(Key) Then
            ' COLUMNHEADER EXISTS
            If Key.IndexOf("_ID", StringComparison.InvariantCultureIgnoreCase) < 0 OrElse
                Split(Key, "_").Length > 2 Then
                ' IF SIMPLE GRID OR NO "_ID" IS THE HEADER'S KEY
                IsMatching = True
            End If
        End If

    End Function

#End Region

#Region "Global Rules"

    ''' <summary>
    ''' Applies m_RuleBorderSize to all four outer borders. The middle horizontal border is set only
    ''' for rules bound to a column and is zero for whole-row rules. The same instance is returned
    ''' so the call can be chained.
    ''' </summary>
    Private Function SetRuleBorderSize(ByVal Rule As TGRule) As TGRule
        Rule.m_Style.Cell.Border.LeftBorderSize = Me.m_RuleBorderSize
        Rule.m_Style.Cell.Border.RightBorderSize = Me.m_RuleBorderSize
        Rule.m_Style.Cell.Border.LowerBorderSize = Me.m_RuleBorderSize
        Rule.m_Style.Cell.Border.UpperBorderSize = Me.m_RuleBorderSize

        If Rule.ApplyColumn Is Nothing Then Rule.m_Style.Cell.Border.MiddleHorizontalBorderSize = 0 Else _
            Rule.m_Style.Cell.Border.MiddleHorizontalBorderSize = Me.m_RuleBorderSize

        Return Rule
    End Function

    ''' <summary>
    ''' Builds a new TGRule from a cached rule, with Index set to -1, and returns Nothing for
    ''' Nothing.
    ''' </summary>
    Private Function ConvertToGridRule(ByVal CacheRule As ItemRuleCache.Rule) As TGRule
        If CacheRule Is Nothing Then Return Nothing
        Dim lngColunRule As New TGRule(Me)
        With lngColunRule
            .Index = -1
            ' Each TriState font flag becomes a value plus a Defined flag. True and False set the
            ' value and mark it defined, while UseDefault stores False and leaves it undefined.
            Select Case CacheRule.Bold
                Case TriState.False
                    .FontBold = False
                    .IsBoldDefined = True
                Case TriState.True
                    .FontBold = True
                    .IsBoldDefined = True
                Case TriState.UseDefault
                    .FontBold = False
                    .IsBoldDefined = False
            End Select
            Select Case CacheRule.Italic
                Case TriState.False
                    .FontItalic = False
                    .IsItalicDefined = True
                Case TriState.True
                    .FontItalic = True
                    .IsItalicDefined = True
                Case TriState.UseDefault
                    .FontItalic = False
                    .IsItalicDefined = False
            End Select
            Select Case CacheRule.Strikethrough
                Case TriState.False
                    .FontStrikeOut = False
                    .IsStrikeOutDefined = True
                Case TriState.True
                    .FontStrikeOut = True
                    .IsStrikeOutDefined = True
                Case TriState.UseDefault
                    .FontStrikeOut = False
                    .IsStrikeOutDefined = False
            End Select
            Select Case CacheRule.Underline
                Case TriState.False
                    .FontUnderline = False
                    .IsUnderlineDefined = True
                Case TriState.True
                    .FontUnderline = True
                    .IsUnderlineDefined = True
                Case TriState.UseDefault
                    .FontUnderline = False
                    .IsUnderlineDefined = False
            End Select
            ' Colours are copied as they are, and PriorityNumber is copied after parsing, so the
            ' expression cannot overwrite it.
            .BackGroundColor = CacheRule.BackColor
            .FrameColor = CacheRule.BorderColor
            .TextColor = CacheRule.FontColor
            ' An empty expression leaves the operator, Value1 and ApplyColumn as the TGRule
            ' constructor set them.
            If CacheRule.Expression <> "" Then
                ParseGlobalRuleExpression(lngColunRule, CacheRule.Expression)
            End If
            .PriorityNumber = CacheRule.PriorityNumber
        End With
        Return lngColunRule
    End Function

    ''' <summary>
    ''' Splits an expression such as "Amount &gt;= 100" into column, operator and value. Operators
    ''' are tested for presence in a fixed order, with two-character forms ahead of "=", "&lt;" and
    ''' "&gt;", so "&gt;=" is not read as "&gt;" or "=". If no operator is present, the rule is left
    ''' as it was.
    ''' </summary>
    Private Sub ParseGlobalRuleExpression(ByVal Rule As TGRule, ByVal Expression As String)
        Expression = TrimString(Expression)
        ' All spaces are removed, so "Amount >= 100" becomes "Amount>=100". Appending "" turns a
        ' Nothing result from Replace into an empty string before the comparison below.
        Expression = Replace(Expression, " ", "") & ""
        If Expression <> "" Then
            Dim lngColumn As String
            Dim lngStartPos As Integer = 0
            Dim lngLength As Integer = 0

            Select Case True
                Case Expression.IndexOf("<>") <> -1
                    lngStartPos = Expression.IndexOf("<>")
                    lngLength = 2
                    Rule.Operator = RuleOperator.NotEqual
                Case Expression.IndexOf("<=") <> -1
                    lngStartPos = Expression.IndexOf("<=")
                    lngLength = 2
                    Rule.Operator = RuleOperator.SmallerEqual
                Case Expression.IndexOf(">=") <> -1
                    lngStartPos = Expression.IndexOf(">=")
                    lngLength = 2
                    Rule.Operator = RuleOperator.BiggerEqual
                Case Expression.IndexOf("=") <> -1
                    lngStartPos = Expression.IndexOf("=")
                    lngLength = 1
                    Rule.Operator = RuleOperator.Equal
                Case Expression.IndexOf("<") <> -1
                    lngStartPos = Expression.IndexOf("<")
                    lngLength = 1
                    Rule.Operator = RuleOperator.Smaller
                Case Expression.IndexOf(">") <> -1
                    lngStartPos = Expression.IndexOf(">")
                    lngLength = 1
                    Rule.Operator = RuleOperator.Bigger
                Case Else
                    Exit Sub
            End Select
            ' For "Amount>=100", ">=" is at position 6, so Value1 is "100" and the column text is
            ' "Amount", which is looked up with GetHeaderByName. An expression that starts with
            ' its operator yields an empty column name.
            Rule.Value1 = Expression.Substring(lngStartPos + lngLength)
            lngColumn = Expression.Substring(0, lngStartPos)
            Rule.ApplyColumn() = Me.GetHeaderByName(lngColumn)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the rule has a Header with a non-negative field index and its Compare
    ''' overload, chosen by the column's datatype, accepts the converted cell value. Datatypes not
    ''' listed return False. tDecimal is caught by the integer case, so 2.5 is compared as CLng 2. A
    ''' cell that cannot be converted, such as a DBNull passed to CBool, throws to the caller.
    ''' </summary>
    Private Function IsRuleMatching(ByVal RowIndex As Integer, ByVal Rule As TGRule) As Boolean
        With Rule
            If .Header Is Nothing Then Exit Function
            If .Header.m_FieldIndex < 0 Then Exit Function
            Select Case m_Table.Columns.Column(.Header.m_FieldIndex).DataType
                Case DataTypeEnum.tBoolean
                    If Rule.Compare(CBool(Me.m_Table.GetValue(RowIndex, .Header.m_FieldIndex))) Then Return True
                Case DataTypeEnum.tLong, DataTypeEnum.tInteger, DataTypeEnum.tShort, DataTypeEnum.tDecimal
                    If Rule.Compare(CLng(Me.m_Table.GetValue(RowIndex, .Header.m_FieldIndex))) Then Return True
                Case DataTypeEnum.tDecimal
                    If Rule.Compare(CDbl(Me.m_Table.GetValue(RowIndex, .Header.m_FieldIndex))) Then Return True
                Case DataTypeEnum.tDate
                    If Rule.Compare(CDate(Me.m_Table.GetValue(RowIndex, .Header.m_FieldIndex))) Then Return True
                Case DataTypeEnum.tString, DataTypeEnum.tString
                    If Rule.Compare(CStr(Me.m_Table.GetValue(RowIndex, .Header.m_FieldIndex))) Then Return True
            End Select
        End With
    End Function

    ''' <summary>
    ''' Returns the cached column rules for the trimmed column name that match the row, or Nothing
    ''' when the row is out of range, no rule matches, or an error occurs, which is traced.
    ''' </summary>
    Private Function GetMatchingGlobalColumnRules(ByVal CurrentRowIndex As Integer, ByVal Column As Tools.Column) As TGRule()
        Try
            If CurrentRowIndex < 0 OrElse CurrentRowIndex >= m_Table.RowCount Then Return Nothing
            Dim lngColunRules() As ItemRuleCache.Rule = Nothing

            lngColunRules = m_Portal.GridItemRules.GetColumnRules(Column.Name.Trim)

            If lngColunRules IsNot Nothing Then
                Dim lngRules As New List(Of TGRule)(lngColunRules.Length)
                For Each lngRule As ItemRuleCache.Rule In lngColunRules
                    Dim lngGridRule As TGRule = Me.ConvertToGridRule(lngRule)
                    If Me.IsRuleMatching(CurrentRowIndex, lngGridRule) Then
                        lngRules.Add(lngGridRule)
                    Else
                        ' Converted rules that do not match are disposed here, so only the
                        ' returned rules stay alive.
                        lngGridRule.Dispose()
                    End If
                Next
                If lngRules.Count > 0 Then
                    Return lngRules.ToArray()
                End If
            End If
        Catch ex As Exception
            TraceError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies only to ID columns of type Long, Integer or Short. The row's cell is read as an item
    ''' ID, and that item's cached rule is converted without testing it against the row. Nothing is
    ''' returned for other columns, an out-of-range row, a missing rule or an error, which is
    ''' traced.
    ''' </summary>
    Private Function GetMatchingGlobalItemRule(ByVal CurrentRowIndex As Integer, ByVal Column As Tools.Column) As TGRule
        Try
            If Column.IDColumn = False Then Return Nothing
            Select Case Column.DataType
                Case DataTypeEnum.tLong, DataTypeEnum.tInteger, DataTypeEnum.tShort
                Case Else : Return Nothing
            End Select

            If CurrentRowIndex < 0 OrElse CurrentRowIndex >= m_Table.RowCount Then Return Nothing

            Dim lngItemID As Long = CLng(m_Table.GetValue(CurrentRowIndex, Column.Index))

            Return ConvertToGridRule(m_Portal.GridItemRules.GetItemRule(lngItemID))
        Catch ex As Exception
            TraceError(ex)
        End Try
    End Function

    ''' <summary>
    ''' True when the cache holds a rule for the given column name.
    ''' </summary>
    Private Function HasGlobalRule(ByVal ColumnName As String) As Boolean
        Return m_Portal.GridItemRules.GetColumnRule(ColumnName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Collects the grid rules and global rules that apply to a row node, in one ArrayList that the
    ''' helpers extend and hand back.
    ''' </summary>
    Private Function GetMatchingRules(ByVal CurrentRowNode As TGNodes.Node, Optional ByVal GroupedRowText As String = "") As ArrayList
        Dim lngRules As New ArrayList()
        ' A DataLink of -1 marks a group row with no table row of its own. Its group header is
        ' taken by Level - 1, so Level 1 uses the first row header. Every table row whose group
        ' cell text equals GroupedRowText is scanned. Grid rules count only when bound to that
        ' group column, and global rules are looked up for that column alone. The list is extended
        ' once for each matching row.
        If CurrentRowNode.DataLink = -1 Then
            Dim lngRowGCHeader As TGHeader = Me.m_RowGCHeaders(CurrentRowNode.Level - 1)
            For lngRowIndex As Integer = 0 To m_Table.RowCount - 1
                Dim lngRowText As String = CStr(m_Table.GetValue(lngRowIndex, lngRowGCHeader.m_FieldIndex))
                For lngRuleIndex As Integer = 0 To Me.m_Rules.Count - 1
                    Dim lngRule As TGRule = m_Rules.Item(lngRuleIndex)
                    If lngRule.ApplyColumn IsNot Nothing AndAlso
                        lngRowGCHeader.m_FieldIndex = lngRule.ApplyColumn.m_FieldIndex AndAlso lngRowText = GroupedRowText Then

                        lngRules = Me.GetMatchingGridRule(lngRules, lngRowIndex, CurrentRowNode, lngRuleIndex)
                    End If
                Next
                If lngRowText = GroupedRowText Then lngRules = Me.GetMatchingGlobalRules(lngRules, lngRowIndex, CurrentRowNode, lngRowGCHeader)
            Next
        Else
            ' A data row is checked against every grid rule, and then against the global rules of
            ' all columns for its DataLink row.
            For lngRuleIndex As Integer = 0 To Me.m_Rules.Count - 1
                lngRules = Me.GetMatchingGridRule(lngRules, CurrentRowNode.DataLink, CurrentRowNode, lngRuleIndex)
            Next
            lngRules = Me.GetMatchingGlobalRules(lngRules, CurrentRowNode.DataLink, CurrentRowNode)
        End If

        Return lngRules
    End Function

    ''' <summary>
    ''' Adds grid rule RuleIndex to Rules when m_Rules reports it matched for the row, and returns
    ''' the same list. The parent check below runs only when lngOnlyCurrentColumn is False. That
    ''' check skips a column rule on a nested Normal-style row when the parent group row matched it
    ''' on the parent's own group column.
    ''' </summary>
    Private Function GetMatchingGridRule(ByVal Rules As ArrayList, ByVal RowIndex As Integer, ByVal CurrentRowNode As TGNodes.Node, ByVal RuleIndex As Integer) As ArrayList
        Dim lngOnlyCurrentColumn As Boolean = True

        Dim lngRuleMatched As TGRule = Me.m_Rules.CheckIfRuleMatched(RowIndex, RuleIndex)
        If lngRuleMatched IsNot Nothing Then
            If Not lngOnlyCurrentColumn AndAlso
                Me.m_Style = StyleTypes.Normal AndAlso CurrentRowNode.Level > 1 Then

                If lngRuleMatched.ApplyColumn Is Nothing Then
                    Rules.Add(lngRuleMatched)
                Else
                    Dim lngParentRowNode As TGNodes.Node = Me.m_RowNodes(CurrentRowNode.ParentIndex)
                    Dim lngParentRuleMatched As TGRule = Me.m_Rules.CheckIfRuleMatched(CStr(lngParentRowNode.SortKey), RuleIndex)
                    If lngParentRuleMatched Is Nothing OrElse
                        lngParentRuleMatched.ApplyColumn.m_FieldIndex <> Me.m_RowGCHeaders(lngParentRowNode.Level - 1).m_FieldIndex Then
                        Rules.Add(lngRuleMatched)
                    End If
                End If
            Else
                Rules.Add(lngRuleMatched)
            End If
        End If
        Return Rules
    End Function

    ''' <summary>
    ''' Appends the item rule and then the column rules for each column, either the single
    ''' ForColumn, resolved by field name, or every table column. Finally the whole list is sorted
    ''' by the elements' own comparison, including grid rules added earlier.
    ''' </summary>
    Private Function GetMatchingGlobalRules(ByVal Rules As ArrayList, ByVal RowIndex As Integer, ByVal RowNode As TGNodes.Node, Optional ByVal ForColumn As TGHeader = Nothing) As ArrayList
        ' A count of 1 with ForColumn set makes the loop run exactly once, and inside it the loop
        ' index is replaced by ForColumn's table index.
        Dim lngColumnCount As Integer = 1
        If ForColumn Is Nothing Then lngColumnCount = m_Table.Columns.Count
        Dim lngOnlyCurrentColumn As Boolean = True

        For lngColumnIndex As Integer = 0 To lngColumnCount - 1
            Dim lngColunIndex As Integer = lngColumnIndex
            If ForColumn IsNot Nothing Then lngColunIndex = m_Table.Columns.Column(ForColumn.FieldName).Index

            Dim lngGlobalItemRule As TGRule = Me.GetMatchingGlobalItemRule(RowIndex, m_Table.Columns.Column(lngColunIndex))
            Dim lngGlobalColumnRules() As TGRule = Me.GetMatchingGlobalColumnRules(RowIndex, m_Table.Columns.Column(lngColunIndex))

            If lngGlobalItemRule IsNot Nothing Then
                Me.AddGlobalRule(Rules, lngGlobalItemRule, RowNode, lngColunIndex, lngOnlyCurrentColumn)
            End If
            If lngGlobalColumnRules IsNot Nothing Then
                For Each lngGlobalColumnRule As TGRule In lngGlobalColumnRules
                    Me.AddGlobalRule(Rules, lngGlobalColumnRule, RowNode, lngColunIndex, lngOnlyCurrentColumn)
                Next
            End If

        Next
        Rules.Sort()
        Return Rules
    End Function

    ''' <summary>
    ''' When CheckGroupedRow is True, the rule is added without conditions. Otherwise, for
    ''' Normal-style rows below level 1, it is added only when the column differs from the parent's
    ''' group header field. An error during that lookup drops the rule without logging.
    ''' </summary>
    Private Sub AddGlobalRule(ByVal Rules As ArrayList, ByVal Rule As TGRule, ByVal RowNode As TGNodes.Node, ByVal ColumnIndex As Integer, ByVal CheckGroupedRow As Boolean)
        If Not CheckGroupedRow AndAlso
            Me.m_Style = StyleTypes.Normal AndAlso RowNode.Level > 1 Then
            Try
                Dim lngFirstRowHeader As TGHeader = Me.m_RowGCHeaders(Me.m_RowNodes(RowNode.ParentIndex).Level - 1)
                If lngFirstRowHeader IsNot Nothing AndAlso
                    lngFirstRowHeader.FieldName <> Me.m_Table.Columns.Column(ColumnIndex).Name Then

                    Rules.Add(Rule)
                End If
            Catch
            End Try
        Else
            Rules.Add(Rule)
        End If
    End Sub

    ''' <summary>
    ''' Makes the rule's description unique among the list captions by appending a counter. For
    ''' example, if "Amount&gt;100" and "Amount&gt;100 (1)" already exist, the result is
    ''' "Amount&gt;100 (2)".
    ''' </summary>
    Private Function GetRuleDisplayName(ByVal ListItems As ListItems, ByVal Rule As TGRule) As String
        Dim lngDescription As String = Rule.GetDescription

        Dim lngDisplayName As String = lngDescription
        Dim lngCount As Integer = 0

        While ListItems.CaptionExists(lngDisplayName)
            lngCount += 1
            lngDisplayName = lngDescription & " (" & lngCount & ")"
        End While

        Return lngDisplayName
    End Function

    ''' <summary>
    ''' Keeps m_Rules in step when an item is added to the rules list. A Nothing item creates a new
    ''' rule and hands a new ListItem back through the ByRef parameter. An item whose key is a
    ''' TGRule inserts that rule. Any other key is ignored and the editor is not updated.
    ''' </summary>
    Private Sub m_ListRules_OnAddItem(ByRef Item As OblaTec.BW2Browser.Tools.ListItem) Handles m_ListRules.OnAddItem

        Dim lngIndex As Integer
        ' The new position is just after the selected item, so a selected third item (index 2)
        ' gives 3. With no selection, or if IndexOf returns -1, the position is 0.
        If Me.m_ListRules.abf.SelectedItem IsNot Nothing Then lngIndex = Array.IndexOf(Me.m_ListRules.abf.m_Items, Me.m_ListRules.abf.SelectedItem) + 1

        If Item Is Nothing Then ' New Rule
            m_Rules.AddAt(lngIndex)
            Dim lngRule As TGRule = m_Rules(lngIndex)

            Dim lngDisplayName As String = Me.GetRuleDisplayName(Me.m_ListRules.abf, lngRule)

            Item = New ListItem(lngRule, lngDisplayName, Me.m_ListRules.abf)
        ElseIf TypeOf (Item.Key) Is TGRule Then
            Me.m_Rules.Insert(lngIndex, CType(Item.Key, TGRule))
        Else
            Exit Sub
        End If
        SetFormatRule(CType(Item.Key, TGRule), m_EditItem, True)

    End Sub

    ''' <summary>
    ''' Runs after a list item is removed, unless no rule is being edited or the editor is being
    ''' filled. It removes m_FormatRule, the rule currently in the editor, from m_Rules. Then it
    ''' loads the selected item, or selects and loads the first item, or clears the editor when the
    ''' list is empty. Finally it repaints the grid.
    ''' </summary>
    Private Sub m_ListRules_AfterRemoveItem(ByVal Item As ListItem) Handles m_ListRules.AfterRemoveItem

        If Me.m_FormatRule IsNot Nothing AndAlso Not Me.m_FillFormatRule Then
            Me.m_Rules.Remove(Me.m_FormatRule)
            Dim lngSelected As ListItem = Me.m_ListRules.abf.SelectedItem
            If lngSelected Is Nothing Then
                If Me.m_ListRules.abf.Count > 0 Then
                    Me.m_ListRules.abf(0).Selected = True
                    Dim lngRule As TGRule = CType(Me.m_ListRules.abf(0).Key, TGRule)
                    SetFormatRule(lngRule, m_EditItem, True)
                Else
                    SetFormatRule(Nothing, m_EditItem, True)
                End If
            Else
                SetFormatRule(CType(lngSelected.Key, TGRule), m_EditItem, True)
            End If
            Me.Refresh()
        End If

    End Sub


#End Region

End Class

End Namespace
