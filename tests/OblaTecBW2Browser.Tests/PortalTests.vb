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

End Class
