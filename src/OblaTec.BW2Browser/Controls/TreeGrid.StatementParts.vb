' Builds the SQL pieces the grid uses to query its data: the select field list, the OLAP GROUP BY
' list, and WHERE restrictions taken from filter controls and from the default business object.
' GetFields gathers the wanted column names from the special columns, the header collections and
' the rules, and stores the same list in m_AddedColumns. GetDistinctColumns then parses an
' existing column list, with SplitColumnPart, GetColumnRenamedName and the counting helpers, to
' work out which of those names the statement already defines. Every builder reads shared grid
' state such as m_Style, the header collections and m_Portal's configuration. Each builder returns
' an empty string when it has nothing to add.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Controls

  Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements Forms.IScrollable, IFilterable, Infos.IUpdatableGridInfo

#Region "Variables"

#End Region

    ''' <summary>
    ''' Returns a comma-separated GROUP BY list for OLAP style and an empty string for every other
    ''' style; only group-header fields that appear in Columns are included.
    ''' </summary>
    Private Function GetOLAPGroupBy(ByVal Columns As ArrayList) As String

      'the group by part is based on the group columns
      Dim GroupBy As String = ""

      If m_Style = StyleTypes.OLAP Then
        Dim Cnt As Integer
        Dim Col As String

        ' Column-group fields come first, then row-group fields, and the GROUP BY keeps that
        ' order.
        For Cnt = 0 To m_ColGCHeaders.Count - 1
          Col = m_ColGCHeaders(Cnt).FieldName & ""
          ' ArrayList.Contains uses exact string equality, so an aggregate entry such as "Sum(x)
          ' AS x" from GetFields never matches the plain field name x.
          If Columns.Contains(Col) Then
            ' Headers A, B and C, with only A and C in Columns, give "A, C".
            If GroupBy <> "" Then
              GroupBy = GroupBy & ", " & Col
            Else
              GroupBy = Col
            End If
          End If
        Next

        For Cnt = 0 To m_RowGCHeaders.Count - 1
          Col = m_RowGCHeaders(Cnt).FieldName & ""
          If Columns.Contains(Col) Then
            If GroupBy <> "" Then
              GroupBy = GroupBy & ", " & Col
            Else
              GroupBy = Col
            End If
          End If
        Next
      End If

      Return GroupBy

    End Function

    ''' <summary>
    ''' Build filter restrictions based on filter controls
    ''' </summary>
    Private Function GetFilterControlRestriction() As String

      ' Combines the active filter controls into one WHERE fragment, each piece in parentheses and
      ' joined with AND; an empty string means no restriction.
      Dim Restriction As String

      ' Filters are skipped entirely when there are no filter controls or when the lowercased SQL
      ' mentions either stream table.
      If m_FilterControls.Count <= 0 OrElse InStr(m_SQL.ToLower(CultureInfo.InvariantCulture), "tbw2streams") > 0 OrElse InStr(m_SQL.ToLower(CultureInfo.InvariantCulture), "tbw2itemspropertystreams") > 0 Then
        Restriction = ""
      Else
        'Alter the Restriction to narrow down selection
        Restriction = ""
        Try
          For Each Control As FilterControl In m_FilterControls
            ' A control counts only when it has a value, is not bound to "all columns", and is not
            ' of the Field type.
            If Control.HasValue AndAlso Control.Field.ToLower(CultureInfo.InvariantCulture) <> "all columns" AndAlso Control.Type <> FilterControl.FilterType.Field Then
              ' Controls with a BrowseGUID need a non-zero value; a value CLng cannot convert
              ' throws, which the Catch below handles and which ends the loop.
              If (Control.BrowseGUID = "") OrElse (CLng(Control.Prop.Value) <> 0) Then

                Dim FilterName As String = ""
                If Control.Type = FilterControl.FilterType.SQLStatement Then
                  FilterName = Control.Statement

                  Dim Value As String = ""
                  ' ValueText collapses doubled single quotes back to one before it is passed to
                  ' EscapeSqlLIKE for the LIKE placeholders.
                  Dim ValueText As String = Replace(Control.Prop.GetValueSQL(False, DateFormat.GeneralDate), "''", "'")

                  ' The date kinds format the value with ShortDate or GeneralDate; all other kinds
                  ' use GeneralDate.
                  Select Case Control.Datatype
                    Case FilterControl.FilterDatatypes.Date
                      Value = Control.Prop.GetValueSQL(False, DateFormat.ShortDate)
                    Case FilterControl.FilterDatatypes.DateTime
                      Value = Control.Prop.GetValueSQL(False, DateFormat.GeneralDate)
                    Case FilterControl.FilterDatatypes.Tristate
                      Value = Control.Prop.GetValueSQL(False, DateFormat.GeneralDate)
                      ' A Tristate control holding False keeps the same statement but negates it,
                      ' for example "(NOT x = 1)".
                      If CBool(Control.Prop.Value) = False Then FilterName = "(NOT " & FilterName & ")"
                    Case Else
                      Value = Control.Prop.GetValueSQL(False, DateFormat.GeneralDate)
                  End Select

                  ' The quoted LIKE placeholders must be replaced before the bare [{TEXT}] and
                  ' [{VALUE}] below, which would otherwise consume the token inside them;
                  ' placeholder matching ignores case.
                  FilterName = Replace(FilterName, "'%[{TEXT}]%'", TextConverter.EscapeSqlLIKE(ValueText, True, True, True), 1, -1, CompareMethod.Text) & ""
                  ' The prefix pattern escapes with a False first argument and strips any leading
                  ' % so that only a trailing wildcard remains, then re-wraps the result in
                  ' quotes.
                  FilterName = Replace(FilterName, "'[{TEXT}]%'", "'" & TextConverter.EscapeSqlLIKE(ValueText, False, True, True).TrimStart("%".ToCharArray) & "'", 1, -1, CompareMethod.Text) & ""
                  FilterName = Replace(FilterName, "'%[{VALUE}]%'", TextConverter.EscapeSqlLIKE(ValueText, True, True, True), 1, -1, CompareMethod.Text) & ""
                  FilterName = Replace(FilterName, "'[{VALUE}]%'", "'" & TextConverter.EscapeSqlLIKE(ValueText, False, True, True).TrimStart("%".ToCharArray) & "'", 1, -1, CompareMethod.Text) & ""
                  ' Both bare placeholders get the datatype-formatted Value, not ValueText.
                  FilterName = Replace(FilterName, "[{VALUE}]", Value, 1, -1, CompareMethod.Text) & ""
                  FilterName = Replace(FilterName, "[{TEXT}]", Value, 1, -1, CompareMethod.Text) & ""

                  ' The finished statement still goes through ReplaceSQL before it is added to the
                  ' restriction.
                  FilterName = ReplaceSQL(FilterName, True, Nothing)
                Else
                  ' Switch controls add their statement only when the boolean value is True;
                  ' SwitchFalse inverts the value first, so it fires when the value is False.
                  Dim FilterValue As Boolean = CBool(Control.Prop.Value)
                  If Control.Type = FilterControl.FilterType.SwitchFalse Then FilterValue = Not FilterValue
                  If FilterValue Then FilterName = Control.Statement
                End If

                ' Pieces A and B give "( A ) AND ( B )"; an empty piece adds nothing.
                If FilterName <> "" Then
                  If Restriction = "" Then
                    Restriction = "( " & FilterName & " )"
                  Else
                    Restriction = Restriction & " AND ( " & FilterName & " )"
                  End If
                End If
              End If
            End If
          Next
        Catch Ex As Exception
          ' On an exception the error is traced and the restriction built so far is returned.
          m_Portal.Trace.UserTrace(Ex, Me)
        End Try
      End If

      Return Restriction

    End Function

    ''' <summary>
    ''' Builds a BOID restriction for the default business object, or for the current row when no
    ''' default object is set; it returns an empty string unless m_DefaultAsRestriction is on.
    ''' </summary>
    Private Function GetBORestriction(ByVal SQL As String) As String
      If m_DefaultAsRestriction = False Then
        Return ""
      End If
      Dim Restriction As String = ""

      If DefaultBusinessObjectInfo Is Nothing Then
        ' Without a default object, the value comes from the BOID column of the current row, and
        ' only when that row index is inside the table.
        If BOIDColumn <> "" AndAlso m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount Then
          Dim TableName As String = GetTableName(m_BOIDColumn)
          ' The configuration lookup for table and column must return True before any restriction
          ' is built.
          If m_Portal.ConfigurationInfo(TableName, m_BOIDColumn) Then
            Try
              ' For example, "BOID = 42"; any failure reading or converting the cell leaves the
              ' restriction empty.
              Restriction = m_BOIDColumn & " = " & CStr(m_Table.GetValue(m_Table.CurrentRowIndex, m_BOIDColumn))
            Catch ex As Exception
              Restriction = ""
            End Try
          End If
        End If
      Else
        If m_BOIDColumn <> "" Then
          Dim TableName As String = GetTableName(m_BOIDColumn)
          If m_Portal.ConfigurationInfo(TableName, m_BOIDColumn) Then
            ' A single object gives an equality; a group gives an IN list only when MembersID is
            ' non-empty.
            If TypeOf (DefaultBusinessObjectInfo) Is BusinessObjectInfo Then
              Restriction = m_BOIDColumn & " = " & CStr(CType(DefaultBusinessObjectInfo, BusinessObjectInfo).ID)
            ElseIf TypeOf (DefaultBusinessObjectInfo) Is BusinessObjectGroupInfo Then
              Dim _MembersID As String = CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersID
              If _MembersID <> "" Then
                ' Members "1,2,3" give "col IN ( 1,2,3 ) ".
                Restriction = m_BOIDColumn & " IN ( " & _MembersID & " ) "
              End If
            End If
          End If
        Else
          Dim ShortTableName As String = ""
          ' Without a BOID column, the table is guessed from the first "from" found by a
          ' case-insensitive search, which also matches "from" inside a longer word.
          Dim Pos As Integer = InStr(SQL.ToLower(CultureInfo.InvariantCulture), "from")
          If Pos > 0 Then
            ' InStr is 1-based, so Substring(Pos + 4) starts one character past the keyword; "FROM
            ' tItems x" yields the parts "tItems" and "x".
            Dim Parts As String() = Split(SQL.Substring(Pos + 4), " ")
            For i As Integer = 0 To Parts.GetUpperBound(0)
              Try
                ' The first space-separated token that names a known table wins; the remaining
                ' tokens are not checked.
                If m_Portal.ConfigurationInfo.TableExists(Parts(i).Trim) Then
                  ShortTableName = Parts(i).Trim
                  Exit For
                End If
              Catch ex1 As NullReferenceException
                ' Null references go to the BW2 trace and other errors to the user trace; either
                ' way the search moves on to the next token.
                m_App.Portal.Trace.BW2Trace(ex1, Me)
              Catch ex As Exception
                m_App.Portal.Trace.UserTrace(ex, Me)
              End Try
            Next
          End If

          If ShortTableName <> "" Then
            ' The BOID column name is built as the table's prefix followed by "BOID".
            Dim Prefix As String = m_Portal.ConfigurationInfo.GetTableInfo(ShortTableName).Prefix
            If TypeOf (DefaultBusinessObjectInfo) Is BusinessObjectInfo Then
              Restriction = Prefix & "BOID = " & CStr(CType(DefaultBusinessObjectInfo, BusinessObjectInfo).ID)
            ElseIf TypeOf (DefaultBusinessObjectInfo) Is BusinessObjectGroupInfo Then
              Dim _MembersID As String = CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).MembersID
              If _MembersID <> "" Then
                Restriction = Prefix & "BOID IN ( " & _MembersID & " ) "
              End If
            End If
          End If
        End If
      End If

      Return Restriction

    End Function

    ''' <summary>
    ''' Returns the trimmed, non-empty entries of the statement's column part, split on plain
    ''' commas, so "Sum(a, b)" becomes two entries.
    ''' </summary>
    Private Function GetOriginFields(ByVal OriginSQLStatement As String) As ArrayList
      OriginSQLStatement = TrimString(OriginSQLStatement)

      Dim SQL As String = OriginSQLStatement

      Dim StartIndex As Integer = 0
      Dim EndIndex As Integer = 0
      ' StartIndex and EndIndex are passed to GetColumnPart, and only the returned column part is
      ' used here.
      Dim ColumnPart As String = TableUtilities.GetColumnPart(SQL, StartIndex, EndIndex)

      GetOriginFields = New ArrayList

      Dim AllFields As String() = Split(ColumnPart, ",")

      ' EndIndex is reused here as the upper bound of the split array.
      EndIndex = AllFields.GetUpperBound(0)

      For i As Integer = 0 To EndIndex
        If AllFields(i).Trim <> "" Then
          GetOriginFields.Add(AllFields(i).Trim)
        End If
      Next i

    End Function

    ''' <summary>
    ''' Adds a header's prefix-icon and postfix column names, when present, through the same
    ''' filtering as AddColumnName.
    ''' </summary>
    Private Sub AddPrePostFixColumnName(ByVal Col As TGHeaders.TGHeader, ByVal ColumnNames As ArrayList, ByVal AddedColumnNames As HashSet(Of String))
      If Col.PrefixIconColumn IsNot Nothing Then
        AddColumnName(Col.PrefixIconColumn.FieldName, ColumnNames, AddedColumnNames)
      End If
      If Col.PostfixColumn IsNot Nothing Then
        AddColumnName(Col.PostfixColumn.FieldName, ColumnNames, AddedColumnNames)
      End If
    End Sub

    ''' <summary>
    ''' Central gate for every column name: it skips empty, internal, already-added and cached
    ''' names.
    ''' </summary>
    Private Sub AddColumnName(ByVal ColumnName As String, ByVal ColumnNames As ArrayList, ByVal AddedColumnNames As HashSet(Of String))
      ' The AddedColumnNames set is case-insensitive when it comes from GetFields, so "Name" and
      ' "NAME" count as one column.
      If ColumnName <> "" AndAlso Not IsInternalColumn(ColumnName) AndAlso Not AddedColumnNames.Contains(ColumnName) AndAlso Not CacheExists(ColumnName) Then
        ' With ColumnNames set to Nothing, the name is only recorded as added, which keeps it out
        ' of every later output.
        If ColumnNames IsNot Nothing Then
          ColumnNames.Add(ColumnName)
        End If
        AddedColumnNames.Add(ColumnName)
      End If
    End Sub

    ''' <summary>
    ''' Only headers flagged GetData contribute, and each adds its field name followed by its prefix
    ''' and postfix columns.
    ''' </summary>
    Private Sub AddColumnNames(Headers As TGHeaders, ByVal ColumnNames As ArrayList, ByVal AddedColumnNames As HashSet(Of String))
      For Index As Integer = 0 To Headers.Count - 1
        Dim ColumnDefinitionLocal As TGHeaders.TGHeader = Headers(Index)

        If ColumnDefinitionLocal.GetData Then
          AddColumnName(ColumnDefinitionLocal.FieldName, ColumnNames, AddedColumnNames)
          AddPrePostFixColumnName(ColumnDefinitionLocal, ColumnNames, AddedColumnNames)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Returns the ordered list of field expressions to select; duplicates are dropped by
    ''' AddColumnName, and the list is also stored in m_AddedColumns.
    ''' </summary>
    Private Function GetFields(Optional ByVal AdditionalFields As String() = Nothing) As ArrayList
      'return ItemsPropertyBO in given order
      Dim Columns As New ArrayList
      Dim AddedColumns = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)

      ' These three columns are reserved without being output, so later sources that name them are
      ' ignored.
      AddColumnName(m_HierarchicalBW2CodeColumn, Nothing, AddedColumns)
      AddColumnName(m_HierarchicalBW2HasChildrenColumn, Nothing, AddedColumns)
      AddColumnName(m_ItemLockedColumnName, Nothing, AddedColumns)

      ' Required fields come first, then selected-item ID, ID and BOID, then the style-specific
      ' and header columns.
      For Index As Integer = 0 To m_RequiredFieldNames.Count - 1
        AddColumnName(CStr(m_RequiredFieldNames.Item(Index)), Columns, AddedColumns)
      Next Index
      AddColumnName(m_SelectedItemIDColumn, Columns, AddedColumns)
      AddColumnName(m_IDColumn, Columns, AddedColumns)
      AddColumnName(m_BOIDColumn, Columns, AddedColumns)

      If m_Style <> StyleTypes.OLAP Then
        If m_Style = StyleTypes.Hierarchical Then
          ' Hierarchical grids without a parent column use order and level columns; with one, they
          ' use local order, parent, parent path and row-selectable columns.
          If m_HierarchicalParentColumn = "" Then
            AddColumnName(m_HierarchicalOrderColumn, Columns, AddedColumns)
            AddColumnName(m_HierarchicalLevelColumn, Columns, AddedColumns)
          Else
            AddColumnName(m_HierarchicalLocalOrderColumn, Columns, AddedColumns)
            AddColumnName(m_HierarchicalParentColumn, Columns, AddedColumns)
            AddColumnName(m_HierarchicalParentPathColumn, Columns, AddedColumns)
            AddColumnName(m_HierarchicalRowSelectableColumn, Columns, AddedColumns)
          End If
        End If

        ' Columns from the column, row-group, pool and hidden headers follow, in that order.
        AddColumnNames(m_ColumnHeaders, Columns, AddedColumns)
        AddColumnNames(m_RowGCHeaders, Columns, AddedColumns)
        AddColumnNames(m_PoolHeaders, Columns, AddedColumns)
        AddColumnNames(m_HiddenHeaders, Columns, AddedColumns)

        'get the columns used by the rules (more complex than just "getdata")
        If m_Rules IsNot Nothing Then
          For Index As Integer = 0 To m_Rules.Count - 1
            ' Rules can depend on columns whose headers are not flagged GetData, so each rule's
            ' header field is added here.
            Dim TGH = m_Rules(Index).Header(True)
            If TGH IsNot Nothing Then
              AddColumnName(TGH.FieldName, Columns, AddedColumns)
            End If
          Next
        End If

      Else
        ' OLAP style selects group columns as plain names and measures as aggregates.
        AddColumnNames(m_ColGCHeaders, Columns, AddedColumns)
        AddColumnNames(m_RowGCHeaders, Columns, AddedColumns)

        For MDH As Integer = 0 To m_MeasuresHeaders.Count - 1
          Dim ColumnDefinitionLocal As TGHeaders.TGHeader = m_MeasuresHeaders(MDH)

          If ColumnDefinitionLocal.GetData Then
            ' A count measure x becomes "Count(x) AS x" and any other measure "Sum(x) AS x",
            ' keeping the field name as the alias.
            If IsCountMeasure(ColumnDefinitionLocal) Then
              AddColumnName("Count(" & ColumnDefinitionLocal.FieldName & ") AS " & ColumnDefinitionLocal.FieldName, Columns, AddedColumns)
            Else
              AddColumnName("Sum(" & ColumnDefinitionLocal.FieldName & ") AS " & ColumnDefinitionLocal.FieldName, Columns, AddedColumns)
            End If
          End If
        Next

        ' OLAPTotalCount is added whenever measure headers exist, even if none of them is flagged
        ' GetData.
        If m_MeasuresHeaders.Count > 0 Then
          AddColumnName("Count(*) AS OLAPTotalCount", Columns, AddedColumns)
        End If
      End If

      ' Extra fields are appended last and pass through the same dedup.
      If AdditionalFields IsNot Nothing Then
        For i As Integer = 0 To AdditionalFields.GetUpperBound(0)
          Dim AdditionalField As String = AdditionalFields(i)
          AddColumnName(AdditionalField, Columns, AddedColumns)
          'NOTE: these columns are "band-aids" and not part of the column defs. May be repeats.
        Next
      End If
      ' m_AddedColumns and the return value are the same list instance.
      m_AddedColumns = Columns
      Return Columns
    End Function

    ''' <summary>
    ''' Extracts an alias from a column expression using "as" or "=", and returns Nothing when
    ''' neither is found.
    ''' </summary>
    Private Function GetColumnRenamedName(ByVal Expression As String) As String
      GetColumnRenamedName = Nothing

      Dim ExpressionInnerBraces As String = If(Expression, "")
      ' The search starts at the first ")", so an "as" inside function arguments is ignored.
      Dim BracesIndex As Integer = Expression.IndexOf(")")
      If BracesIndex > -1 Then ExpressionInnerBraces = Expression.Substring(BracesIndex)

      ' InStr is 1-based and ignores case, so Pos points just past the "a" in 0-based terms.
      Dim Pos As Integer = InStr(ExpressionInnerBraces, "as", CompareMethod.Text)

      While Pos > 0
        ' Index Pos + 1 is the character after "as", which must be whitespace; in ") AS Total",
        ' Pos is 3, index 4 is a space, and "Total" is returned.
        If Pos + 1 < ExpressionInnerBraces.Length AndAlso Char.IsWhiteSpace(ExpressionInnerBraces, Pos + 1) Then
          GetColumnRenamedName = ExpressionInnerBraces.Substring(Pos + 1).Trim
          Exit Function
        End If

        ' The next search starts at the "s", skipping the current match.
        Pos = InStr(Pos + 1, ExpressionInnerBraces, "as", CompareMethod.Text)
      End While

      ' The "=" form is tried only when no "as" alias is found, and only within the text from the
      ' first ")" onward.
      Pos = InStr(ExpressionInnerBraces, "=", CompareMethod.Text)

      If Pos > 0 Then
        ' "Total = Price" has "=" at Pos 7, which gives "Total".
        GetColumnRenamedName = Trim(ExpressionInnerBraces.Substring(0, Pos - 1))
      End If

    End Function

    ''' <summary>
    ''' Counts non-overlapping, case-insensitive occurrences of a substring.
    ''' </summary>
    Private Function CountString(ByVal input As String, ByVal stringToBeSearchedInsideTheInputString As String) As Integer
      Dim noOfOccurences As Integer = 0
      Dim currentIndex As Integer = 0

      While (currentIndex < input.Length)
        ' Each search works on the rest of the lowercased input, taken with the 1-based Mid.
        Dim occurenceIndex As Integer = InStr(Mid(input.ToLower(CultureInfo.InvariantCulture), currentIndex + 1, Len(input) - currentIndex), stringToBeSearchedInsideTheInputString, CompareMethod.Text)

        If (occurenceIndex > 0) Then
          noOfOccurences += 1
          ' currentIndex moves to the 0-based index just past the match; counting "(" in "f(a(b))"
          ' moves it to 2, then to 4, and gives 2.
          currentIndex = currentIndex + occurenceIndex + Len(stringToBeSearchedInsideTheInputString) - 1
        Else
          currentIndex = input.Length
        End If
      End While
      Return noOfOccurences

    End Function

    ''' <summary>
    ''' Splits TW4 Column expression respecting case-when-blocks
    ''' </summary>
    ''' <param name="ColumnPart">TW4 expression</param>
    ''' <returns>Array of single column expressions</returns>
    Private Function SplitColumnPart(ColumnPart As String) As String()

      Dim Result As List(Of String) = New List(Of String)

      Dim AllFields As String() = Split(ColumnPart, ",")

      Dim CurrentField As String = ""
      ' The state is a depth counter: +1 for each case word and "(", -1 for each end word and ")";
      ' a field is complete when it returns to 0.
      Dim CaseWhenState As Integer = 0

      ' "a, case when x in (1,2) then 1 end as c, b" splits into "a", "case when x in (1,2) then 1
      ' end as c" and "b".
      For i As Integer = 0 To AllFields.Length - 1
        Dim CurrentPart As String = AllFields(i).Trim

        ' Rejoined parts are trimmed, so the spaces around inner commas are lost.
        If CurrentField.Length > 0 Then
          ' Still building current definition
          CurrentField = CurrentField & "," & CurrentPart
        Else
          ' Start new definition
          CurrentField = CurrentPart
        End If

        ' Update case-when-block status
        ' Starts and ends on same part potentially
        CaseWhenState = CaseWhenState + CountWord(CurrentPart, "case") - CountWord(CurrentPart, "end") + CountString(CurrentPart, "(") - CountString(CurrentPart, ")")

        ' Is case-when-block completed?
        If CaseWhenState = 0 Then
          ' finished
          Result.Add(CurrentField)
          CurrentField = ""
        End If

      Next i

      ' An unbalanced total falls back to a plain comma split with untrimmed parts.
      If CaseWhenState = 0 Then
        Return Result.ToArray
      End If

      ' Case-when state does not correspond
      ' return errorneous data
      Return Split(ColumnPart, ",")

    End Function

    ''' <summary>
    ''' Counts case-insensitive whole-word occurrences, so "vendor" holds no "end".
    ''' </summary>
    Private Function CountWord(ByVal input As String, ByVal word As String) As Integer
      ' \b on both sides means "vendor" and "case_x" add nothing to the count.
      Return Regex.Matches(input, "\b" & Regex.Escape(word) & "\b", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant).Count
    End Function

