Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Tools

Public Class TableFiltersTests

    ''' <summary>
    ''' The all-columns LIKE line that GetString writes reads back as the same filter.
    ''' </summary>
    <Fact>
    Public Sub AnAllColumnsLikeLineReadsBack()
        Dim f As New TableFilters()
        f.Parse("all columns LIKE smith", Nothing)
        Assert.Equal("all columns", f(0).Field)
        Assert.Equal(FilterOperator.likebegin, f(0).Operator)
        Assert.Equal("smith", f(0).Value)
    End Sub
End Class
