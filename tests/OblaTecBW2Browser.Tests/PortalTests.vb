Imports System.Reflection
Imports OblaTec.BW2Browser.Tools

Public Class PortalTests

    ''' <summary>
    ''' A table block of file format version 1 has no solution GUID; skipping it leaves the reader
    ''' at the block that follows.
    ''' </summary>
    <Fact>
    Public Sub ImportTableSkip_Version1BlockLeavesTheReaderAtTheNextBlock()
        Using ms As New MemoryStream()
            Dim bw As New BinaryWriter(ms)
            bw.Write(1)
            For Each header In {"Description", "Created By", "Created Date", "6b1d1c3e-7f5a-4a55-9d0e-1f2a3b4c5d6e"}
                bw.Write(header)
            Next
            Call New Table().WriteToBinaryWriter(bw)
            Call New Table().WriteToBinaryWriter(bw)
            bw.Write(0)
            bw.Write("next block")
            ms.Position = 0
            Dim br As New BinaryReader(ms)
            LoggedInPortal.Portal().ImportTableSkip(br)
            Assert.Equal("next block", br.ReadString())
        End Using
    End Sub

    ''' <summary>
    ''' Invalidating a GUID whose earlier lookup found no item lets the next lookup ask the
    ''' database again.
    ''' </summary>
    <Fact>
    Public Sub RemoveItemInfoCache_ForgetsAFailedLookup()
        Dim p = LoggedInPortal.Begin()
        Const itemGuid As String = "3f0c8a51-2d6e-4b7a-9c1f-5e4d3c2b1a09"
        Assert.Throws(Of ArgumentException)(Sub() p.GetItemIDbyGUID(itemGuid))
        LoggedInPortal.Rows(itemGuid, "Item_ID,Item_BOID", 42L, 7L)
        p.RemoveItemInfoCache(0, itemGuid)
        Assert.Equal(42L, p.GetItemIDbyGUID(itemGuid))
    End Sub

    ''' <summary>
    ''' A portal that portals.xml lists twice is one portal, reached at the URL of its first entry.
    ''' </summary>
    <Fact>
    Public Sub PortalsXml_APortalListedTwiceIsReadOnce()
        Dim previous As Application = Application.CurrentInstance
        Dim root As String = Path.Combine(Path.GetTempPath(), "g5-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Dim entry As String = "<Portal><Guid>{{00000000-0000-0000-0000-000000000042}}</Guid><DisplayName>{0}</DisplayName><ConnectionURL>http://{0}/</ConnectionURL></Portal>"
        Dim xml As String = "<Configuration><Portals>" & String.Format(entry, "first") & String.Format(entry, "second") & "</Portals></Configuration>"
        File.WriteAllText(Path.Combine(root, "portals.xml"), xml)
        File.WriteAllText(root & "\portals.xml", xml)
        Try
            Dim app As New Application(root, root)
            Dim portals As Object = GetType(Application).GetField("m_Portals", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
            Assert.Equal(1, CInt(portals.GetType().GetProperty("Count").GetValue(portals)))
            Assert.Equal(New String() {"http://first/"}, CType(app.SharedHashTable("Settings.{00000000-0000-0000-0000-000000000042}.URLs"), String()))
        Finally
            GetType(Application).GetField("ms_Instance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, previous)
        End Try
    End Sub

End Class