#Region "Function of column distinction"

    ''' <summary>
    ''' GetDistinctColumns
    ''' </summary>
    ''' <param name="ColumnPart">input Column Part SQL</param>
    ''' <param name="Columns">columns</param>
    ''' <returns>collection of Column</returns>
    Private Function GetDistinctColumns(ByVal ColumnPart As String, ByVal Columns As ArrayList, ByRef UnchangedColumnPart As String) As ArrayList

      ' With TW5, we need to deal with computed columns within a SQL statement syntax:
      ' we should be able to remove any column name that contains the key word "as"
      ' for example, "C1, C2 as Hello" should be computed and put inside the UnchangedColumnPart arraylist
      ' C1, C2 is framework fields.

      Dim DistinctColumns As New ArrayList

      ' The function result holds the fields still to fetch; DistinctColumns holds the names the
      ' column part already defines.
      GetDistinctColumns = New ArrayList

      ' OpenBrace is set when a "(" has no ")" in the same entry; that can happen after
      ' SplitColumnPart's plain-split fallback.
      Dim OpenBrace As Boolean = False
      Dim Cnt As Integer

      ' Entries are split with case and parenthesis nesting respected.
      Dim AllColumns As String() = SplitColumnPart(ColumnPart)
      For Cnt = 0 To AllColumns.GetUpperBound(0)
        Dim Column As String = AllColumns(Cnt).Trim

        'Keep all columns need to be computed but not in aggregate function: true f(a) dr*
        If Column <> "" Then
          ' Wildcard entries such as "t.*" are skipped unless they contain " AS "
          ' (case-sensitive), " IN " or "=".
          If (Column.IndexOf("*") = -1) OrElse (Column.IndexOf(" AS ") >= 0) OrElse (Column.IndexOf(" IN ") >= 0) OrElse (Column.IndexOf("=") >= 0) Then
            ' This entry continues a split function call; it is kept verbatim, and once its ")"
            ' closes the call, the alias is taken from it.
            If OpenBrace Then
              'Computed Column: True --> f(m, k) AS gf4 , dfh as hjk, FGhhf gr, f2(987)
              If UnchangedColumnPart <> "" Then UnchangedColumnPart = UnchangedColumnPart & ","
              UnchangedColumnPart = UnchangedColumnPart & Column
              'In case: f(m, k) as dfm ==> Remove " as dfm "
              'In case: case when A = f1(v) then 1 else 2 end as dfm

              'Remove anything that in aggregate ()
              Column = Replace(Column, "()", "", 1, -1, CompareMethod.Text)
              ' Empty "()" pairs are removed first so that calls without arguments do not confuse
              ' the brace checks.
              Dim IndexOfOpenBrace As Integer = Column.IndexOf("(")
              Dim IndexOfCloseBrace As Integer = Column.IndexOf(")")
              'true: f(m, k) as dfm ; f dfm ; f,g2(789)
              If (IndexOfOpenBrace <= -1 AndAlso IndexOfCloseBrace > -1) OrElse (IndexOfOpenBrace > -1 AndAlso IndexOfOpenBrace > IndexOfCloseBrace) Then
                'Col.IndexOf(")")>0 is to make sure that user enter something like: f(e)
                OpenBrace = False
                Dim ColumnRenamedName As String = GetColumnRenamedName(Column)
                If ColumnRenamedName <> "" Then
                  DistinctColumns.Add(ColumnRenamedName)
                End If
              End If
            ElseIf (InStr(Column, "case", CompareMethod.Text) > 0) AndAlso (InStr(Column, "case_", CompareMethod.Text) <= 0) Then
              Dim FirstIndex As Integer = InStr(Column, "case", CompareMethod.Text)
              ' InStr is 1-based, so index FirstIndex + 3 is the character after "case"; "casex"
              ' matches nothing and the entry is dropped from both outputs.
              If FirstIndex + 3 < Column.Length AndAlso Char.IsWhiteSpace(Column, FirstIndex + 3) Then
                If UnchangedColumnPart <> "" Then UnchangedColumnPart = UnchangedColumnPart & ","
                UnchangedColumnPart = UnchangedColumnPart & Column
                If InStr(Column, " end as ", CompareMethod.Text) > 0 Then
                  ' LastIndexOf finds the space before "as", and +3 lands on the space after it,
                  ' so "... end as Flag" yields "Flag".
                  FirstIndex = Column.LastIndexOf(" as ", System.StringComparison.InvariantCultureIgnoreCase) + 3
                  Dim AliasName As String = Column.Substring(FirstIndex, Column.Length - FirstIndex) & ""
                  AliasName = AliasName.Trim

                  DistinctColumns.Add(AliasName)
                Else
                  ' Without "end as", the alias is the text before "case" with "=" removed, so
                  ' "Flag = case ..." yields "Flag".
                  Dim AliasName As String = Column.Substring(0, FirstIndex - 1)
                  AliasName = Replace(AliasName, "=", "") & ""
                  AliasName = AliasName.Trim

                  DistinctColumns.Add(AliasName)
                End If

              End If

            ElseIf Column.IndexOf("(") > -1 Then
              '1st case --> Condition True: f(m, k) as gf4 or f(m, k)
              If UnchangedColumnPart <> "" Then UnchangedColumnPart = UnchangedColumnPart & ","
              'CHECK IF OPEN BRACE, SO THIS COLUMN IS A COMPUTED COLUMN.
              'IF OPEN BRACE THE THIS COLUMN NAME IS FULLY DEFINED (NOT MISSING COLUMN)
              UnchangedColumnPart = UnchangedColumnPart & Column
              'Col =~ f(m, k) as gf4  , f(m, k) as lb2 , tya as yu6, f(m,k)
              'in case of f(m, k) as gf4, GetColumnRenamedName would return gf4. due to =~ f(m, k) as gf4
              'In case of gf4 after removing all the BrotherAlso ==> Col = ((f(m, k))), get nothing
              Column = Replace(Column, "()", "", 1, -1, CompareMethod.Text)
              ' A "(" with no ")" left in this entry marks the following entries as the rest of
              ' the same call.
              If Column.IndexOf(")") <= -1 Then OpenBrace = True
              ' An alias from "as" is preferred; otherwise the text before the first "=" is used.
              Dim ColumnRenamedName As String = GetColumnRenamedName(Column)
              If ColumnRenamedName <> "" Then
                DistinctColumns.Add(ColumnRenamedName)
              ElseIf Column.IndexOf("=") > -1 Then
                'In case: f(m, k) AS gf5
                Dim Pos As Integer = InStr(Column, "=", CompareMethod.Text)
                DistinctColumns.Add(Column.Substring(0, Pos - 1).Trim)
              End If
            Else
              '3rd  case --> Condition true: gbf4 as gd2
              If UnchangedColumnPart <> "" Then UnchangedColumnPart = UnchangedColumnPart & ","
              UnchangedColumnPart = UnchangedColumnPart & Column
              ' A plain entry without an alias counts as defining its own name.
              Dim ColumnRenamedName As String = GetColumnRenamedName(Column)
              ' if the columnrenamedname is empty after getting the columnrenamed function , add the col to DistinctColumns
              If ColumnRenamedName = "" Then
                DistinctColumns.Add(Column)
              Else
                DistinctColumns.Add(ColumnRenamedName)
              End If
            End If
          End If
        End If
      Next Cnt

      '3rd STEP : Compare Distinctcolumns to  Columns (Columns from getfields) to pick up columns have to get data from database
      For CntColumnsFromGetFields As Integer = 0 To Columns.Count - 1
        ' Found set to True means the field is still missing from the column part and must be
        ' fetched.
        Dim Found As Boolean = True
        Dim TmpColumn As String = CStr(Columns(CntColumnsFromGetFields)).Trim

        ' Computed columns are never fetched.
        If m_ComputedColumns.Contains(TmpColumn) Then
          Found = False
        Else
          For CntDistinctColumns As Integer = 0 To DistinctColumns.Count - 1

            ' Names are compared case-insensitively against every name the column part defines.
            If String.Compare(CStr(DistinctColumns(CntDistinctColumns)), TmpColumn, True) = 0 Then
              Found = False
              Exit For
            End If
          Next
        End If

        If Found Then
          ' Fields are returned in the order GetFields produced them.
          GetDistinctColumns.Add(TmpColumn)
        End If
      Next

    End Function

#End Region

  End Class

End Namespace
