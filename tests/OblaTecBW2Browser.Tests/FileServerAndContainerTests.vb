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

End Class
