Imports System.Reflection
Imports System.Runtime.Serialization
Imports OblaTec.BW2Browser.Database

Public Class DBScriptTests

    ''' <summary>
    ''' A script on a portal that is never connected: building a script only reads the cache
    ''' version from the portal.
    ''' </summary>
    Private Shared Function NewScript() As DBScript
        ' Only m_Cache is set. Every other field of the portal and the cache keeps its default
        ' value.
        Dim portal As Portal = CType(FormatterServices.GetUninitializedObject(GetType(Portal)), Portal)
        Dim cache As Cache = CType(FormatterServices.GetUninitializedObject(GetType(Cache)), Cache)
        GetType(Portal).GetField("m_Cache", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(portal, cache)
        Return New DBScript(portal)
    End Function

    ''' <summary>
    ''' The commands of the script as the server reads them (key, command, arg1, arg2).
    ''' </summary>
    Private Shared Function Commands(ByVal dbs As DBScript) As List(Of String())
        ' Each command in the private scriptHistory writes itself with WriteTo. The bytes are read
        ' back as length-prefixed strings until the stream ends, so every field is taken to be a
        ' string.
        Dim history As ArrayList = CType(GetType(DBScript).GetField("scriptHistory", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dbs), ArrayList)
        Dim result As New List(Of String())
        For Each cmd As Object In history
            Using ms As New MemoryStream()
                Using bw As New BinaryWriter(ms)
                    cmd.GetType().GetMethod("WriteTo").Invoke(cmd, New Object() {bw})
                    ' Flushing pushes the written bytes into the stream before it is rewound and
                    ' read.
                    bw.Flush()
                    ms.Position = 0
                    Using br As New BinaryReader(ms)
                        Dim parts As New List(Of String)
                        While ms.Position < ms.Length
                            parts.Add(br.ReadString())
                        End While
                        result.Add(parts.ToArray())
                    End Using
                End Using
            End Using
        Next
        Return result
    End Function

    <Fact>
    Public Sub AddSQL_AddsOneStringCommand()
        Dim dbs As DBScript = NewScript()
        dbs.AddSQL("DELETE FROM t WHERE id=1")
        ' A plain SQL command has an empty fourth string.
        Assert.Equal({"STR", "SQL", "DELETE FROM t WHERE id=1", ""}, Commands(dbs).Single())
    End Sub

    <Fact>
    Public Sub AddSelect_CarriesTheResultKey()
        Dim dbs As DBScript = NewScript()
        dbs.AddSelect("rows", "SELECT 1")
        Assert.Equal({"STR", "SELECT", "rows", "SELECT 1"}, Commands(dbs).Single())
    End Sub

    <Fact>
    Public Sub IgnoreResult_TurnsLaterSelectsIntoSelectNoRes()
        Dim dbs As DBScript = NewScript()
        dbs.AddSelect("a", "SELECT 1")
        ' IgnoreResult changes only selects added after it, so "a" stays SELECT.
        dbs.IgnoreResult = True
        dbs.AddSelect("b", "SELECT 2")
        Dim names = Commands(dbs).Select(Function(c) c(1)).ToArray()
        Assert.Equal({"SELECT", "SELECTNORES"}, names)
    End Sub

    <Fact>
    Public Sub CommandsKeepTheirOrder()
        Dim dbs As DBScript = NewScript()
        dbs.AddSQL("A")
        dbs.AddSelect("k", "B")
        dbs.AddSQL("C")
        ' The third string is the SQL text or the result key, so the order A, k, C shows the
        ' commands were kept in the order they were added.
        Assert.Equal({"A", "k", "C"}, Commands(dbs).Select(Function(c) c(2)).ToArray())
    End Sub

    ''' <summary>
    ''' On a server below version 4 a null-expected check goes out once, wrapped in a SELECT.
    ''' </summary>
    <Fact>
    Public Sub AddCheckEmpty_OnAnOldServer_SendsOneWrappedCheck()
        Dim dbs As DBScript = NewScript()
        dbs.AddCheck(CheckType.Empty, "x IS NULL")
        ' The "1" and the SELECT wrapper are what the server reads for one Empty check.
        Assert.Equal({"STR", "CHECK", "1", "SELECT 1 AS res WHERE x IS NULL"}, Commands(dbs).Single())
    End Sub

    <Fact>
    Public Sub EstimatedSize_GrowsByTheCommandEstimate()
        Dim dbs As DBScript = NewScript()
        Dim before As Integer = dbs.EstimatedSize
        dbs.AddSQL("SELECT 1")
        ' "STR" (10) + ("SQL" + "SELECT 1" + "") * 2 + 12 = 44.
        Assert.Equal(before + 44, dbs.EstimatedSize)
    End Sub

    <Fact>
    Public Sub Items_AreCreatedOnFirstWrite()
        Dim dbs As DBScript = NewScript()
        ' Reading a missing key gives "" or 0 and throws nothing.
        Assert.Equal("", dbs.StringItem("missing"))
        Assert.Equal(0, dbs.IntegerItem("missing"))
        ' Writing through Item creates the entry that StringItem then reads.
        dbs.Item("BW2ItemSaveGuid.x") = "key"
        Assert.Equal("key", dbs.StringItem("BW2ItemSaveGuid.x"))
    End Sub

End Class
