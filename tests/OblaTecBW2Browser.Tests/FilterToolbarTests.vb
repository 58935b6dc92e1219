Imports OblaTec.BW2Browser.Controls

Public Class FilterToolbarTests

    ''' <summary>
    ''' A form whose layout holds a filterable control: with no filter selection stored for the
    ''' user, its filter toolbar shows and adds its saved-filters menu to the control's toolbar.
    ''' </summary>
    <Fact>
    Public Sub AFilterToolbarWithNoStoredSelectionOpens()
        Dim item = FormWithControl.Show("AnyWindowsFilterableControl")
        Try
            Dim control = CType(item.Host.Control("Control1"), AnyWindowsFilterableControl)
            Assert.True(control.FilterToolbar.Visible)
            Assert.NotEqual(-1, control.ToolBar.Cell(0).FindPosition("SavedFilters"))
        Finally
            item.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A date range filter whose range is set again with the start cleared keeps only the new end:
    ''' the old start bound no longer restricts the grid.
    ''' </summary>
    <Fact>
    Public Sub ADateRangeSetAgainWithoutAStartKeepsOnlyTheEnd()
        Dim sf As New BusinessObjects.SimpleSQLFilter With {.Datatype = BusinessObjects.FilterDatatype.Date}
        FilterToolbar.SetRangeValues(sf, #1/1/2024#, #1/31/2024#)
        FilterToolbar.SetRangeValues(sf, Nothing, #2/29/2024#)
        Assert.Equal(";" & #2/29/2024#.Ticks, sf.ExtKey)
    End Sub
End Class
