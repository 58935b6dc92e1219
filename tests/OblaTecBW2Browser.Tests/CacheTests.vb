Imports OblaTec.BW2Browser.Controls

Public Class CacheTests

    <Fact>
    Public Sub HotKeyCache_ReturnsACopyOfTheIdList()
        Dim cache As New HotKeyCache()
        ' The test reaches the private m_HotKeys Hashtable by reflection and seeds one hot key
        ' with an ArrayList of two Long ids, so no registration path is needed.
        Dim keys As Hashtable = CType(GetType(HotKeyCache).GetField("m_HotKeys", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(cache), Hashtable)
        keys("Ctrl+N") = New ArrayList From {5L, 7L}
        Dim ids As Long() = cache.GetHotKeyList("Ctrl+N")
        Assert.Equal(New Long() {5, 7}, ids)
        ' Overwriting the returned array must leave the cache as it was, because the second call
        ' still expects 5 and 7.
        ids(0) = 99
        Assert.Equal(New Long() {5, 7}, cache.GetHotKeyList("Ctrl+N"))
    End Sub

    <Fact>
    Public Sub ChartPalette_ShadesGiveTheRequestedNumberOfColours()
        Dim colors As New ChartSeries.Serie.Colors(ChartSeries.Serie.Colors.Type.ShadesBlue, 4)
        Assert.Equal(4, colors.Count)
        ' Comparing by ToArgb compares only the colour values, because Color equality also takes
        ' names into account.
        Assert.Equal(Drawing.Color.FromArgb(32, 80, 200).ToArgb(), colors.Value(0).ToArgb())
    End Sub

End Class
