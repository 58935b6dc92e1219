Imports OblaTec.BW2Browser.Tools

Public Class LogTests

    ''' <summary>
    ''' A failure row of the tab-separated output has the header's six fields, with the message
    ''' under Message.
    ''' </summary>
    <Fact>
    Public Sub CsvFailureRow_PutsTheMessageUnderMessage()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".csv")
        Try
            Dim l As New Log(Nothing)
            l.SaveAs = Log.SaveType.CSV
            l.LogFailure("Import failed", "A1")
            l.WriteFile(file)
            Dim row As String() = IO.File.ReadAllLines(file)(1).Split(ControlChars.Tab)
            Assert.Equal(6, row.Length)
            Assert.Equal("Import failed", row(5))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
