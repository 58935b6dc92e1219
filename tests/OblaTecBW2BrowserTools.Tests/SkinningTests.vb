Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.Serialization

Public Class SkinningTests

    ' The constructor reads the skin folder of the logged-in portal; these rules need only the
    ' image cache it fills, so the cache is filled here directly.
    Private Shared Function NewSkinning(ParamArray images As Object()) As Skinning
        ' GetUninitializedObject creates the instance without running any constructor, so every
        ' field keeps its default except the cache set below.
        Dim s As Skinning = CType(FormatterServices.GetUninitializedObject(GetType(Skinning)), Skinning)
        Dim cache As New Hashtable()
        ' Arguments are key, value pairs: ("box_LeftTop", bmp) stores bmp under "box_LeftTop"; an
        ' odd count would index past the end.
        For i As Integer = 0 To images.Length - 1 Step 2
            cache(images(i)) = images(i + 1)
        Next
        ' The private field is looked up by name, so renaming m_ImageCache breaks this helper at
        ' run time.
        GetType(Skinning).GetField("m_ImageCache", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(s, cache)
        Return s
    End Function

    <Fact>
    Public Sub DarkenScalesEachChannelCappedAtWhiteAndKeepsAlpha()
        Dim s As Skinning = NewSkinning()

        ' Each of R, G and B is multiplied by the factor and capped at 255, alpha untouched: 250 ×
        ' 1.2 = 300 becomes 255, 100 × 0.65 = 65.
        Assert.Equal(Color.FromArgb(200, 120, 60, 255), s.Darken(Color.FromArgb(200, 100, 50, 250), 1.2F))
        Assert.Equal(Color.FromArgb(255, 65, 130, 0), s.Darken(Color.FromArgb(255, 100, 200, 0), 0.65F))
    End Sub

    <Fact>
    Public Sub BrightenMovesEachChannelTowardsWhiteByTheFactor()
        ' Each channel gains factor times its distance to 255: 100 + 0.5 × 155 = 177.5, rounded to
        ' 178; 0 gives 128, 200 gives 228.
        Assert.Equal(Color.FromArgb(255, 178, 128, 228), NewSkinning().Brighten(Color.FromArgb(255, 100, 0, 200), 0.5F))
    End Sub

    <Fact>
    Public Sub ImagesAreNamedByPieceAndEffectWithEmptyAsFallback()
        Dim leftTop As New Bitmap(1, 1), topHover As New Bitmap(1, 1), empty As New Bitmap(1, 1)
        ' Keys are name, "_", piece name, plus "_MouseOver" for that effect; TopLeft looks up
        ' "LeftTop" and Top "EdgeTop", and the missing BottomRight key returns the "empty" image.
        Dim s As Skinning = NewSkinning("box_LeftTop", leftTop, "box_EdgeTop_MouseOver", topHover, "empty", empty)

        Assert.Same(leftTop, s.GetImage("box", Skinning.ImageSnippet.TopLeft, Skinning.EffectStyle.None))
        Assert.Same(topHover, s.GetImage("box", Skinning.ImageSnippet.Top, Skinning.EffectStyle.MouseOver))
        Assert.Same(empty, s.GetImage("box", Skinning.ImageSnippet.BottomRight, Skinning.EffectStyle.None))
    End Sub

    <Fact>
    Public Sub SkinSizeAddsUpTheEightFramePieces()
        Dim pieces As New List(Of Object)
        For Each name As String In {"LeftTop", "RightTop", "LeftBottom", "RightBottom", "EdgeLeft", "EdgeRight", "EdgeTop", "EdgeBottom"}
            pieces.Add("frame_" & name)
            pieces.Add(New Bitmap(2, 3))
        Next

        ' Eight pieces of 2 by 3 add up to 8 × 2 = 16 wide and 8 × 3 = 24 high.
        Assert.Equal(New Size(16, 24), NewSkinning(pieces.ToArray()).GetImageSkinSize("frame"))
    End Sub
End Class
