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
End Class
