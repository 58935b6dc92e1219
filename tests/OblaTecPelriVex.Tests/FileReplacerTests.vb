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

''' <summary>
''' A starting portal installs the portal files the database holds (tbw2Streams of the file check
''' solution) with bin/BW2WebFileReplacer.exe below its program folder and logs how the replacer ended.
''' </summary>
<Collection("database")>
Public Class FileInstallTests

    ''' <summary>
    ''' The server's start in a domain whose program folder is this assembly's (under the runner the
    ''' program folder is the runner's); returns what it logged as errors.
    ''' </summary>
    Public Class ServerStart
        Inherits MarshalByRefObject
        Public Function ErrorsLogged() As String
            Dim errors As New StringWriter()
            Console.SetError(errors)
            TestDatabase.NewApplication(running:=True).Dispose()
            Return errors.ToString()
        End Function
    End Class

    <Fact>
    Public Sub PortalStart_LogsAFailedReplacementAsAnError()
        Dim dir As String = Path.GetDirectoryName(GetType(ServerStart).Assembly.Location)
        Dim fn As String = "/filecheck-" & Guid.NewGuid().ToString("N") & "/a.txt"
        Dim copier As String = dir & "/bin/BW2WebFileReplacer.exe"
        Directory.CreateDirectory(dir & "/bin")
        File.Copy(dir & "/BW2WebFileReplacer.exe", copier, True)
        ' The target is a folder, so the replacer can't move the new file onto it.
        Directory.CreateDirectory(dir & fn)
        Dim props As New MemoryStream(), data As New MemoryStream()
        Dim bw As New BinaryWriter(props)
        bw.Write(0) : bw.Write(1) : bw.Write(3)
        bw.Write("Server_Filename") : bw.Write(CByte(DataTypeEnum.tString))
        bw.Write("CurrentFileType") : bw.Write(CByte(DataTypeEnum.tLong))
        bw.Write("CurrentSolutionVersion") : bw.Write(CByte(DataTypeEnum.tString))
        Database.WriteTypeSpecific(DataTypeEnum.tString, fn, bw)
        Database.WriteTypeSpecific(DataTypeEnum.tLong, 3L, bw)
        Database.WriteTypeSpecific(DataTypeEnum.tString, "1.0", bw)
        bw = New BinaryWriter(data)
        bw.Write(0) : bw.Write(1) : bw.Write(1)
        bw.Write("CurrentFileData") : bw.Write(CByte(DataTypeEnum.tByteArray))
        Database.WriteTypeSpecific(DataTypeEnum.tByteArray, New Byte() {65}, bw)
        TestDatabase.Scalar("INSERT INTO tbw2Streams (Stream_BOID, Stream_Stream0, Stream_Stream2) SELECT Item_ID, ?, ? FROM tbw2Items WHERE Item_Guid = 'a7c63bd7-ce6a-40c9-825c-220ea34903b1'", props.ToArray(), data.ToArray())
        Dim server As AppDomain = AppDomain.CreateDomain("server", Nothing, New AppDomainSetup With {.ApplicationBase = dir})
        Dim errors As String
        Try
            errors = CType(server.CreateInstanceAndUnwrap(GetType(ServerStart).Assembly.FullName, GetType(ServerStart).FullName), ServerStart).ErrorsLogged()
        Finally
            AppDomain.Unload(server)
            TestDatabase.Scalar("DELETE FROM tbw2Streams WHERE Stream_Stream0 = ?", props.ToArray())
            Directory.Delete(dir & fn.Substring(0, fn.LastIndexOf("/"c)), True)
            Directory.Delete(dir & "/bin", True)
        End Try
        Assert.Contains("BW2WebFileReplacer.exe exited with error code", errors)
    End Sub
End Class
