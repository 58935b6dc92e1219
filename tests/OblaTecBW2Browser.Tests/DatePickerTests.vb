Imports OblaTec.BW2Browser.Controls

Public Class DatePickerTests

    ''' <summary>
    ''' A picker in week mode (7 days a week) given a range of two weeks keeps the 7 days from the
    ''' range's start.
    ''' </summary>
    <Fact>
    Public Sub AWeekSelectionHoldsTheWeekDayCount()
        Dim item = FormWithControl.Show("DatePicker")
        Try
            Dim picker = CType(item.Host.Control("Control1"), DatePicker)
            picker.SetSelection(New Date(2024, 3, 4), New Date(2024, 3, 17))
            Assert.Equal(7, picker.SelectedDaysCount)
        Finally
            item.Close()
        End Try
    End Sub
End Class
