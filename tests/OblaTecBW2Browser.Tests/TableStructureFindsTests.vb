Imports OblaTec.BW2Browser.Tools

Public Class TableStructureFindsTests

    ''' <summary>
    ''' A filter on a date column that compares the dates in the column's value format keeps the
    ''' rows whose formatted date matches.
    ''' </summary>
    <Fact>
    Public Sub ADateFilterInTheValueFormatKeepsTheMatchingRows()
        Dim t As New Table()
        t.Columns.Add("Day", DataTypeEnum.tDate)
        t.Columns.Column("Day").ValueFormat = "yyyy-MM-dd"
        For Each d As Date In {#1/5/2024#, #3/2/2024#, #3/9/2024#}
            t.Rows.Add(1)
            t.SetValue(t.RowCount - 1, "Day", d)
        Next

        t.Filters.Add(t.Columns.Column("Day").Index, FilterOperator.equal, "2024-03-02", False, True)
        t.Filters.Filter()

        Assert.Equal(1, t.RowCount)
        Assert.Equal(#3/2/2024#, CDate(t.GetValue(0, "Day")))
    End Sub
End Class
