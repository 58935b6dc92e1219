Imports OblaTec.BW2Browser.Tools

Public Class TableTests

    ''' <summary>
    ''' The rows are Charlie 3, alpha 10, Bravo 2 and alphabet 7: mixed case for the name filters,
    ''' and distinct amounts for sorting and key lookup.
    ''' </summary>
    Private Shared Function NewTable() As Table
        Dim t As New Table()
        t.Columns.Add("Name", DataTypeEnum.tString)
        t.Columns.Add("Amount", DataTypeEnum.tLong)
        For Each row As (String, Long) In {("Charlie", 3L), ("alpha", 10L), ("Bravo", 2L), ("alphabet", 7L)}
            t.Rows.Add(1)
            t.SetValue(t.RowCount - 1, "Name", row.Item1)
            t.SetValue(t.RowCount - 1, "Amount", row.Item2)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Reads names in the table's current row order, so the result reflects any sort or filter
    ''' applied.
    ''' </summary>
    Private Shared Function Names(ByVal t As Table) As String()
        Return Enumerable.Range(0, t.RowCount).Select(Function(i) CStr(t.GetValue(i, "Name"))).ToArray()
    End Function

    <Fact>
    Public Sub SortAscending_OnANumberColumn()
        Dim t As Table = NewTable()
        ' False sorts ascending: amounts 2, 3, 7, 10 give Bravo, Charlie, alphabet, alpha.
        t.SortIndexes.Add("Amount", False)
        t.SortIndexes.Sort()
        Assert.Equal(New String() {"Bravo", "Charlie", "alphabet", "alpha"}, Names(t))
    End Sub

    <Fact>
    Public Sub SortDescending_OnANumberColumn()
        Dim t As Table = NewTable()
        ' True sorts descending: 10, 7, 3, 2.
        t.SortIndexes.Add("Amount", True)
        t.SortIndexes.Sort()
        Assert.Equal(New String() {"alpha", "alphabet", "Charlie", "Bravo"}, Names(t))
    End Sub

    <Fact>
    Public Sub SortIndexes_KnowTheirColumns()
        Dim t As Table = NewTable()
        t.SortIndexes.Add("Amount", False)
        Assert.Equal(1, t.SortIndexes.Count)
        Assert.True(t.SortIndexes.Exists(t.Columns.Column("Amount").Index))
        t.SortIndexes.Clear()
        Assert.Equal(0, t.SortIndexes.Count)
    End Sub

    <Fact>
    Public Sub FilterLikeBegin_KeepsRowsStartingWithTheText_IgnoringCase()
        Dim t As Table = NewTable()
        ' "ALPHA" matches alpha and alphabet regardless of case; RowCount counts the filtered
        ' rows, while BaseRowCount keeps all four.
        t.Filters.Add(t.Columns.Column("Name").Index, FilterOperator.likebegin, "ALPHA")
        t.Filters.Filter()
        Assert.Equal(2, t.RowCount)
        Assert.All(Names(t), Sub(n) Assert.StartsWith("alpha", n))
        Assert.Equal(4, t.BaseRowCount)
    End Sub

    <Fact>
    Public Sub FilterLikeMid_FindsTextAnywhere()
        Dim t As Table = NewTable()
        ' Only "Bravo" contains "rav", so it is the only row left.
        t.Filters.Add(t.Columns.Column("Name").Index, FilterOperator.likemid, "*rav*")
        t.Filters.Filter()
        Assert.Equal(New String() {"Bravo"}, Names(t))
    End Sub

    <Fact>
    Public Sub FilterComplement_KeepsTheOtherRows()
        Dim t As Table = NewTable()
        ' The fourth argument True inverts the filter, leaving the non-alpha rows in their
        ' original order, Charlie then Bravo.
        t.Filters.Add(t.Columns.Column("Name").Index, FilterOperator.likebegin, "alpha", True)
        t.Filters.Filter()
        Assert.Equal(New String() {"Charlie", "Bravo"}, Names(t).ToArray())
    End Sub

    <Fact>
    Public Sub ClearingTheFilters_ShowsAllRowsAgain()
        Dim t As Table = NewTable()
        t.Filters.Add(t.Columns.Column("Name").Index, FilterOperator.likebegin, "alpha")
        t.Filters.Filter()
        t.Filters.Clear()
        ' Filter is run again after Clear so the table recomputes its rows with no filters.
        t.Filters.Filter()
        Assert.Equal(4, t.RowCount)
        Assert.Equal(0, t.Filters.Count)
    End Sub

    <Fact>
    Public Sub FilterOnNumberColumn_IgnoresComparisonOperators()
        ' Number columns accept only the like operators; others are dropped when added.
        Dim t As Table = NewTable()
        t.Filters.Add(t.Columns.Column("Amount").Index, FilterOperator.bigger, 5L)
        Assert.Equal(0, t.Filters.Count)
    End Sub

    <Fact>
    Public Sub GetRowIndex_FindsTheRowByKey()
        Dim t As Table = NewTable()
        ' The key 2 in Amount is Bravo, the third row, so index 2; an absent key gives -1.
        Assert.Equal(2, t.GetRowIndex(2L, "Amount"))
        Assert.Equal(-1, t.GetRowIndex(99L, "Amount"))
    End Sub

    <Fact>
    Public Sub GetBytes_And_SetBytes_RoundTrip()
        Dim t As Table = NewTable()
        Dim copy As New Table()
        ' An empty table rebuilt from GetBytes must keep the row order and the Long values, for
        ' example 7 in the last row.
        copy.SetBytes(t.GetBytes())
        Assert.Equal(Names(t), Names(copy))
        Assert.Equal(7L, CLng(copy.GetValue(3, "Amount")))
    End Sub

    <Fact>
    Public Sub DeletingAColumnBeforeARelatedColumn_KeepsItsParent()
        Dim t As New Table()
        t.Columns.Add("Name", DataTypeEnum.tString)
        t.Columns.Add("Parent_ID", DataTypeEnum.tLong)
        t.Columns.AddRelated("Parent_Text", "Parent_ID", "Short", "Parent_ID", LoggedInPortal.Portal())
        ' Name comes before Parent_ID, so deleting it changes Parent_ID's index; TranslatedFrom
        ' must follow Parent_ID to its new index.
        t.Columns.Delete(t.Columns.Column("Name"))
        Assert.Equal(t.Columns.Column("Parent_ID").Index, t.Columns.Column("Parent_Text").TranslatedFrom)
    End Sub

End Class
