''' <summary>
''' bin/BW2WebFileReplacer.exe, which the server starts with its list of new files and the files
''' they replace.
''' </summary>
Public Class FileReplacerTests
    <Fact>
    Public Sub Main_MovesEachPairsNewFileOntoItsTarget_AndFailsOnAMissingOne()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "filereplacer-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim a As String = Path.Combine(dir, "a.dll"), b As String = Path.Combine(dir, "b.txt")
            File.WriteAllText(a, "old a")
            File.WriteAllText(a & "_new", "new a")
            File.WriteAllText(b & "_new", "new b")
            Dim list As String = Path.Combine(dir, "filemove.txt")
            File.WriteAllLines(list, {a & "_new", a, b & "_new", b}, Text.Encoding.UTF8)

            Assert.Equal(0, Global.BW2WebFileReplacer.Program.Main({list}))
            Assert.Equal("new a", File.ReadAllText(a))
            Assert.Equal("new b", File.ReadAllText(b))
            Assert.False(File.Exists(a & "_new"))

            ' The same list again: its new files are gone.
            Assert.True(Global.BW2WebFileReplacer.Program.Main({list}) < 0)
            Assert.Equal("new a", File.ReadAllText(a))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
