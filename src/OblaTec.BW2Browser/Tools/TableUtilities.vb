' Turns a flat table of rows linked by ID and parent-ID columns into a tree, then numbers each
' row's depth, depth-first position and dotted outline code, and also offers text helpers that
' pick apart SQL statements. The tree routines map each ID to its first row in a Hashtable,
' collect child rows per parent, and treat rows without a usable parent as roots. LevelOrder nodes
' then walk the tree while sharing one running order counter, and the results are written back to
' the table; the public overloads then sort it. The SQL helpers rest on IndexOfWordNotInBrackets,
' which finds a keyword as a whole word outside round brackets, so clauses inside subqueries are
' ignored. Option Compare Text makes the plain string comparisons here case-insensitive.
Option Compare Text

Imports System.Globalization
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global.DataTypeEnum

Namespace Tools

    ''' <summary>
    ''' Shared helpers with no fields; each method works only on the Table or strings passed in.
    ''' </summary>
    Public Class TableUtilities

        ''' <summary>
        ''' Computes Level (1 for roots, plus one per generation) and Order (1-based depth-first
        ''' position) for every row, writing them to LevelColumn and OrderColumn and adding missing
        ''' parent, level or order columns as integer columns. When HasLocalOrderColumn is True the
        ''' order column keeps its values and only Level is written. Example: IDs 10, 20, 30, 40
        ''' with parents 0, 10, 10, 20 give Level 1, 2, 2, 3 and Order 1, 2, 4, 3, since 40 is
        ''' visited right after its parent 20.
        ''' </summary>
        Public Shared Sub UpdateLevelOrder(ByVal Table As Table,
                ByVal IDColumn As String, ByVal ParentColumn As String, ByVal LevelColumn As String, ByVal OrderColumn As String,
                Optional ByVal HasLocalOrderColumn As Boolean = False)

            'BUILD TREE

            If Table.Columns(IDColumn) = False Then
                ' Without an ID column nothing is changed and no columns are added.
                Return
            End If
            Dim IDCol As Integer = Table.Columns.Column(IDColumn).Index
            Dim ParentCol As Integer
            If Table.Columns(ParentColumn) Then
                ParentCol = Table.Columns.Column(ParentColumn).Index
            Else
                ParentCol = Table.Columns.Add(ParentColumn, DataTypeEnum.tInteger).Index
            End If
            Dim LevelCol As Integer
            If Table.Columns(LevelColumn) Then
                LevelCol = Table.Columns.Column(LevelColumn).Index
            Else
                LevelCol = Table.Columns.Add(LevelColumn, DataTypeEnum.tInteger).Index
            End If
            Dim OrderCol As Integer
            If Table.Columns(OrderColumn) Then
                OrderCol = Table.Columns.Column(OrderColumn).Index
            Else
                OrderCol = Table.Columns.Add(OrderColumn, DataTypeEnum.tInteger).Index
            End If

            ' ht maps an ID to its row index; TopList holds the root rows in row order, which also
            ' fixes their SubOrder.
            Dim ht As New Hashtable, TopList As New ArrayList
            ' One node per row, indexed like the rows, so Children entries are row indexes into
            ' this array; an empty table gives an empty array and every loop below does nothing.
            Dim NewLevelOrder(Table.RowCount - 1) As LevelOrder

            For Row As Integer = 0 To Table.RowCount - 1
                NewLevelOrder(Row) = New LevelOrder
                Dim CurrentID As Long = Table.GetValue(Row, IDCol)
                ' When an ID appears on several rows, only its first row is kept in the map.
                If ht.ContainsKey(CurrentID) = False Then ht.Add(CurrentID, Row)
            Next
            For Row As Integer = 0 To Table.RowCount - 1
                Dim CurrentID As Long = Table.GetValue(Row, IDCol)
                Dim CurrentParentID As Long = Table.GetValue(Row, ParentCol)
                ' A row is a root when its parent is 0, points to itself or names an ID absent
                ' from the table. Rows in a parent loop that never reaches a root are not visited
                ' below and keep Level and Order 0.
                If CurrentParentID = 0 OrElse CurrentParentID = CurrentID OrElse ht.ContainsKey(CurrentParentID) = False Then
                    TopList.Add(Row)
                Else
                    ' Children are appended in row order, so sibling numbering follows the table's
                    ' current row order.
                    NewLevelOrder(ht(CurrentParentID)).Children.Add(ht(CurrentID))

                End If
            Next
            ' Running counter passed ByRef through the whole recursion, so Order continues across
            ' separate root subtrees instead of restarting.
            Dim RowOrder As Integer = 1
            'CALL RECURSIVE LEVEL ORDERING
            For i As Integer = 0 To TopList.Count - 1
                ' Roots get Level 1 and a SubOrder equal to their 1-based position in TopList.
                NewLevelOrder(TopList(i)).SetLevelOrder(NewLevelOrder, 1, RowOrder, i + 1)
            Next
            'SET GRID VALUE
            For Row As Integer = 0 To Table.RowCount - 1
                Table.SetValue(Row, LevelCol, NewLevelOrder(Row).Level)
                ' Level is always written; Order only when no local order column is in use.
                If Not HasLocalOrderColumn Then
                    Table.SetValue(Row, OrderCol, NewLevelOrder(Row).Order)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Uses the fixed columns BW2Level and BW2Order, writes both, then sorts on BW2Order, which
        ''' keeps each parent adjacent to its subtree.
        ''' </summary>
        Public Shared Sub UpdateLevelOrder(ByVal Table As Table, ByVal IDColumn As String, ByVal ParentColumn As String)
            UpdateLevelOrder(Table:=Table, IDColumn:=IDColumn, ParentColumn:=ParentColumn, LevelColumn:="BW2Level", OrderColumn:="BW2Order", HasLocalOrderColumn:=False)
            Table.SortIndexes.Clear()
            Table.SortIndexes.Add("BW2Order", False, SortAsDataTypes.asNormal)
            Table.Sort()
        End Sub
        ''' <summary>
        ''' The caller's LocalOrderColumn serves as the order column and is left unwritten, so only
        ''' BW2Level is computed. The sort groups rows by level first and by local order within a
        ''' level, giving a per-level listing rather than a tree walk.
        ''' </summary>
        Public Shared Sub UpdateLevelOrder(ByVal Table As Table, ByVal IDColumn As String, ByVal ParentColumn As String, ByVal LocalOrderColumn As String)
            UpdateLevelOrder(Table:=Table, IDColumn:=IDColumn, ParentColumn:=ParentColumn, LevelColumn:="BW2Level", OrderColumn:=LocalOrderColumn, HasLocalOrderColumn:=True)
            Table.SortIndexes.Clear()
            Table.SortIndexes.Add("BW2Level", False, SortAsDataTypes.asNormal)
            Table.SortIndexes.Add(LocalOrderColumn, False, SortAsDataTypes.asNormal)
            Table.Sort()
        End Sub
        ''' <summary>
        ''' Same tree build as UpdateLevelOrder, plus a code in BW2WBSCode made of the SubOrder
        ''' values along the parent chain, joined by dots. With IDs 10, 20, 30, 40 and parents 0,
        ''' 10, 10, 20 the codes are 1, 1.1, 1.2 and 1.1.1. The closing sort always uses the
        ''' BW2Order column, whatever order column was chosen.
        ''' </summary>
        Public Shared Sub UpdateWBSCode(ByVal Table As Table, ByVal IDColumn As String, ByVal ParentColumn As String, ByVal LocalOrderColumn As String)
            'SORT BY LOCAL ORDER
            If Table.Columns(IDColumn) = False Then
                ' Returns before changing sort keys or adding the BW2WBSCode column.
                Return
            End If
            ' Makes LocalOrderColumn the single sort key before the tree is built; sibling numbers
            ' below follow the row order the table has when the second pass runs.
            Table.SortIndexes.Clear()
            Table.SortIndexes.Add(LocalOrderColumn, False, SortAsDataTypes.asNormal)
            Table.SortIndexes.Sort()

            If Table.Columns("BW2WBSCode") = False Then
                Table.Columns.Add("BW2WBSCode", DataTypeEnum.tString)
            End If

            'BUILD TREE
            Dim LevelColumn As String = "BW2Level", OrderColumn As String = "BW2Order", HasLocalOrderColumn As Boolean = False
            ' A non-dynamic table supplies its own level and order column names and whether it
            ' keeps a local order, replacing the BW2Level and BW2Order defaults.
            If Table.Dynamic = False Then
                HasLocalOrderColumn = Table.HasLocalOrderColumn
                LevelColumn = Table.LevelColumn
                OrderColumn = Table.ComputedOrderColumn
            End If

            Dim IDCol As Integer = Table.Columns.Column(IDColumn).Index
            Dim ParentCol As Integer
            If Table.Columns(ParentColumn) Then
                ParentCol = Table.Columns.Column(ParentColumn).Index
            Else
                ParentCol = Table.Columns.Add(ParentColumn, DataTypeEnum.tInteger).Index
            End If
            Dim LevelCol As Integer
            If Table.Columns(LevelColumn) Then
                LevelCol = Table.Columns.Column(LevelColumn).Index
            Else
                LevelCol = Table.Columns.Add(LevelColumn, DataTypeEnum.tInteger).Index
            End If
            Dim OrderCol As Integer
            If Table.Columns(OrderColumn) Then
                OrderCol = Table.Columns.Column(OrderColumn).Index
            Else
                OrderCol = Table.Columns.Add(OrderColumn, DataTypeEnum.tInteger).Index
            End If

            Dim ht As New Hashtable, TopList As New ArrayList
            Dim NewLevelOrder(Table.RowCount - 1) As LevelOrder

            For Row As Integer = 0 To Table.RowCount - 1
                NewLevelOrder(Row) = New LevelOrder
                Dim CurrentID As Long = Table.GetValue(Row, IDCol)
                ' The first row of a duplicated ID wins; GetWBS later walks parents through this
                ' same map.
                If ht.ContainsKey(CurrentID) = False Then ht.Add(CurrentID, Row)
            Next
            For Row As Integer = 0 To Table.RowCount - 1
                Dim CurrentID As Long = Table.GetValue(Row, IDCol)
                Dim CurrentParentID As Long = Table.GetValue(Row, ParentCol)
                If CurrentParentID = 0 OrElse CurrentParentID = CurrentID OrElse ht.ContainsKey(CurrentParentID) = False Then
                    TopList.Add(Row)
                Else
                    NewLevelOrder(ht(CurrentParentID)).Children.Add(ht(CurrentID))

                End If
            Next
            Dim RowOrder As Integer = 1
            'CALL RECURSIVE LEVEL ORDERING
            For i As Integer = 0 To TopList.Count - 1
                NewLevelOrder(TopList(i)).SetLevelOrder(NewLevelOrder, 1, RowOrder, i + 1)
            Next
            'SET GRID VALUE
            For Row As Integer = 0 To Table.RowCount - 1

                Table.SetValue(Row, LevelCol, NewLevelOrder(Row).Level)
                If Not HasLocalOrderColumn Then
                    Table.SetValue(Row, OrderCol, NewLevelOrder(Row).Order)
                End If
                ' Needs the SubOrder values, so it can only run after the recursive pass; each
                ' code is rebuilt from the root, so the work grows with row count times depth.
                Dim WBS As String = GetWBS(Table, ParentCol, ht, NewLevelOrder, Row)
                Table.SetValue(Row, "BW2WBSCode", WBS)
            Next

            Table.SortIndexes.Clear()
            Table.SortIndexes.Add("BW2Order", False, SortAsDataTypes.asNormal)
            Table.Sort()
        End Sub
        ''' <summary>
        ''' Clears existing sort keys first, so earlier sort settings do not act as tie-breakers.
        ''' </summary>
        Public Shared Sub SortByBW2Order(table As Table)
            table.SortIndexes.Clear()
            table.SortIndexes.Add("BW2Order", False, SortAsDataTypes.asNormal)
            table.Sort()
        End Sub
        ''' <summary>
        ''' Builds the code recursively: the parent's code is computed first and this row's SubOrder
        ''' appended, so recursion depth equals the row's depth. For a root it is just its SubOrder,
        ''' for example the second root gives 2 and its third child 2.3.
        ''' </summary>
        Private Shared Function GetWBS(ByVal table As Table, ByVal ParentIDColIndex As Int32, ByVal ht As Hashtable, ByVal LevelOrders() As LevelOrder, ByVal ix As Int32) As String
            Dim ParentID As Int64 = table.GetValue(ix, ParentIDColIndex)
            ' The parent chain stops at parent 0, at the row itself or at a parent ID not in the
            ' table, matching the roots chosen when the tree was built.
            If ParentID = 0 OrElse ht.ContainsKey(ParentID) = False OrElse CInt(ht(ParentID)) = ix Then Return LevelOrders(ix).SubOrder
            Dim ParentRow As Integer = ht(ParentID)

            Return GetWBS(table, ParentIDColIndex, ht, LevelOrders, ParentRow) & "." & LevelOrders(ix).SubOrder
        End Function
        ''' <summary>
        ''' Counts direct children only, by a full scan comparing each row's parent value with
        ''' idval; grandchildren are not counted and 0 is returned when nothing matches.
        ''' </summary>
        Public Shared Function GetChildCount(ByVal Table As Table, ByVal ParentColumn As String, ByVal idval As Int64) As Int32
            Dim ChildCount As Integer = 0
            For Row As Integer = 0 To Table.RowCount - 1
                Dim parent As Int64 = Table.GetValue(Row, ParentColumn)
                If parent = idval Then
                    ChildCount += 1
                End If
            Next
            Return ChildCount
        End Function

        ''' <summary>
        ''' Returns the given IDs with all their descendants, ascending and without duplicates,
        ''' because SortedList keys provide both. Seed IDs are returned even when no row holds them.
        ''' Example: seed 10 with rows 20 (parent 10) and 40 (parent 20) returns 10, 20, 40.
        ''' </summary>
        Public Shared Function CollectChildren(ByVal Table As Table, ByVal IDColumn As String, ByVal ParentColumn As String, ByVal ParamArray ids() As Int64) As Int64()
            Dim ht As New SortedList
            For Each id As Long In ids
                ht(id) = 1
            Next
            CollectChildren(Table, IDColumn, ParentColumn, ht)
            ' With no seeds, nothing can match a parent, so the set stays empty and r is a
            ' zero-length array.
            Dim r(ht.Count - 1) As Int64
            For i As Integer = 0 To ht.Count - 1

                r(i) = ht.GetKey(i)
            Next
            Return r
        End Function

        ''' <summary>
        ''' Grows the set in passes: each pass adds every row whose parent is already in the set,
        ''' and the loop stops after a pass adds nothing. The set only grows and is bounded by the
        ''' seeds plus the row IDs, so it ends; a chain of depth n needs up to n passes when
        ''' children come before parents in row order.
        ''' </summary>
        Private Shared Sub CollectChildren(ByVal Table As Table, ByVal IDColumn As String, ByVal ParentColumn As String, ByVal ht As SortedList)
            Dim ccount As Integer
            Do
                ccount = ht.Count
                For Row As Integer = 0 To Table.RowCount - 1
                    Dim current As Int64 = Table.GetValue(Row, IDColumn)
                    If Not ht.ContainsKey(current) Then

                        Dim parent As Int64 = Table.GetValue(Row, ParentColumn)
                        If ht.ContainsKey(parent) Then
                            ht(current) = 1
                        End If
                    End If
                Next
            Loop Until ht.Count <= ccount
        End Sub


        ''' <summary>
        ''' The Nothing that GetWherePartAndBeyond yields when no WHERE is found or an error occurs
        ''' compares equal to an empty string under VB string comparison, giving False.
        ''' </summary>
        Friend Shared Function HasWherePart(ByVal SQLStatement As String) As Boolean
            Dim wp As String = GetWherePartAndBeyond(SQLStatement)
            Return wp <> ""
        End Function

        ''' <summary>
        ''' Returns the text before the first 'where ': after a top-level FROM, the text between
        ''' FROM and WHERE; without one, everything before WHERE. When no 'where ' is found, the
        ''' function ends without a Return and yields Nothing. Example: select a from t where x=1
        ''' gives ' t '.
        ''' </summary>
        Friend Shared Function GetWherePartAndBeyond(ByVal SQLStatement As String) As String
            SQLStatement = Forms.Control.TrimString(SQLStatement)
            If SQLStatement = "" Then Return ""
            Dim FromIndex As Integer = GetFromIndex(SQLStatement)

            ' A FROM found at index 0 takes the else branch, like a missing one.
            If FromIndex > 0 Then
                ' Adding 4 skips the four letters of 'from'.
                Dim fromPart As String = SQLStatement.Substring(FromIndex + 4)
                Dim FromText As String = fromPart
                ' Any exception in this block is swallowed and the function then yields Nothing.
                Try
                    ' Only the first bracketed group is cut out; FindClosingBracketEx also honours
                    ' quotes and square or curly brackets, so a quoted ')' does not end the group.
                    ' Without a closing bracket only the text before '(' is kept.
                    Dim ix As Integer = fromPart.IndexOf("("c)
                    If ix > -1 Then
                        FromText = fromPart.Substring(0, ix)
                        Dim ix2 As Integer = FindClosingBracketEx(fromPart, ix + 1)
                        If ix2 > -1 Then
                            FromText &= fromPart.Substring(ix2 + 1)
                        End If
                    End If


                    ' InStr gives a 1-based position, hence the -1 below; the match is plain
                    ' case-insensitive text and needs the trailing space.
                    Dim WhereIndex As Integer = InStr(FromText, "where ", CompareMethod.Text)
                    If WhereIndex > 0 Then
                        Return FromText.Substring(0, WhereIndex - 1)
                    End If
                Catch
                End Try

            Else
                Dim WhereIndex As Integer = InStr(SQLStatement, "where ", CompareMethod.Text)
                If WhereIndex > 0 Then
                    Return SQLStatement.Substring(0, WhereIndex - 1)
                End If
            End If
        End Function


        ''' <summary>
        ''' Joins AdditionalWhere to the top-level WHERE with AND, or creates a WHERE before the
        ''' first top-level GROUP BY, else HAVING, else ORDER BY, else at the end. The existing
        ''' condition is not put in brackets. Example: select * from t where a=1 order by b with c=2
        ''' gives 'select * from t  where a=1  AND c=2 order by b'; the doubled spaces come from the
        ''' joins.
        ''' </summary>
        Public Shared Function InsertIntoWherePart(ByVal SQLStatement As String, ByVal AdditionalWhere As String) As String
            SQLStatement = Forms.Control.TrimString(SQLStatement)
            ' An empty statement is returned unchanged, without adding the condition.
            If SQLStatement = "" Then Return SQLStatement

            Dim WhereIndex As Integer = IndexOfWordNotInBrackets(SQLStatement, "where")
            Dim WhereIX2 As Integer = -1
            ' The lookup takes the first of these names that exists, checked in this order, not
            ' whichever comes first in the text; the two-word keywords must have exactly one
            ' space.
            WhereIX2 = IndexOfWordNotInBrackets(SQLStatement, "group by")
            If WhereIX2 < 0 Then
                WhereIX2 = IndexOfWordNotInBrackets(SQLStatement, "having")
                If WhereIX2 < 0 Then

                    WhereIX2 = IndexOfWordNotInBrackets(SQLStatement, "order by")
                End If
            End If

            If WhereIndex < 0 Then
                If WhereIX2 < 0 Then
                    Return SQLStatement & " WHERE " & AdditionalWhere & " "
                Else
                    Dim part1 As String = SQLStatement.Substring(0, WhereIX2)
                    Dim part2 As String = SQLStatement.Substring(WhereIX2)
                    Return part1 & " WHERE " & AdditionalWhere & " " & part2
                End If
            End If


            ' Everything from WHERE up to the closing clause stays in part4, so the new condition
            ' lands after the existing ones.
            Dim part10 As String = SQLStatement.Substring(0, WhereIndex)
            If WhereIX2 < 0 Then
                Dim part4 As String = SQLStatement.Substring(WhereIndex)
                Return part10 & " " & part4 & " AND " & AdditionalWhere & " "
            Else
                Dim part4 As String = SQLStatement.Substring(WhereIndex, WhereIX2 - WhereIndex)
                Dim part3 As String = SQLStatement.Substring(WhereIX2)
                Return part10 & " " & part4 & " AND " & AdditionalWhere & " " & part3
            End If
        End Function

        ''' <summary>
        ''' Index of the first FROM that is a whole word outside round brackets, or -1; FROMs inside
        ''' subqueries are skipped.
        ''' </summary>
        Friend Shared Function GetFromIndex(ByVal SQL As String) As Integer
            Return IndexOfWordNotInBrackets(SQL, "from")

        End Function
        ''' <summary>
        ''' Extracts the column list between SELECT and the top-level FROM, returning an empty
        ''' string when either keyword is missing. On return FromIndex is the index just before
        ''' 'from' and the column text starts at SelectIndex + 1. Example: select a, b from t gives
        ''' SelectIndex 6, FromIndex 11 and 'a, b'.
        ''' </summary>
        Public Shared Function GetColumnPart(ByVal SQL As String, ByRef SelectIndex As Integer, ByRef FromIndex As Integer) As String
            Dim ColumnPart As String = ""
            ' InStr gives 0 when 'select' is absent, making SelectIndex 5, which the test below
            ' rejects.
            SelectIndex = InStr(SQL, "select", CompareMethod.Text) + 5 ' -1 + 6
            FromIndex = GetFromIndex(SQL) - 1

            If SelectIndex > 5 AndAlso FromIndex > 0 Then
                ColumnPart = SQL.Substring(SelectIndex, FromIndex - SelectIndex)
                ' A leading TOP is skipped by walking the space-separated tokens up to the first
                ' that parses as an integer once brackets are trimmed, as in TOP 10 or TOP (10),
                ' and then a following PERCENT; the skipped lengths are added to SelectIndex.
                If ColumnPart.ToLower(CultureInfo.InvariantCulture).Trim().StartsWith("top") Then
                    Dim parts() As String = Split(ColumnPart, " ", , CompareMethod.Text)
                    Dim offs As Integer = 0
                    Dim idx As Integer = 0
                    Dim nbr As Integer = 0
                    While Not Integer.TryParse(parts(idx).Trim("("c, ")"c), nbr)
                        offs += parts(idx).Length
                        idx += 1
                    End While
                    offs += parts(idx).Length + 1
                    ColumnPart = ColumnPart.Substring(offs + 1)
                    If ColumnPart.ToLower(CultureInfo.InvariantCulture).Trim().StartsWith("percent") Then
                        While parts(idx).ToLower(CultureInfo.InvariantCulture) <> "percent"
                            offs += parts(idx).Length
                            idx += 1
                        End While
                        offs += 5
                    End If
                    SelectIndex += offs
                End If


                ' DISTINCT is skipped the same way, by adding token lengths to SelectIndex.
                If ColumnPart.ToLower(CultureInfo.InvariantCulture).Trim().StartsWith("distinct") Then
                    Dim parts() As String = Split(ColumnPart, " ", , CompareMethod.Text)
                    Dim offs As Integer = 0
                    Dim idx As Integer = 0
                    Do Until Trim(parts(idx)).ToLower(CultureInfo.InvariantCulture) = "distinct"
                        offs += parts(idx).Length
                        idx += 1
                    Loop
                    offs += parts(idx).Length + 1
                    ColumnPart = ColumnPart.Substring(offs + 1)
                    If ColumnPart.ToLower(CultureInfo.InvariantCulture).Trim().StartsWith("percent") Then
                        While parts(idx).ToLower(CultureInfo.InvariantCulture) <> "percent"
                            offs += parts(idx).Length
                            idx += 1
                        End While
                        offs += 10
                    End If
                    SelectIndex += offs
                End If
                ' The final cut is taken from the original SQL using the adjusted SelectIndex, not
                ' from ColumnPart.
                ColumnPart = SQL.Substring(SelectIndex + 1, FromIndex - SelectIndex - 1)
            End If
            Return ColumnPart
        End Function

        ''' <summary>
        ''' Lowercases both strings invariantly and finds find as a whole word; while an opening
        ''' bracket lies before the match, it jumps to the matching closing bracket, and a match
        ''' inside that pair is dropped and searching resumes after it. Returns -1 when the word is
        ''' absent or such a bracket never closes. Example: in select (select x from a) y from b,
        ''' the inner 'from' at 17 is skipped and 27 is returned.
        ''' </summary>
        Public Shared Function IndexOfWordNotInBrackets(sql As String, find As String) As Integer

            If sql Is Nothing OrElse find Is Nothing Then Return -1
            Dim text As String = sql.ToLower(CultureInfo.InvariantCulture)
            find = find.ToLower(CultureInfo.InvariantCulture)
            Dim idxWord As Integer = IndexOfWord(text, find)
            Dim idxBracket As Integer = text.IndexOf("("c)
            Do While idxWord > 0 AndAlso idxBracket >= 0 AndAlso idxBracket < idxWord
                idxBracket = FindClosingBracket(text, idxBracket + 1)
                If idxBracket < 0 Then Return -1
                If idxBracket >= idxWord Then
                    idxWord = IndexOfWord(text, find, idxBracket)
                    idxBracket = text.IndexOf("("c, idxBracket)
                Else
                    ' The pair closed before the word, so the next opening bracket is checked; one
                    ' beyond the word means the word lies outside all brackets.
                    idxBracket = text.IndexOf("("c, idxBracket)
                    If idxBracket > idxWord Then
                        Exit Do
                    End If
                End If
                If idxBracket < 0 Then Exit Do
            Loop
            Return idxWord
        End Function
        ''' <summary>
        ''' Finds the first occurence of find as a word in text (using the surrounding characters to check 
        ''' if the found expression is not part of compound word).
        ''' </summary>
        ''' <param name="find">The string to find as independent word in text.</param>
        ''' <param name="text">The text to scan</param>
        ''' <param name="ix">Optional index to start search with. Should usually be either 0 or the inedex
        ''' returned by a previous function call.</param>
        ''' <returns>-1 if not found. Else the index of the first occurence of find in text.</returns>
        ''' <remarks></remarks>
        Public Shared Function IndexOfWord(text As String, find As String, Optional ix As Int32 = 0) As Int32
            ' String.IndexOf here is culture-sensitive and case-sensitive, so callers lowercase
            ' first, as IndexOfWordNotInBrackets does.
            ix = text.IndexOf(find, ix)
            Dim fl As Int32 = find.Length
            Dim ln As Int32 = text.Length
            While ix >= 0
                ' A match counts when it touches the start or a separator on the left and the end
                ' or a separator on the right. Example: in 'fromdate from t', 'from' at 0 fails on
                ' 'd' and the one at 9 is returned.
                If (ix <= 0 OrElse IsWordSeparator(text, ix - 1)) AndAlso
                   (ix + fl >= ln OrElse IsWordSeparator(text, ix + fl)) Then Exit While
                ' Resumes after the rejected match, so an occurrence overlapping it is not tried.
                ix = text.IndexOf(find, ix + fl)
            End While
            Return ix
        End Function

        ''' <summary>
        ''' Whitespace, control and punctuation characters end a word, so brackets, commas, dots and
        ''' quotes do, while symbols such as '=', '+' or '&lt;' are not punctuation and do not.
        ''' </summary>
        Public Shared Function IsWordSeparator(text As String, ix As Int32) As Boolean
            Dim c As Char = text(ix)
            Select Case c
                ' Underscore is connector punctuation, so without this case Char.IsPunctuation
                ' would treat it as a separator.
                Case "_"c : Return False ' Since this is part of column and variable names,
                ' treat is as non-separator to avoid splitting words
                Case Else
                    Return Char.IsWhiteSpace(c) OrElse
                    Char.IsControl(c) OrElse
                    Char.IsPunctuation(c)

            End Select
        End Function

        ''' <summary>
        ''' Finds the index of the closing round bracket that matches an opening one, counting nested
        ''' round brackets in between.
        ''' </summary>
        ''' <param name="stm">The string to scan.</param>
        ''' <param name="ixFirstInner">The index to start scan with.</param>
        ''' <returns>The index of the closing bracket or -1 if not found.</returns>
        ''' <remarks></remarks>
        Public Shared Function FindClosingBracket(stm As String, ixFirstInner As Int32) As Int32
            ' open starts at 1 for the bracket already passed; each '(' raises it and each ')'
            ' lowers it. Example: (a(b)c) scanned from 1 returns 6.
            Dim open As Int32 = 1
            Dim findStack = "()".ToCharArray
            Dim start As Integer = ixFirstInner
            Do While open > 0
                Dim ix As Int32 = stm.IndexOfAny(findStack, start)
                If ix < 0 Then Return -1
                If stm(ix) = "("c Then
                    open += 1
                Else
                    open -= 1
                End If
                start = ix + 1
            Loop
            ' start is one past the last bracket read, so start - 1 is the matching ')'.
            Return start - 1
        End Function

        ''' <summary>
        ''' Like FindClosingBracket but tracks round, square and curly brackets and skips quoted
        ''' text. The opener before ixFirstInner is unknown, so any closer matches it, while inner
        ''' closers must match their own opener or -1 is returned. Example: (a[b')']c) scanned from
        ''' 1 returns 9, ignoring the quoted ')'.
        ''' </summary>
        Public Shared Function FindClosingBracketEx(stm As String, ixFirstInner As Int32) As Int32
            Dim open As Int32 = 1
            ' Closers mirror openers, so the closer for the opener at position k sits at 7 - k;
            ' the two apostrophes in the middle are handled by the quote case.
            Dim stackString = "([{''}])"
            Dim findStack = stackString.ToCharArray
            Dim start As Integer = ixFirstInner
            ' Expected closer per nesting level, indexed by open; slots 1 to 64 are used.
            Dim expectedStack(64) As Char
            Do While open > 0
                Dim ix As Int32 = stm.IndexOfAny(findStack, start)
                If ix < 0 Then Return -1
                Select Case stm(ix)
                    Case "'"
                        ' Jumps to the next apostrophe, stepping over doubled '' as escaped
                        ' quotes; an unterminated quote returns -1.
                        start = stm.IndexOf("'"c, ix + 1)
                        Do While start >= 0 AndAlso start + 1 < stm.Length AndAlso stm(start + 1) = "'"c
                            start = stm.IndexOf("'"c, start + 2)
                        Loop
                        If start < 0 Then Return -1
                        start += 1
                    Case Else
                        Dim ix2 As Int32 = stackString.IndexOf(stm(ix))
                        ' Positions below 4 are the openers, each pushing its mirrored closer.
                        If ix2 < stackString.Length \ 2 Then
                            Dim br As Char = findStack(findStack.GetUpperBound(0) - ix2)
                            expectedStack(open) = br
                            open += 1
                        Else
                            If open = 1 OrElse expectedStack(open - 1) = stm(ix) Then
                                open -= 1
                            Else
                                Return -1
                            End If
                        End If
                        start = ix + 1

                End Select
            Loop
            Return start - 1
        End Function
        ''' <summary>
        ''' Tree node for one table row, held in an array indexed like the rows; Children holds the
        ''' row indexes of its children, and Level, Order and SubOrder are filled by SetLevelOrder.
        ''' </summary>
        Public Class LevelOrder
            Public Key As String
            Public ParentKey As String
            Public Datalink As Integer
            Public Level As Integer
            Public Order As Integer
            Public SubOrder As Integer
            Public Children As ArrayList = New ArrayList()
            Public Added As Boolean

            Public Sub New()

            End Sub

            Public Sub New(ByVal NodeKey As String, ByVal NodeParentKey As String, ByVal NodeDatalink As Integer)
                Key = NodeKey
                ParentKey = NodeParentKey

                Datalink = NodeDatalink
            End Sub
            ''' <summary>
            ''' Numbers this node and its subtree depth-first: the node takes the current Order,
            ''' which is then raised before children are visited, so a parent always precedes its
            ''' descendants. Children get Level + 1 and SubOrder 1, 2, 3 in list order. Being ByRef,
            ''' the caller's counter ends one past the last number given.
            ''' </summary>
            Public Sub SetLevelOrder(ByVal LevelOrders As LevelOrder(), ByVal Level As Integer, ByRef Order As Integer, ByVal SubOrder As Integer)
                Me.Order = Order
                Me.SubOrder = SubOrder
                Me.Level = Level
                Order += 1
                Dim i As Integer
                Dim SubOrderCounter As Integer = 0
                For Each i In Children
                    SubOrderCounter += 1
                    LevelOrders(i).SetLevelOrder(LevelOrders, Level + 1, Order, SubOrderCounter)
                Next
            End Sub
            ''' <summary>
            ''' Clears and drops the Children lists of direct children only; this node's own list
            ''' and deeper levels are untouched, and SetLevelOrder must not run on those children
            ''' afterwards.
            ''' </summary>
            Public Sub ReleaseChildren(ByVal LevelOrders As LevelOrder())
                Dim i As Integer
                For Each i In Children
                    LevelOrders(i).Children.Clear()
                    LevelOrders(i).Children = Nothing
                Next
            End Sub
            Enum OrderStyle

                ResetOrder = 1
                CalculateOrder = 2
            End Enum
        End Class
    End Class

End Namespace
