Public Class FileServerAndContainerTests

    ''' <summary>
    ''' A document downloaded over a longer file at the local path leaves exactly the document's
    ''' bytes there.
    ''' </summary>
    <Fact>
    Public Sub GetDBFile_ReplacesALongerFileAtThePath()
        Dim p = LoggedInPortal.Begin()
        LoggedInPortal.Answers.Add(New KeyValuePair(Of String, Tools.Table)("FROM terpDocumentsData", FormWithControl.Row("Document_BLOB", New Byte() {1, 2, 3}, "L", 3)))
        Dim localPath As String = Path.GetTempFileName()
        File.WriteAllBytes(localPath, New Byte() {9, 9, 9, 9, 9, 9})
        Call New FileServer(p).GetDBFile(Guid.NewGuid().ToString(), localPath)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(localPath))
    End Sub

    ''' <summary>
    ''' A single-container pattern dropped in the layout designer onto a container with three pages
    ''' replaces the pages with the pattern's one page.
    ''' </summary>
    <Fact>
    Public Sub LoadPattern_ReplacesThreePagesInEditMode()
        Dim item = FormWithControl.Show(Nothing)
        Try
            item.Host.Style = 9
            Dim c = item.Host.AddContainer(Nothing)
            Dim ms As New MemoryStream()
            c.GetLayoutStream(New BinaryWriter(ms))
            Const patternGuid As String = "b7e5a0c2-0017-4e11-9d1f-000000017999"
            FormWithControl.Configure(item.Portal.PatternInfos, 17999, patternGuid, FormWithControl.Row("Type", 1, "Name", "P"), FormWithControl.Row("Layout", ms.ToArray()))
            c.Editmode = True
            c.AddPage()
            c.AddPage()
            c.LoadPattern(patternGuid)
            Assert.Equal(1, c.Pages.Count)
        Finally
            item.Close()
        End Try
    End Sub

End Class
